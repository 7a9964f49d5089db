/*
 * Holds a 16-byte native value; InitializeNative passes a pointer to it to
 * Module1.InitializeUnitDimension for setup.
 */
using System.Runtime.CompilerServices;
using System.Runtime.InteropServices;

[NativeCppClass]
[StructLayout(LayoutKind.Sequential, Size = 16)]
internal struct UnitDimension
{
	private long storage;

	[SpecialName]
	public unsafe static void InitializeNative(UnitDimension* instance)
	{
		Module1.InitializeUnitDimension(instance);
	}
}
