using System;
using System.Diagnostics;
using System.IO;

using Microsoft.Win32;

namespace AldaVio.Utility
{
    public static class Utility
    {
        /// <summary>
        /// Starts a program of the given folder there, waiting up to an hour for it when asked.
        /// A program that can't start, times out or exits with an error is let go quietly.
        /// </summary>
        public static void RunShell(string directory, string fileName, bool waitForExit, string argList)
        {
            try
            {
                ProcessStartInfo startInfo = new ProcessStartInfo(Path.Combine(directory, fileName.Trim()), argList)
                {
                    CreateNoWindow = false,
                    UseShellExecute = false,
                    WorkingDirectory = directory
                };
                using (Process process = Process.Start(startInfo))
                {
                    if (waitForExit)
                        process.WaitForExit(3600000);
                }
            }
            catch (Exception ex)
            {
                Trace.WriteLine("RunShell " + fileName + ": " + ex.Message);
            }
        }

        /// <summary>
        /// Opens Windows' System Information, found through the registry.
        /// </summary>
        public static void RunSysInfo()
        {
            string path = null;
            using (RegistryKey key = Registry.LocalMachine.OpenSubKey(@"Software\Microsoft\Shared Tools\MSInfo", false))
            {
                if (key != null)
                    path = key.GetValue("Path") as string;
            }
            if (path == null)
            {
                using (RegistryKey key = Registry.LocalMachine.OpenSubKey(@"Software\Microsoft\Shared Tools Location", false))
                {
                    if (key != null)
                        path = key.GetValue("MSInfo") as string;
                }
            }
            if (!string.IsNullOrEmpty(path) && File.Exists(path))
                RunShell(Path.GetDirectoryName(path), Path.GetFileName(path), false, "");
        }
    }
}
