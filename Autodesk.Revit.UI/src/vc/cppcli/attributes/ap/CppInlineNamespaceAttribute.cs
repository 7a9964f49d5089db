/*
 * Declares a repeatable assembly-level attribute whose constructor ignores the namespace name it
 * receives.
 */
using System;

namespace vc.cppcli.attributes.ap
{
	[AttributeUsage(AttributeTargets.Assembly, AllowMultiple = true)]
	internal class CppInlineNamespaceAttribute : Attribute
	{
		public CppInlineNamespaceAttribute(string namespaceName)
		{
		}
	}
}
