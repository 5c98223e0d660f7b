/*
 * Startup dialog that lets the user either install a license or continue a seven-day evaluation.
 * Window_Loaded makes sure a local user-data file exists, stamps it with a creation time in ticks
 * on first use, and from that time decides whether the trial is still open. The buttons close the
 * window or exit. Window_Closed then re-checks the stored license files unless trial mode was
 * chosen, and ends the process when they do not validate as Registered. Callers read IsValid and
 * IsTrialMode after the window closes.
 */
using System;
using System.IO;
using System.Collections.Generic;
using System.Windows;
using System.Windows.Controls;
using System.Diagnostics;

using cyrevan.UIAStudio.Bot;
using cyrevan.wpf;

namespace cyrevan.UIAStudio.License
{
    /// <summary>
    /// Interaction logic for WelcomeToUIABot.xaml
    /// </summary>
    public partial class WelcomeToUIABot : Window
    {
        private readonly StartupSettings startup;
        /// <summary>
        /// State passed in by the caller; Expired forces the expiration note whatever the trial day
        /// count is.
        /// </summary>
        private readonly LicenseRequestState licState;
        /// <summary>
        /// Set true only when ConfigureLicense reports Registered.
        /// </summary>
        private bool mIsValid = false;
        /// <summary>
        /// Set by Window_Loaded while the trial is open; Window_Closed skips its license check when
        /// this is true.
        /// </summary>
        private bool mIsTrialMode = false;

        public bool IsValid()
        {
            return mIsValid;
        }

        public bool IsTrialMode()
        {
            return mIsTrialMode;
        }

        public WelcomeToUIABot(StartupSettings startup, LicenseRequestState ls)
        {
            this.startup = startup;
            this.licState = ls;

            InitializeComponent();
        }

        private void btnInstallLicense_Click(object sender, RoutedEventArgs e)
        {
            ConfigureLicense dlg = new ConfigureLicense(startup, licState);
            dlg.ShowDialog();
            // Any other outcome leaves this window open so the user can try again or pick another
            // button.
            if (dlg.LicenseState == LicenseRequestState.Registered)
            {
                mIsValid = true;
                Close();
            }
        }

        private void btnContinueEvaluation_Click(object sender, RoutedEventArgs e)
        {
            Debug.Assert(mIsTrialMode, "It must be in trial mode!");
            Close();
        }

        private void btnExit_Click(object sender, RoutedEventArgs e)
        {
            // Close raises Window_Closed, which may already exit the process when not in trial
            // mode.
            Close();
            Environment.Exit(0);
        }

        private void Window_Loaded(object sender, RoutedEventArgs e)
        {
            string userDataFile = LicenseUtils.LocalUserDataFilePath(startup);
            // Without a user-data path nothing can be checked, so the application is shut down.
            if (string.IsNullOrEmpty(userDataFile))
            {
                Application.Current.Shutdown();
                return;
            }

            if (!File.Exists(userDataFile))
            {
                IDictionary<string, string> userData = new Dictionary<string, string>();
                LicenseUtils.GatherOtherUserData(startup, userData);
                LicenseUtils.SaveUserDataFile(userData, userDataFile);
            }

            IDictionary<string, string> data = LicenseUtils.LoadUserDataFile(userDataFile);

            long now = DateTime.Now.Ticks;
            long dataCreatedTicks = now;
            if (data.ContainsKey("datadate"))
            {
                string strDate = data["datadate"];
                if (!string.IsNullOrEmpty(strDate))
                {
                    // On failure TryParse sets dataCreatedTicks to 0, which makes the elapsed time
                    // huge so the trial counts as expired.
                    if (long.TryParse(strDate, out dataCreatedTicks))
                    {
                        ;
                    }
                }
            }
            else
            {
                // A file without a stamp records now, so this run counts as day 1.
                data["datadate"] = dataCreatedTicks.ToString();
                LicenseUtils.SaveUserDataFile(data, userDataFile);
            }

            TimeSpan startDifference = TimeSpan.FromTicks(now - dataCreatedTicks);
            // The day number is one-based: created 3.5 days ago gives Days 3 and duration 4; seven
            // full days gives 8, which exceeds 7.
            int duration = startDifference.Days + 1;

            if (licState == LicenseRequestState.Expired || duration > 7)
            {
                txtReminder.Text = WPFResourceService.GetUIString("cyrevan.UIAStudio.License.WelcomeToUIAStudio.ExpirationNote");
                btnContinueEvaluation.IsEnabled = false;
                mIsValid = false;
                mIsTrialMode = false;
            }
            else
            {
                txtReminder.Text = WPFResourceService.FormatUIString("cyrevan.UIAStudio.License.WelcomeToUIAStudio.Reminder", duration.ToString(), 7);
                btnContinueEvaluation.IsEnabled = true;
                mIsTrialMode = true;
            }
        }

        private void Window_Closed(object sender, EventArgs e)
        {
            // Continuing the evaluation keeps the process running without any license check.
            if (mIsTrialMode) return;
            string userDataFile = LicenseUtils.LocalUserDataFilePath(startup);
            if (string.IsNullOrEmpty(userDataFile))
            {
                Environment.Exit(0);
            }

            string licenseFile = LicenseUtils.LocalLicenseFilePath(startup);
            if (File.Exists(userDataFile) && File.Exists(licenseFile))
            {
                IDictionary<string, string> userData = LicenseUtils.LoadUserDataFile(userDataFile);
                LicenseUtils.GatherOtherUserData(startup, userData);
                IDictionary<string, string> license = LicenseUtils.LoadLicenseFile(licenseFile);

                LicenseRequestState state = LicenseUtils.ValidateLicense(startup, userData, license);
                if (state == LicenseRequestState.Registered)
                {
                    return;
                }
            }

            // Reached when either file is missing or validation returns anything other than
            // Registered.
            Environment.Exit(0);
        }
   }
}
