using System.Threading;
using System.Windows;
using System.Windows.Threading;
using cyrevan.UIAStudio.Bot;
using cyrevan.UIAStudio.License;
using cyrevan.UIAStudio.Startup;

namespace cyrevan.UIAStudio
{
    /// <summary>
    /// Interaction logic for App.xaml: the licence check, then the Bot window.
    /// </summary>
    public partial class App : Application
    {
        protected override void OnStartup(StartupEventArgs e)
        {
            base.OnStartup(e);
            // The engine's locales and resolvers, before anything reads them.
            Bot.MainWindow.InitializeUIA();
            // The licence dialog may be the only window for a while; its closing must not end the
            // application.
            ShutdownMode = ShutdownMode.OnExplicitShutdown;
            StartupSettings startup = new StartupSettings(cyrevan.script.common.MeUtils.AppConfigDirectory());
            LicenseRequestState state = LicenseUtils.CheckLicense(startup);
            if (state != LicenseRequestState.Registered)
            {
                // It ends the process itself unless the evaluation goes on or a valid licence is
                // installed.
                new WelcomeToUIABot(startup, state).ShowDialog();
            }
            ShowSplashScreen();
            MainWindow = new Bot.MainWindow();
            ShutdownMode = ShutdownMode.OnMainWindowClose;
            MainWindow.Show();
        }

        /// <summary>
        /// Shows the splash on a thread of its own, whose dispatcher ends when the splash closes.
        /// Returns once SplashScreenWindow.SplashScreen is set, so MainWindow finds it on Loaded.
        /// </summary>
        private static void ShowSplashScreen()
        {
            ManualResetEvent shown = new ManualResetEvent(false);
            Thread thread = new Thread(() =>
            {
                SplashScreenWindow splash = new SplashScreenWindow();
                splash.Closed += (s, a) => splash.Dispatcher.InvokeShutdown();
                splash.Show();
                SplashScreenWindow.SplashScreen = splash;
                shown.Set();
                Dispatcher.Run();
            });
            thread.SetApartmentState(ApartmentState.STA);
            thread.IsBackground = true;
            thread.Start();
            shown.WaitOne();
        }
    }
}
