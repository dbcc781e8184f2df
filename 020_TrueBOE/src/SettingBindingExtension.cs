/*
 * A binding that always uses the application's default settings as its source in two-way mode, so
 * bound controls read and write user settings.
 */
using System.Windows.Data;

namespace TrueBOE
{
    public class SettingBindingExtension : Binding
    {
        public SettingBindingExtension()
        {
            Initialize();
        }

        public SettingBindingExtension(string path)
            : base(path)
        {
            Initialize();
        }

        private void Initialize()
        {
            this.Source = TrueBOE.Properties.Settings.Default;
            this.Mode = BindingMode.TwoWay;
        }
    }
}
