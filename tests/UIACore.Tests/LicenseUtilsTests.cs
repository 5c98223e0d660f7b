/*
 * Exercises LicenseUtils with user data built by UserData. One test feeds ValidateLicense licences
 * written as pipe-separated key=value pairs and checks each resulting state. The other walks
 * CheckLicense from no user data to saved user data, then checks the saved file, its reload and a
 * licence request.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using cyrevan.UIAStudio.Bot;
using cyrevan.UIAStudio.License;
using Xunit;

namespace UIACore.Tests
{
    /// <summary>The licence rules, in a temporary folder. No licence file is ever made.</summary>
    public class LicenseUtilsTests
    {
        private static IDictionary<string, string> UserData(StartupSettings startup)
        {
            IDictionary<string, string> user = new Dictionary<string, string> {
                { "username", "ann" }, { "email", "ann@example.org" }, { "phone", "123" } };
            // Adds this machine's values to the three identity values; the licences below must
            // match them, for example computer as Environment.MachineName.
            LicenseUtils.GatherOtherUserData(startup, user);
            return user;
        }

        [Fact]
        public void ValidateLicenseWantsTwoIdentityMatchesAMatchingInstanceAndAFutureValidity()
        {
            StartupSettings startup = new StartupSettings(Path.GetTempPath());
            IDictionary<string, string> user = UserData(startup);
            // Set by hand so that a licence's macaddr can be made to differ; 00AA never matches.
            user["macaddr"] = "0000DEADBEEF";
            string computer = "|computer=" + Environment.MachineName, future = "|validity=" + DateTime.Now.AddDays(9).Ticks;
            // Licences are parsed by splitting on | and then on =, so no value may contain either
            // character.
            Func<string, LicenseRequestState> validate = lic => LicenseUtils.ValidateLicense(startup, user,
                lic.Split('|').ToDictionary(kv => kv.Split('=')[0], kv => kv.Split('=')[1]));

            Assert.Equal(LicenseRequestState.Registered, validate("username=ann|email=ann@example.org" + computer + future));
            // One mismatch is let pass while another instance value matches.
            Assert.Equal(LicenseRequestState.Registered, validate("phone=123|email=ann@example.org|macaddr=00AA" + computer + future));
            // Only username matches here, one short of the two identity matches needed.
            Assert.Equal(LicenseRequestState.InvalidUserInfomation, validate("username=ann|email=bob@example.org|phone=9" + computer + future));
            // With no instance value at all, the instance check fails even though the user check
            // passes.
            Assert.Equal(LicenseRequestState.InvalidInstanceInfomation, validate("username=ann|phone=123" + future));
            Assert.Equal(LicenseRequestState.InvalidInstanceInfomation, validate("username=ann|phone=123|computer=ELSEWHERE|macaddr=00AA" + future));
            Assert.Equal(LicenseRequestState.Expired, validate("username=ann|phone=123" + computer + "|validity=" + DateTime.Now.AddDays(-1).Ticks));
            // A licence without a validity counts as expired.
            Assert.Equal(LicenseRequestState.Expired, validate("username=ann|phone=123" + computer));
        }

        [Fact]
        public void CheckLicenseWantsUserDataThenALicenseFileAndTheUserDataIsKeptEncrypted()
        {
            string dir = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N"));
            StartupSettings startup = new StartupSettings(dir);
            try
            {
                // Both an empty folder path and a new folder with no user data give None.
                Assert.Equal(LicenseRequestState.None, LicenseUtils.CheckLicense(new StartupSettings("")));
                Assert.Equal(LicenseRequestState.None, LicenseUtils.CheckLicense(startup));

                IDictionary<string, string> user = UserData(startup);
                LicenseUtils.SaveLocalUserData(startup, user);
                Assert.Equal(LicenseRequestState.Processing, LicenseUtils.CheckLicense(startup));

                string file = Path.Combine(dir, "lic", "userdata.enc");
                Assert.DoesNotContain("ann@example.org", File.ReadAllText(file));
                // The encrypted file loads back to the same pairs, compared in key order because
                // dictionary order is not fixed.
                Assert.Equal(user.OrderBy(kv => kv.Key), LicenseUtils.LoadUserDataFile(file).OrderBy(kv => kv.Key));
                // A request is sealed with the registrar's public key and carries the client's.
                IDictionary<string, string> request = new Dictionary<string, string>(user);
                Assert.NotEmpty(Convert.FromBase64String(LicenseUtils.CreateLicenseRequestContent(request)));
                // The client key is written, as RSA XML, into the dictionary passed in, so user
                // itself stays unchanged.
                Assert.StartsWith("<RSAKeyValue>", request[LicenseUtils.ClientKeyName]);
            }
            finally
            {
                Directory.Delete(dir, true);
            }
        }
    }
}
