/*
 * Reserves 45 bytes of sequential storage that managed code never reads.
 */
using System.Runtime.CompilerServices;
using System.Runtime.InteropServices;

[StructLayout(LayoutKind.Sequential, Size = 45)]
[NativeCppClass]
[UnsafeValueType]
internal struct OpaqueBlock45
{
	private long storage;
}
