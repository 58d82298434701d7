/*
 * Shows a splash image in a window, using the file named by the caller or Splash.jpg by default,
 * looked up in the folder that Folders.App returns. ShowSplashScreen checks that the file exists
 * and then loads it through a siteoforigin pack URI. If anything fails, the window closes instead
 * of reporting the error. Stop closes the window on request.
 */
using System;
using System.IO;
using System.Windows;
using System.Windows.Media.Imaging;
using Simple.FileFunctions;

namespace Simple.ControlLibrary
{
    /// <summary>
    /// Interaction logic for SplashScreen.xaml
    /// </summary>
    public partial class SplashScreen : Window
    {
        public SplashScreen()
        {
            this.InitializeComponent();
            ShowSplashScreen("Splash.jpg");
        }
        public SplashScreen(string SplashFile)
        {
            this.InitializeComponent();
            ShowSplashScreen(SplashFile);
        }
        public void ShowSplashScreen(string SplashFile)
        {
            try
            {
                string fileName = Path.Combine(Folders.App(), SplashFile);
                // A missing file is turned into an exception so it goes through the same catch as
                // a load failure and closes the window.
                if (!File.Exists(fileName)) throw new FileNotFoundException("Splash sreen image not found.", fileName);
                if (File.Exists(fileName))
                {
                    // The URI is built from Files.GetFileName of the checked path, so it resolves
                    // against the site of origin and not the full path.
                    Uri uri = new Uri("pack://siteoforigin:,,,/" + Files.GetFileName(fileName), UriKind.Absolute);
                    SplashImage.Source = new BitmapImage(uri);
                }
            }
            catch
            {
                // The error is swallowed here; a window that is not yet shown closes once it loads.
                if (IsLoaded) Close();
                else Loaded += (s, e) => Close();
            }
        }
        public void Stop()
        {
            Close();
        }
        private void Window_Unloaded(object sender, RoutedEventArgs e)
        {

        }
    }
}
