/*
 * Reserves 58 bytes of sequential storage that managed code never reads.
 */
using System.Runtime.CompilerServices;
using System.Runtime.InteropServices;

[StructLayout(LayoutKind.Sequential, Size = 58)]
[NativeCppClass]
[UnsafeValueType]
internal struct OpaqueBlock58
{
	private long storage;
}
