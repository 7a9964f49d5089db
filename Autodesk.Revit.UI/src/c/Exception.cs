/*
 * Defines a serializable exception type that adds no state of its own and passes its message,
 * inner exception or serialization data straight to System.Exception.
 */
using System;
using System.Runtime.Serialization;

namespace c
{
	[Serializable]
	internal class Exception : System.Exception
	{
		protected Exception(SerializationInfo info, StreamingContext context)
			: base(info, context)
		{
		}

		public Exception(string message, System.Exception innerException)
			: base(message, innerException)
		{
		}

		public Exception(string message)
			: base(message)
		{
		}
	}
}
