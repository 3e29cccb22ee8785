/*
 * Declares a 4-byte, sequentially laid-out struct whose two static pointer methods pass copying
 * and releasing on to Module1's string handle functions.
 */
namespace NativeInterop
{
    [System.Runtime.InteropServices.StructLayout(System.Runtime.InteropServices.LayoutKind.Sequential, Size = 4)]
    [Microsoft.VisualC.DebugInfoInPDB]
    [Microsoft.VisualC.MiscellaneousBits(64)]
    [System.Runtime.CompilerServices.NativeCppClass]
    internal struct NativeSlot
    {
        [System.Runtime.CompilerServices.SpecialName]
        public static unsafe void CopyFrom (NativeSlot* s, NativeSlot* t)
        {
            // Both pointers are passed on unchanged, in the order received.
            Module1.CopyStringHandle(s, t);
        }

        [System.Runtime.CompilerServices.SpecialName]
        public static unsafe void Release (NativeSlot* s)
        {
            Module1.ReleaseStringHandle(s);
        }
    }
}
