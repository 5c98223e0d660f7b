using System;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Media.Imaging;

namespace cyrevan.UIAStudio.Startup
{
    /// <summary>
    /// The logo, shown on its own thread while the Bot window is built. The App sets SplashScreen
    /// once it shows; MainWindow closes it when it has loaded.
    /// </summary>
    public class SplashScreenWindow : Window
    {
        public static SplashScreenWindow SplashScreen { get; set; }

        public SplashScreenWindow()
        {
            WindowStyle = WindowStyle.None;
            ResizeMode = ResizeMode.NoResize;
            ShowInTaskbar = false;
            Topmost = true;
            SizeToContent = SizeToContent.WidthAndHeight;
            WindowStartupLocation = WindowStartupLocation.CenterScreen;
            Content = new Image
            {
                Width = 128,
                Height = 128,
                Source = new BitmapImage(new Uri("pack://application:,,,/UIACore;component/Images/logo.png"))
            };
        }
    }
}
