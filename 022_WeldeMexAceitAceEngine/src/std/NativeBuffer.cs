/*
 * Declares an opaque 0x18-byte (24-byte) native value type with no managed fields. CopyFrom passes
 * self then other to Module1.amw, and Destroy passes self to Module1.ajz.
 */
namespace std
{
    using System.Runtime.CompilerServices;
    using System.Runtime.InteropServices;

    [StructLayout(LayoutKind.Sequential, Size=0x18), NativeCppClass]
    internal struct NativeBuffer
    {
        public static unsafe void CopyFrom(NativeBuffer* self, NativeBuffer* other)
        {
            Module1.amw(self, other);
        }

        public static unsafe void Destroy(NativeBuffer* self)
        {
            Module1.ajz(self);
        }
    }
}
