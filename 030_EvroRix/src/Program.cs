using System;
using System.Windows.Forms;

namespace EvroRix
{
    static class Program
    {
        /// <summary>
        /// The main entry point for the application.
        /// </summary>
        [STAThread]
        static void Main(string[] args)
        {
            Application.EnableVisualStyles();
            Application.SetCompatibleTextRenderingDefault(false);

            // Makes this process the host under the EvroRix owner; the forms check
            // ApplicationSpace.Owner before showing or closing themselves.
            ApplicationSpace appSpace = new ApplicationSpace(GlobalDefinitions.ApplicationOwner.EvroRix);

            // When initialisation fails, Main returns before any message loop starts.
            if (!appSpace.Initialize(args))
            {
                Application.Exit();

                return;
            }

            Application.Run(appSpace.GetMainForm());
        }
    }
}
