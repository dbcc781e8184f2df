using System.Windows;
using TrueBOE.Properties;

namespace TrueBOE
{
    /// <summary>
    /// Interaction logic for App.xaml
    /// </summary>
    public partial class App : Application
    {
        void Application_Exit(object sender, ExitEventArgs e)
        {
            // Save user settings on exit
            Settings.Default.Save();
        }

        /// <summary>
        /// Application Entry Point.
        /// </summary>
        [System.STAThreadAttribute()]
        [System.Diagnostics.DebuggerNonUserCodeAttribute()]
        [System.CodeDom.Compiler.GeneratedCodeAttribute("PresentationBuildTasks", "4.0.0.0")]
        public static void Main()
        {
            //Splash Screen
            SplashScreen ss = new SplashScreen("images/splash_256.bmp");
            ss.Show(true);

            TrueBOE.App app = new TrueBOE.App();
            app.InitializeComponent();
            app.Run();
        }
    }
}
