/*
 * Declares an opaque 80-byte native value type with no managed fields. Destroy passes the pointer
 * to Module1.ags, and nested TList occupies 0x30 bytes.
 */
using System.Runtime.CompilerServices;
using System.Runtime.InteropServices;

[StructLayout(LayoutKind.Sequential, Size=80), NativeCppClass]
public struct TRiskSpecList
{
    public static unsafe void Destroy(TRiskSpecList* list)
    {
        Module1.ags(list);
    }

    [StructLayout(LayoutKind.Sequential, Size=0x30), NativeCppClass]
    internal struct TList
    {
    }
}
