/*
 * Defines a serializable exception for failures while a C++ module loads. Its constructors pass
 * their arguments to System.Exception unchanged, and Nested supplies fixed text for the case where
 * a second exception follows the primary one.
 */
using System;
using System.Runtime.Serialization;

namespace c
{
	[Serializable]
	internal class ModuleLoadException : System.Exception
	{
		public const string Nested = "A nested exception occurred after the primary exception that caused the C++ module to fail to load.\n";

		protected ModuleLoadException(SerializationInfo info, StreamingContext context)
			: base(info, context)
		{
		}

		public ModuleLoadException(string message, System.Exception innerException)
			: base(message, innerException)
		{
		}

		public ModuleLoadException(string message)
			: base(message)
		{
		}
	}
}
