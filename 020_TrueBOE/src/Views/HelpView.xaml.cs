/*
 * Shows a help page in a window owned by the caller by passing an absolute URL to its web control.
 */
using System;
using System.Windows;

namespace TrueBOE.Views
{    
    /// <summary>
    /// Interaction logic for HelpView.xaml
    /// </summary>
    public partial class HelpView : Window
    {        
        public HelpView(string url, Window owner)
        {
            InitializeComponent();            
            this.Owner = owner;
            Navigate(url);
        }

        private void Navigate(string url)
        {
            // A null or empty URL leaves the page blank, while a relative URL makes the Uri
            // constructor throw UriFormatException.
            if (String.IsNullOrEmpty(url))
            {
                return;
            }
            Uri uri = new Uri(url, UriKind.Absolute);
            HelpWeb.Navigate(uri);
        }
    }
}
