/*
 * Extends ModuleLoadException with a second exception, raised while the primary one was being
 * handled, kept in NestedException. ToString prints the type, the message, the inner exception and
 * the nested exception as separate marked sections. Serialization stores the nested exception
 * under the key "NestedException", and the serialization constructor reads it back under the same
 * key, so the two must stay in step.
 */
using System;
using System.Runtime.Serialization;
using System.Security;

namespace c
{
	[Serializable]
	internal class ModuleLoadExceptionHandlerException : ModuleLoadException
	{
		private const string formatString = "\n{0}: {1}\n--- Start of primary exception ---\n{2}\n--- End of primary exception ---\n\n--- Start of nested exception ---\n{3}\n--- End of nested exception ---\n";

		private System.Exception nested;

		protected ModuleLoadExceptionHandlerException(SerializationInfo info, StreamingContext context)
			: base(info, context)
		{
			string name = "NestedException";
			// The key must match the one GetObjectData writes, or deserializing fails to find the
			// nested exception.
			NestedException = (System.Exception)info.GetValue(name, typeof(System.Exception));
			GC.KeepAlive(this);
		}

		public ModuleLoadExceptionHandlerException(string message, System.Exception innerException, System.Exception nestedException)
			: base(message, innerException)
		{
			NestedException = nestedException;
		}

		/// <summary>
		/// Gets or sets the exception that occurred while handling the primary exception.
		/// </summary>
		public System.Exception NestedException
		{
			get
			{
				return nested;
			}
			set
			{
				nested = value;
			}
		}

		public override string ToString()
		{
			// A null inner or nested exception becomes an empty string, so its marked section
			// prints empty instead of failing.
			string text = ((InnerException != null) ? InnerException.ToString() : string.Empty);
			string text2 = ((NestedException != null) ? NestedException.ToString() : string.Empty);
			string result = string.Format("\n{0}: {1}\n--- Start of primary exception ---\n{2}\n--- End of primary exception ---\n\n--- Start of nested exception ---\n{3}\n--- End of nested exception ---\n", GetType(), (Message != null) ? Message : string.Empty, (text != null) ? text : string.Empty, (text2 != null) ? text2 : string.Empty);
			GC.KeepAlive(this);
			return result;
		}

		/// <summary>
		/// Serializes the <see cref="NestedException" /> property.
		/// </summary>
		/// <param name="info">Container object for serializing the data for exceptions that derive from <see cref="T:System.Exception" />.</param>
		/// <param name="context">The context of the data.</param>
		[SecurityCritical]
		public override void GetObjectData(SerializationInfo info, StreamingContext context)
		{
			// Stores the base exception fields first, then adds the nested exception under the key
			// that the serialization constructor expects.
			base.GetObjectData(info, context);
			System.Exception value = NestedException;
			info.AddValue("NestedException", value, typeof(System.Exception));
			GC.KeepAlive(this);
		}
	}
}
