using System;
using System.Runtime.InteropServices;
using System.Text;

namespace GalvaNo
{
    internal static class NativeMethods
    {
        [DllImport("user32.dll", CharSet = CharSet.Unicode, EntryPoint = "LoadStringW")]
        private static extern int LoadStringW(IntPtr hInstance, uint uID, StringBuilder lpBuffer, int nBufferMax);

        /// <summary>
        /// Copies string resource uID of the module into the buffer and returns its length, or 0
        /// when it has none. Only Windows loads a module's resources; elsewhere nothing is loaded.
        /// </summary>
        public static int LoadString(IntPtr hInstance, uint uID, StringBuilder lpBuffer, int nBufferMax)
        {
            if (Environment.OSVersion.Platform != PlatformID.Win32NT || hInstance == IntPtr.Zero)
                return 0;
            return LoadStringW(hInstance, uID, lpBuffer, nBufferMax);
        }
    }
}
