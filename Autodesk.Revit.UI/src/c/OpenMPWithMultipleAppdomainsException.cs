/*
 * Defines a serializable exception type with no message or inner exception of its own; only
 * serialization data reaches System.Exception.
 */
using System;
using System.Runtime.Serialization;

namespace c
{
	[Serializable]
	internal class OpenMPWithMultipleAppdomainsException : System.Exception
	{
		protected OpenMPWithMultipleAppdomainsException(SerializationInfo info, StreamingContext context)
			: base(info, context)
		{
		}

		public OpenMPWithMultipleAppdomainsException()
		{
		}
	}
}
