/*
 * Reserves 59 bytes of sequential storage that managed code never reads.
 */
using System.Runtime.CompilerServices;
using System.Runtime.InteropServices;

[StructLayout(LayoutKind.Sequential, Size = 59)]
[NativeCppClass]
[UnsafeValueType]
internal struct OpaqueBlock59
{
	private long storage;
}
