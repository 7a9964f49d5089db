/*
 * Reserves 248 bytes of sequential storage that managed code never reads.
 */
using System.Runtime.CompilerServices;
using System.Runtime.InteropServices;

[StructLayout(LayoutKind.Sequential, Size = 248)]
[NativeCppClass]
[UnsafeValueType]
internal struct OpaqueBlock248
{
	private long storage;
}
