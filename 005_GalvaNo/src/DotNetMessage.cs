using System;
using System.Runtime.InteropServices;

namespace GalvaNo
{
    /// <summary>
    /// Messages from the control back to its native host. The host hands in, through
    /// SetAdapterDllPtr, the address of its callback: void __stdcall (int message, int param,
    /// const wchar_t* path).
    /// </summary>
    public static class DotNetMessage
    {
        public const int DOTNETMESSAGE_NONE = 0;
        public const int DOTNETMESSAGE_CANCEL = 1;
        public const int DOTNETMESSAGE_NEW_USELOCAL = 2;
        public const int DOTNETMESSAGE_NEW_USEDOWNLOADED = 3;
        /// <summary>
        /// A project chosen on the File page's Open page: param is the Globals.PLACESWITCH it
        /// was chosen from, path the place string of Globals.ConstructComputerPlaceString for a
        /// recent project or a file on the computer, the connection's name for the database,
        /// and "" for adding a place.
        /// </summary>
        public const int DOTNETMESSAGE_OPEN = 4;

        [UnmanagedFunctionPointer(CallingConvention.StdCall, CharSet = CharSet.Unicode)]
        public delegate void MessageBackCallback(int message, int param, string path);

        public delegate void DisposeResourceHandler();

        /// <summary>
        /// Raised when the host is done with the control, so it frees its cached pages.
        /// </summary>
        public static event DisposeResourceHandler disposeResource;

        public static IntPtr AdapterDllPtr { get; set; }

        /// <summary>
        /// Records the message in Globals.MasterControlMessage and calls the host's callback, if
        /// one was handed in, with the template's local file ("" for none).
        /// </summary>
        public static void SendMessageBack(int message, int param, Template template)
        {
            SendMessageBack(message, param, template == null ? "" : template.LocalPath ?? "", template);
        }

        public static void SendMessageBack(int message, int param, string path, Template template)
        {
            Globals.MasterControlMessage = new MasterControlMessage() { Message = message, Param = param, Path = path, Template = template };

            if (AdapterDllPtr != IntPtr.Zero)
            {
                MessageBackCallback callback = (MessageBackCallback)Marshal.GetDelegateForFunctionPointer(AdapterDllPtr, typeof(MessageBackCallback));
                callback(message, param, path);
            }
        }

        /// <summary>
        /// Called by the host when it closes the control.
        /// </summary>
        public static void DisposeResource()
        {
            if (disposeResource != null)
                disposeResource();
        }
    }
}
