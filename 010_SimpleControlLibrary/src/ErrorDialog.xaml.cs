/*
 * Shows an error message in a window whose title is built from the application name, using
 * logo.ico from the application's base directory as the window icon when that file exists. The
 * constructor does all the setup after InitializeComponent, which must run first so the window and
 * messageText exist. The close button's handler only closes the window.
 */
using System;
using System.IO;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Media.Imaging;

namespace Simple.ControlLibrary
{
    /// <summary>
    /// Interaction logic for ErrorDialog.xaml
    /// </summary>
    public partial class ErrorDialog : Window
    {
        public string AppName { get; set; }

        public ErrorDialog(string appName, string errorMessage)
        {
            this.InitializeComponent();

            // Any failure while reading or decoding the icon is ignored, so the dialog still opens
            // with the default icon.
            try
            {
                string filePath= Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "logo.ico");
                if (File.Exists(filePath))
                {
                    this.Icon = BitmapFrame.Create(new Uri(filePath));
                }
            }
            catch
            {

            }

            // A null or empty appName falls back to "JalnoNix", giving the title "JalnoNix
            // Configuration Wizard".
            AppName = "JalnoNix";
            if (!string.IsNullOrEmpty(appName))
            {
                AppName = appName;
            }
            this.Title = AppName + " Configuration Wizard";
            messageText.Text = errorMessage;
        }
        // Close the dialog.
        private void closeDialog_Click(object sender, RoutedEventArgs e)
        {
            this.Close();
        }
    }
}
