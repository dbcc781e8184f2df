/*
 * Declares the dual COM interface through which the native host hands the control its callback and
 * resource pointers, names and state strings, and forwards Enter and Escape presses.
 */
using System;
using System.Runtime.InteropServices;

namespace GalvaNo
{
    /// <summary>
    /// The COM interface through which the native host drives MasterControl.
    /// </summary>
    [ComVisible(true), InterfaceType(ComInterfaceType.InterfaceIsDual)]
    public interface ICSSExplorerInterface
    {
        /// <summary>
        /// Takes the address of the host's stdcall callback, which DotNetMessage.SendMessageBack
        /// calls.
        /// </summary>
        void SetAdapterDllPtr(IntPtr adapterDllPtr);
        void SetResourceDllPtr(IntPtr resourceDllPtr);
        void SetStartingControl(string controlName);
        void SetCloudDrive(string cloudDriveName);
        void SetProjectState(string projectStateString);
        void SetProductName(string productName);
        void SetProductVersion(string productVersion);
        void EnterKeyPressed();
        void EscKeyPressed();
    }
}
