using System;
using System.Windows.Forms;

namespace LicenseClientTool
{
    static class Program
    {
        // LicenseClientTool.exe [-d]: with -d the tool only shows the licence details and exits.
        [STAThread]
        static void Main(string[] args)
        {
            Application.EnableVisualStyles();
            Application.SetCompatibleTextRenderingDefault(false);
            LicenseClientTool form = new LicenseClientTool();
            form.m_skipToDetails = Array.Exists(args, arg => arg.Equals("-d", StringComparison.OrdinalIgnoreCase));
            Application.Run(form);
        }
    }
}
