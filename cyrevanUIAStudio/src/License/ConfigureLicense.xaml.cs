using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Text;
using System.Windows;
using System.Windows.Documents;

using cyrevan.UIAStudio.Bot;
using cyrevan.wpf;

namespace cyrevan.UIAStudio.License
{
    /// <summary>
    /// Interaction logic for ConfigureLicense.xaml: the offline licence request. The user's
    /// details go into the encrypted user data and into a request, shown for the user to send;
    /// the licence sent back is pasted here and kept only if it validates.
    /// </summary>
    public partial class ConfigureLicense : Window
    {
        private readonly StartupSettings startup;

        public ConfigureLicense(StartupSettings startup, LicenseRequestState state)
        {
            this.startup = startup;
            LicenseState = state;
            InitializeComponent();
        }

        /// <summary>Registered once a valid licence is installed; else the last outcome.</summary>
        public LicenseRequestState LicenseState { get; private set; }

        /// <summary>The stored user data (its evaluation start kept) with this machine's identity.</summary>
        private IDictionary<string, string> LoadUserData()
        {
            string userDataFile = LicenseUtils.LocalUserDataFilePath(startup);
            IDictionary<string, string> userData = File.Exists(userDataFile)
                ? LicenseUtils.LoadUserDataFile(userDataFile) : new Dictionary<string, string>();
            LicenseUtils.GatherOtherUserData(startup, userData);
            return userData;
        }

        private void btnRequest_Click(object sender, RoutedEventArgs e)
        {
            string[] identity = { txtUserName.Text.Trim(), txtEmail.Text.Trim(), txtPhone.Text.Trim() };
            // A licence is valid only where two of the three match the user data.
            if (identity.Count(s => s.Length > 0) < 2)
            {
                MessageBox.Show(this, WPFResourceService.GetUIString("cyrevan.UIAStudio.License.ConfigureLicense.UserInfoNote"), Title);
                return;
            }
            IDictionary<string, string> userData = LoadUserData();
            userData["username"] = identity[0];
            userData["email"] = identity[1];
            userData["phone"] = identity[2];
            LicenseUtils.SaveLocalUserData(startup, userData);
            // The request adds the client's public key to the data it is given, so it gets a copy.
            LicenseUtils.SaveLocalLicenseRequestData(startup, new Dictionary<string, string>(userData));

            RequestContent dlg = new RequestContent();
            dlg.Owner = this;
            string request = File.ReadAllText(LicenseUtils.LocalLicenseRequestFilePath(startup), Encoding.UTF8);
            dlg.txtContent.Document = new FlowDocument(new Paragraph(new Run(request)));
            dlg.ShowDialog();
        }

        private void btnInstall_Click(object sender, RoutedEventArgs e)
        {
            string content = txtLicense.Text.Trim();
            try
            {
                LicenseState = LicenseUtils.ValidateLicense(startup, LoadUserData(), LicenseUtils.LoadLicenseContent(content));
            }
            catch (Exception ex)
            {
                // Not base64, or not made for this user's key.
                MessageBox.Show(this, WPFResourceService.FormatUIString("cyrevan.UIAStudio.License.ConfigureLicense.InvalidLicense", ex.Message), Title);
                return;
            }
            if (LicenseState != LicenseRequestState.Registered)
            {
                MessageBox.Show(this, WPFResourceService.FormatUIString("cyrevan.UIAStudio.License.ConfigureLicense.InvalidLicense", LicenseState), Title);
                return;
            }
            // The licence file is what WelcomeToUIABot and every later start validate.
            File.WriteAllBytes(LicenseUtils.LocalLicenseFilePath(startup), Convert.FromBase64String(content));
            Close();
        }
    }
}
