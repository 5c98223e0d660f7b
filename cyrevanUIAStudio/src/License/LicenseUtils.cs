/*
 * Keeps the offline licence for this machine in a hybrid-encrypted form and decides whether it is
 * valid. Text is written as key=value lines and sealed under a fresh 256-bit Rijndael key, and
 * that key is RSA-encrypted into a small header, in front of the ciphertext. The user data is
 * sealed to the client key container, while a licence request is sealed to the vendor public key
 * from the resources and also carries the client public key. CheckLicense and the licence dialog
 * both decrypt the user data and the licence, fill in this machine's identity with
 * GatherOtherUserData, and pass both to ValidateLicense, which compares identity, machine and
 * expiry.
 */
using System;
using System.IO;
using System.Text;
using System.Net;
using System.Collections.Generic;
using System.Collections.Specialized;

using System.Security.Cryptography;
using System.Net.NetworkInformation;
using System.Linq;
using System.Management;

using cyrevan.UIAStudio;
using System.Xml.Linq;
using cyrevan.UIAStudio.Bot;
using cyrevan.script.common;
using cyrevan.UIAStudio.Properties;

namespace cyrevan.UIAStudio.License
{
    /// <summary>
    /// Static helpers with no state of their own; the shared state is the two named RSA key
    /// containers and the files under the config folder's lic subfolder.
    /// </summary>
    class LicenseUtils
    {
        /// <summary>
        /// Returns the physical address of the first interface, in the order the system reports
        /// them, that is up and is not loopback. Returns null when there is no such interface, so
        /// callers must check before using it.
        /// </summary>
        internal static string MacAddress() {
            return NetworkInterface.GetAllNetworkInterfaces()
                .Where(nic => nic.OperationalStatus == OperationalStatus.Up && nic.NetworkInterfaceType != NetworkInterfaceType.Loopback)
                .Select(nic => nic.GetPhysicalAddress().ToString())
                .FirstOrDefault();
        }

        /// <summary>
        /// Same filter as MacAddress, but returns the addresses of every matching interface, and an
        /// empty array when none match.
        /// </summary>
        public string[] MacAddresses()
        {
            return NetworkInterface.GetAllNetworkInterfaces()
                .Where(nic => nic.OperationalStatus == OperationalStatus.Up && nic.NetworkInterfaceType != NetworkInterfaceType.Loopback)
                .Select(nic => nic.GetPhysicalAddress().ToString())
                .ToArray();
        }

        /// <summary>
        /// The NetBIOS name of this computer, used as the "computer" identity value.
        /// </summary>
        internal static string GetComputerName()
        {
            return Environment.MachineName;
        }

        /// <summary>
        /// Queries WMI for disk drives and returns the serial number of drive index 0, and only
        /// when its media is loaded. Returns an empty string when no drive qualifies or when any
        /// step throws. A property whose value is null makes ToString throw, and that also ends in
        /// the empty string.
        /// </summary>
        internal static string GetHardDiskSerialNumber()
        {
            ManagementObjectSearcher seracher = new ManagementObjectSearcher("select * from Win32_DiskDrive");
            try
            {
                ManagementObjectCollection coll = seracher.Get();
                foreach (ManagementObject deviceProperties in coll)
                {
                    string mediaLoaded = string.Empty;
                    string serialNumber = string.Empty;
                    string index = string.Empty;
                    foreach (PropertyData property in deviceProperties.Properties)
                    {
                        // Property names are compared exactly, so the spelling and case must match
                        // the WMI class.
                        if (property.Name.Equals("Index"))
                        {
                            index = property.Value.ToString();
                        }
                        else if (property.Name.Equals("SerialNumber"))
                        {
                            serialNumber = property.Value.ToString();
                        }
                        else if (property.Name.Equals("MediaLoaded"))
                        {
                            mediaLoaded = property.Value.ToString();
                        }
                    }
                    // All three tests are string comparisons: Index "0", MediaLoaded as
                    // bool.ToString() gives "True", and the serial must not be empty.
                    if (index.Equals("0") && mediaLoaded.Equals("True") && !String.IsNullOrEmpty(serialNumber))
                    {
                        return (serialNumber);
                    }
                }
            }
            catch (Exception)
            {
            }
            return (String.Empty);
        }

        /// <summary>
        /// Name of the key container that the vendor public key from the resources is imported into
        /// before a request is encrypted.
        /// </summary>
        internal static string KeyName
        {
            get
            {
                return "UIAStudio0";
            }
        }

        /// <summary>
        /// Name of the per-user client key container. Its key pair seals the user data and decrypts
        /// licences. Its public key is also the key name under which the request carries that key.
        /// </summary>
        internal static string ClientKeyName
        {
            get
            {
                return "UIAStudio0Client";
            }
        }

        /// <summary>
        /// Adds the application name, the assembly hash, the data date and the machine identity to
        /// the dictionary, and never replaces a key that is already there. So a loaded user data
        /// file keeps its first values, and ValidateLicense compares the licence against live
        /// values rather than these.
        /// </summary>
        internal static void GatherOtherUserData(StartupSettings startup, IDictionary<string, string> userdata)
        {
            if (!userdata.ContainsKey("appname"))
            {
                userdata.Add("appname", MeUtils.AppName());
            }

            if (!userdata.ContainsKey("appmd5"))
            {
                // The MD5 of the assembly file that holds Win32Utils, so a rebuilt binary gives a
                // different value.
                userdata.Add("appmd5", ScriptUtils.HashFileMD5(typeof(Win32Utils).Assembly.Location)); 
            }

            if (!userdata.ContainsKey("datadate"))
            {
                // Local time in ticks (100 ns units). Because an existing value is kept, this
                // records when the user data was first created.
                userdata.Add("datadate", DateTime.Now.Ticks.ToString()); 
            }

            // An interface address, computer name or disk serial is recorded only when it can be
            // read; a missing one leaves its key absent.
            String sMacAddr = MacAddress();
            if (!String.IsNullOrEmpty(sMacAddr))
            {
                if (!userdata.ContainsKey("macaddr"))
                {
                    userdata.Add("macaddr", sMacAddr);
                }
            }
            
            String sComputerName = GetComputerName();
            if (!String.IsNullOrEmpty(sComputerName))
            {
                if (!userdata.ContainsKey("computer"))
                {
                    userdata.Add("computer", sComputerName);
                }
            }
            // The disk serial query may return empty, for example when the query throws, and then
            // no "hdid" entry is added.
            String sHDID = GetHardDiskSerialNumber();
            if (!String.IsNullOrEmpty(sHDID))
            {
                if (!userdata.ContainsKey("hdid"))
                {
                    userdata.Add("hdid", sHDID);
                }
            }
        }

        /// <summary>
        /// Returns None when there is no config folder or no user data file yet. Returns Processing
        /// when user data exists but no licence file does. Otherwise it decrypts both with the
        /// client key and returns ValidateLicense's verdict. The path helpers it calls create the
        /// config and lic folders as a side effect.
        /// </summary>
        internal static LicenseRequestState CheckLicense(StartupSettings startup)
        {
            string userdataFile = LocalUserDataFilePath(startup);
            if (String.IsNullOrEmpty(userdataFile)) return LicenseRequestState.None;
            if (!File.Exists(userdataFile)) return LicenseRequestState.None;

            string licFile = LocalLicenseFilePath(startup);
            if (!File.Exists(licFile)) return LicenseRequestState.Processing;

            // Opening a named container uses the key pair already stored under that name, or
            // creates one if the container does not exist. Decryption therefore works only for the
            // same user account whose container sealed the data.
            CspParameters cspParams = new CspParameters();
            cspParams.KeyContainerName = ClientKeyName;
            RSACryptoServiceProvider rsa = new RSACryptoServiceProvider(cspParams);

            // The user data file holds base64 text written by SaveUserDataFile, so it goes through
            // DecryptString (UTF-16 plaintext). The licence file is binary and goes through
            // DecryptFile.
            String content = System.IO.File.ReadAllText(userdataFile, Encoding.UTF8);
            IDictionary<String, String> userdata = DecryptString(rsa, content);
            // Fills in identity values that are missing from the stored data, so ValidateLicense's
            // non-blank checks can see them.
            GatherOtherUserData(startup, userdata);
            IDictionary<String, String> licdata = DecryptFile(rsa, licFile);
            return ValidateLicense(startup, userdata, licdata);
        }

        /// <summary>
        /// Applies three gates in order: identity, then machine, then expiry. The first gate that
        /// fails decides the returned state. Reads userdata with the indexer for each machine key
        /// the licence has.
        /// </summary>
        internal static LicenseRequestState ValidateLicense(StartupSettings startup, IDictionary<String, String> userdata, IDictionary<String, String> licdata)
        {
            // Counts username, email and phone values that are present in both dictionaries,
            // non-blank in the user data, and exactly equal (case-sensitive ordinal comparison).
            int match_num_ident = 0;
            if (licdata.ContainsKey("username"))
            {
                if (userdata.ContainsKey("username"))
                {
                    if (!String.IsNullOrWhiteSpace(userdata["username"]) &&
                        userdata["username"].Equals(licdata["username"]))
                    {
                        match_num_ident++;
                    }
                }
            }

            if (licdata.ContainsKey("email"))
            {
                if (userdata.ContainsKey("email"))
                {
                    if (!String.IsNullOrWhiteSpace(userdata["email"]) &&
                        userdata["email"].Equals(licdata["email"]))
                    {
                        match_num_ident++;
                    }
                }
            }

            if (licdata.ContainsKey("phone"))
            {
                if (userdata.ContainsKey("phone"))
                {
                    if (!String.IsNullOrWhiteSpace(userdata["phone"]) &&
                        userdata["phone"].Equals(licdata["phone"]))
                    {
                        match_num_ident++;
                    }
                }
            }

            // Example: username and email equal, phone different, gives 2, so the check passes.
            // Only the email equal gives 1, so InvalidUserInfomation is returned.
            if (match_num_ident < 2) // user name, email and phone only 1 matched is invalid
            {
                return LicenseRequestState.InvalidUserInfomation;
            }

            // Only the machine keys the licence contains are checked. Each one is compared with
            // the value read live from this machine; the user data value only has to be non-blank.
            int match_num_inst = 0;
            int unmatch_num_inst = 0;
            if (licdata.ContainsKey("macaddr"))
            {
                String realMac = MacAddress();
                // A null live address counts as a mismatch, just like an unequal one.
                if (realMac != null && !String.IsNullOrWhiteSpace(userdata["macaddr"]) &&
                    licdata["macaddr"].Equals(realMac))
                {
                    match_num_inst++;
                }
                else
                {
                    unmatch_num_inst++;
                }
            }

            if (licdata.ContainsKey("computer"))
            {
                if (!String.IsNullOrWhiteSpace(userdata["computer"]) &&
                    licdata["computer"].Equals(GetComputerName()))
                {
                    match_num_inst++;
                }
                else
                {
                    unmatch_num_inst++;
                }
            }

            if (licdata.ContainsKey("hdid"))
            {
                if (!String.IsNullOrWhiteSpace(userdata["hdid"]) &&
                    licdata["hdid"].Equals(GetHardDiskSerialNumber()))
                {
                    match_num_inst++;
                }
                else
                {
                    unmatch_num_inst++;
                }
            }

            // Example: the licence has all three, the interface address and computer name match
            // and the disk serial differs, so match=2 and unmatch=1 and it passes. A licence with
            // only a matching hdid gives 1/0 and passes. A licence with none of the three gives
            // match 0 and fails.
            if (unmatch_num_inst >= 2 || match_num_inst == 0) 
            {
                return LicenseRequestState.InvalidInstanceInfomation;
            }

            // "validity" holds an expiry in DateTime ticks and must be later than the current
            // local time to count as Registered.
            long validity = 0;
            if (licdata.ContainsKey("validity"))
            {
                if (!String.IsNullOrWhiteSpace(licdata["validity"]))
                {
                    // A failed parse leaves validity at 0, so a missing, blank or non-numeric
                    // validity all end as Expired below.
                    if (Int64.TryParse(licdata["validity"], out validity))
                    {
                        // Example: if validity equals DateTime.Now.Ticks plus one day of ticks
                        // (864,000,000,000), the licence is Registered until that moment passes.
                        if (validity > DateTime.Now.Ticks)
                        {
                            return LicenseRequestState.Registered;
                        }
                        else
                        {
                            return LicenseRequestState.Expired;
                        }
                    }
                }
            }

            if (validity == 0)
            {
                return LicenseRequestState.Expired;
            }

            return LicenseRequestState.None;
        }

       /// <summary>
       /// Seals a string and returns base64. Layout: the encrypted key length and the IV length (4
       /// bytes each, BitConverter order), then the RSA-encrypted key, then the IV, then the
       /// Rijndael ciphertext. The DecryptString, DecryptBytes and Decrypt*File methods read
       /// exactly this layout.
       /// </summary>
       internal static String EncryptString(RSACryptoServiceProvider rsa, String inStr)
        {
            // The text is encoded as UTF-16, which is why DecryptString reads it back with
            // Encoding.Unicode.
            byte[] rawBytes = Encoding.Unicode.GetBytes(inStr);

            //The RijndaelManaged class performs symmetric encryption and decryption
            RijndaelManaged EncryptorDecrypter = new RijndaelManaged();
            // A 256-bit block is larger than AES's 128-bit one, so only Rijndael handles it, and
            // the IV is 32 bytes. The new instance generates a random key and IV on creation.
            EncryptorDecrypter.KeySize = 256;
            EncryptorDecrypter.BlockSize = 256;
            EncryptorDecrypter.Mode = CipherMode.CBC;
            ICryptoTransform encryptor = EncryptorDecrypter.CreateEncryptor();

            // PKCS#1 v1.5 padding (false). The result is as long as the RSA modulus, for example
            // 256 bytes for a 2048-bit key.
            byte[] KeyEncrypted = rsa.Encrypt(EncryptorDecrypter.Key, false);

            byte[] LenKeyEncrypted = new byte[4];
            byte[] LenIV = new byte[4];

            // Example with a 2048-bit key: the header is 8 + 256 + 32 = 296 bytes, and the
            // ciphertext starts at offset 296.
            int lKeyEncrypted = KeyEncrypted.Length;
            LenKeyEncrypted = System.BitConverter.GetBytes(lKeyEncrypted);
            int lIV = EncryptorDecrypter.IV.Length;
            LenIV = System.BitConverter.GetBytes(lIV);

            byte[] encryptedBytes = null;

            using (MemoryStream cipherMem = new MemoryStream())
            {
                cipherMem.Write(LenKeyEncrypted, 0, 4);
                cipherMem.Write(LenIV, 0, 4);
                cipherMem.Write(KeyEncrypted, 0, lKeyEncrypted);
                cipherMem.Write(EncryptorDecrypter.IV, 0, lIV);
                // The CryptoStream appends the ciphertext to cipherMem right after the header
                // written above.
                using (CryptoStream encryptStream = new CryptoStream(cipherMem, encryptor, CryptoStreamMode.Write))
                {
                    int iNumBytesRead = 0;
                    int iNumReadTotal = 0;
                    // Copies the plaintext in block-sized chunks (256 / 8 = 32 bytes). The loop
                    // ends when Read returns 0, and that last zero-length Write is harmless.
                    int iByteArrdLen = EncryptorDecrypter.BlockSize / 8;
                    byte[] plainBytes = new byte[iByteArrdLen]; 
                    int posPlainBytes = 0;

                    using (MemoryStream plainTextMem = new MemoryStream(rawBytes, false))
                    {
                        do
                        {
                            iNumBytesRead = plainTextMem.Read(plainBytes, 0, iByteArrdLen);
                            iNumReadTotal += iNumBytesRead;
                            encryptStream.Write(plainBytes, 0, iNumBytesRead);
                            posPlainBytes += iByteArrdLen;
                        } while (iNumBytesRead != 0);
                        // Pads and writes the final block (PKCS7 by default), so a 0-byte
                        // plaintext still yields one 32-byte block.
                        encryptStream.FlushFinalBlock();
                        plainTextMem.Close();
                    }
                    encryptStream.Close();
                }
                // Closing the CryptoStream also closes cipherMem, but MemoryStream.ToArray still
                // works after it is closed.
                encryptedBytes = cipherMem.ToArray();
                cipherMem.Close();
            }

            return System.Convert.ToBase64String(encryptedBytes);
        }

        /// <summary>
        /// Same layout and cipher as EncryptString, but it takes raw bytes, does no text encoding
        /// or base64, and returns the sealed bytes.
        /// </summary>
        internal static byte[] EncryptBytes(RSACryptoServiceProvider rsa, byte[] inBytes)
        {
            //The RijndaelManaged class performs symmetric encryption and decryption
            RijndaelManaged EncryptorDecrypter = new RijndaelManaged();
            EncryptorDecrypter.KeySize = 256;
            EncryptorDecrypter.BlockSize = 256;
            EncryptorDecrypter.Mode = CipherMode.CBC;
            ICryptoTransform encryptor = EncryptorDecrypter.CreateEncryptor();

            byte[] KeyEncrypted = rsa.Encrypt(EncryptorDecrypter.Key, false);

            byte[] LenKeyEncrypted = new byte[4];
            byte[] LenIV = new byte[4];

            int lKeyEncrypted = KeyEncrypted.Length;
            LenKeyEncrypted = System.BitConverter.GetBytes(lKeyEncrypted);
            int lIV = EncryptorDecrypter.IV.Length;
            LenIV = System.BitConverter.GetBytes(lIV);

            byte[] encryptedBytes = null;

            using (MemoryStream cipherMem = new MemoryStream())
            {
                cipherMem.Write(LenKeyEncrypted, 0, 4);
                cipherMem.Write(LenIV, 0, 4);
                cipherMem.Write(KeyEncrypted, 0, lKeyEncrypted);
                cipherMem.Write(EncryptorDecrypter.IV, 0, lIV);
                using (CryptoStream encryptStream = new CryptoStream(cipherMem, encryptor, CryptoStreamMode.Write))
                {
                    int iNumBytesRead = 0;
                    int iNumReadTotal = 0;
                    int bufLen = EncryptorDecrypter.BlockSize / 8;
                    byte[] plainBytes = new byte[bufLen];
                    int posPlainBytes = 0;

                    using (MemoryStream plainTextMem = new MemoryStream(inBytes, false))
                    {
                        do
                        {
                            iNumBytesRead = plainTextMem.Read(plainBytes, 0, bufLen);
                            iNumReadTotal += iNumBytesRead;
                            encryptStream.Write(plainBytes, 0, iNumBytesRead);
                            posPlainBytes += bufLen;
                        } while (iNumBytesRead != 0);
                        encryptStream.FlushFinalBlock();
                        plainTextMem.Close();
                    }
                    encryptStream.Close();
                }
                encryptedBytes = cipherMem.ToArray();
                cipherMem.Close();
            }

            return encryptedBytes;
        }

        /// <summary>
        /// Same layout as EncryptBytes, written straight to outFile instead of returned.
        /// </summary>
        internal static void EncryptBytesToFile(RSACryptoServiceProvider rsa, byte[] inBytes, String outFile)
        {
            //The RijndaelManaged class performs symmetric encryption and decryption
            RijndaelManaged EncryptorDecrypter = new RijndaelManaged();
            EncryptorDecrypter.KeySize = 256;
            EncryptorDecrypter.BlockSize = 256;
            EncryptorDecrypter.Mode = CipherMode.CBC;
            ICryptoTransform encryptor = EncryptorDecrypter.CreateEncryptor();

            byte[] KeyEncrypted = rsa.Encrypt(EncryptorDecrypter.Key, false);

            byte[] LenKeyEncrypted = new byte[4];
            byte[] LenIV = new byte[4];

            int lKeyEncrypted = KeyEncrypted.Length;
            LenKeyEncrypted = System.BitConverter.GetBytes(lKeyEncrypted);
            int lIV = EncryptorDecrypter.IV.Length;
            LenIV = System.BitConverter.GetBytes(lIV);


            // FileMode.Create replaces any existing file, so a failure partway leaves a truncated
            // output.
            using (FileStream cipherFile = new FileStream(outFile, FileMode.Create))
            {
                cipherFile.Write(LenKeyEncrypted, 0, 4);
                cipherFile.Write(LenIV, 0, 4);
                cipherFile.Write(KeyEncrypted, 0, lKeyEncrypted);
                cipherFile.Write(EncryptorDecrypter.IV, 0, lIV);
                using (CryptoStream encryptStream = new CryptoStream(cipherFile, encryptor, CryptoStreamMode.Write))
                {
                    int numBytesRead = 0;
                    int numBytesTotal = 0;
                    int bufLen = EncryptorDecrypter.BlockSize / 8;
                    byte[] plainBytes = new byte[bufLen];
                    int posPlainBytes = 0;

                    using (MemoryStream srcFile = new MemoryStream(inBytes, false))
                    {
                        do
                        {
                            numBytesRead = srcFile.Read(plainBytes, 0, bufLen);
                            numBytesTotal += numBytesRead;
                            encryptStream.Write(plainBytes, 0, numBytesRead);
                            posPlainBytes += bufLen;
                        } while (numBytesRead != 0);
                        encryptStream.FlushFinalBlock();
                        srcFile.Close();
                    }
                    encryptStream.Close();
                }
                cipherFile.Close();
            }
        }

        /// <summary>
        /// Same layout, with the plaintext read from inFile and the result written to outFile.
        /// </summary>
        internal static void EncryptFile(RSACryptoServiceProvider rsa, String inFile, String outFile)
        {
            //The RijndaelManaged class performs symmetric encryption and decryption
            RijndaelManaged EncryptorDecrypter = new RijndaelManaged();
            EncryptorDecrypter.KeySize = 256;
            EncryptorDecrypter.BlockSize = 256;
            EncryptorDecrypter.Mode = CipherMode.CBC;
            ICryptoTransform encryptor = EncryptorDecrypter.CreateEncryptor();

            byte[] KeyEncrypted = rsa.Encrypt(EncryptorDecrypter.Key, false);

            byte[] LenKeyEncrypted = new byte[4];
            byte[] LenIV = new byte[4];

            int lKeyEncrypted = KeyEncrypted.Length;
            LenKeyEncrypted = System.BitConverter.GetBytes(lKeyEncrypted);
            int lIV = EncryptorDecrypter.IV.Length;
            LenIV = System.BitConverter.GetBytes(lIV);


            using (FileStream cipherFile = new FileStream(outFile, FileMode.Create))
            {
                cipherFile.Write(LenKeyEncrypted, 0, 4);
                cipherFile.Write(LenIV, 0, 4);
                cipherFile.Write(KeyEncrypted, 0, lKeyEncrypted);
                cipherFile.Write(EncryptorDecrypter.IV, 0, lIV);
                using (CryptoStream encryptStream = new CryptoStream(cipherFile, encryptor, CryptoStreamMode.Write))
                {
                    int numBytesRead = 0;
                    int numBytesTotal = 0;
                    int bufLen = EncryptorDecrypter.BlockSize / 8;
                    byte[] plainBytes = new byte[bufLen];
                    int posPlainBytes = 0;

                    // FileMode.Open throws FileNotFoundException if inFile is missing, and by then
                    // outFile has already been created with the header.
                    using (FileStream srcFile = new FileStream(inFile, FileMode.Open))
                    {
                        do
                        {
                            numBytesRead = srcFile.Read(plainBytes, 0, bufLen);
                            numBytesTotal += numBytesRead;
                            encryptStream.Write(plainBytes, 0, numBytesRead);
                            posPlainBytes += bufLen;
                        } while (numBytesRead != 0);
                        encryptStream.FlushFinalBlock();
                        srcFile.Close();
                    }
                    encryptStream.Close();
                }
                cipherFile.Close();
            }
        }

        /// <summary>
        /// Reverses the Encrypt* layout from a file and parses the plaintext as UTF-8 key=value
        /// lines. Needs the private key of the container that rsa was opened on.
        /// </summary>
        internal static IDictionary<String, String> DecryptLicenseFile(RSACryptoServiceProvider rsa, String licFile)
        {
            //The RijndaelManaged class performs symmetric encryption and decryption
            RijndaelManaged EncryptorDecrypter = new RijndaelManaged();
            EncryptorDecrypter.KeySize = 256;
            EncryptorDecrypter.BlockSize = 256;
            EncryptorDecrypter.Mode = CipherMode.CBC;

            IDictionary<String, String> kvp = new Dictionary<String, String>();

            byte[] plainBytes = new byte[4];
            byte[] IVBytes = new byte[4];

            using (FileStream cipherFile = new FileStream(licFile, FileMode.Open))
            {
                cipherFile.Seek(0, SeekOrigin.Begin);
                cipherFile.Read(plainBytes, 0, 3);
                cipherFile.Seek(4, SeekOrigin.Begin);
                cipherFile.Read(IVBytes, 0, 3);
                // The two header fields give the sizes of the encrypted key and the IV, and they
                // determine every later offset.
                int encryptedKeyLen = System.BitConverter.ToInt32(plainBytes, 0);
                int IVLen = System.BitConverter.ToInt32(IVBytes, 0);
                // Offset where the ciphertext starts: 8 header bytes plus the key and the IV.
                // Example: 8 + 256 + 32 = 296.
                int lenKeyIV = encryptedKeyLen + IVLen + 8;
                int lenContent = (int)cipherFile.Length - lenKeyIV;
                byte[] enKeyBytes = new byte[encryptedKeyLen];
                byte[] IVBytes2 = new byte[IVLen];
                cipherFile.Seek(8, SeekOrigin.Begin);
                cipherFile.Read(enKeyBytes, 0, encryptedKeyLen);
                cipherFile.Seek(8 + encryptedKeyLen, SeekOrigin.Begin);
                cipherFile.Read(IVBytes2, 0, IVLen);
                // Throws CryptographicException when the key was not sealed to this container's
                // public key; this method does not catch it.
                byte[] KeyPlain = rsa.Decrypt(enKeyBytes, false);
                ICryptoTransform decryptor = EncryptorDecrypter.CreateDecryptor(KeyPlain, IVBytes2);

                using (MemoryStream memoryStream = new MemoryStream())
                {
                    int iNumBytesRead = 0;
                    int iNumReadTotal = 0;
                    int iByteArrdLen = EncryptorDecrypter.BlockSize / 8;
                    byte[] cipherBytes = new byte[iByteArrdLen];
                    // Skips the header so that only ciphertext goes through the decryptor.
                    cipherFile.Seek(lenKeyIV, SeekOrigin.Begin);
                    using (CryptoStream decryptStream = new CryptoStream(memoryStream, decryptor, CryptoStreamMode.Write))
                    {
                        do
                        {
                            iNumBytesRead = cipherFile.Read(cipherBytes, 0, iByteArrdLen);
                            iNumReadTotal += iNumBytesRead;
                            decryptStream.Write(cipherBytes, 0, iNumBytesRead);
                        } while (iNumBytesRead != 0);
                        // Removes the padding. Wrong key bytes or a damaged ciphertext usually
                        // throw here.
                        decryptStream.FlushFinalBlock();
                        decryptStream.Close();
                    }

                    StreamReader sr = new StreamReader(new MemoryStream(memoryStream.ToArray(), false), Encoding.UTF8);
                    String line = String.Empty;
                    // Reading stops at the first empty line or at the end, so anything after a
                    // blank line is ignored.
                    do
                    {
                        line = sr.ReadLine();
                        if (!String.IsNullOrEmpty(line))
                        {
                            // Splits at the first '=', so values may contain '=' but keys may not.
                            // Lines without '=' are skipped.
                            int index = line.IndexOf('=');
                            if (index != -1)
                            {
                                String key = line.Substring(0, index).Trim();
                                String val = line.Substring(index + 1).Trim();
                                // Dictionary.Add throws ArgumentException on a repeated key.
                                kvp.Add(key, val);
                            }
                        }
                    } while (!String.IsNullOrEmpty(line));
                    memoryStream.Close();
                }
                cipherFile.Close();
            }

            return kvp;
        }

        /// <summary>
        /// Same as DecryptLicenseFile: decrypts a file in the Encrypt* layout and parses UTF-8
        /// key=value lines, stopping at the first empty line. LoadLicenseFile and CheckLicense use
        /// it for license.lic.
        /// </summary>
        internal static IDictionary<String, String> DecryptFile(RSACryptoServiceProvider rsa, String inFile)
        {
            //The RijndaelManaged class performs symmetric encryption and decryption
            RijndaelManaged EncryptorDecrypter = new RijndaelManaged();
            EncryptorDecrypter.KeySize = 256;
            EncryptorDecrypter.BlockSize = 256;
            EncryptorDecrypter.Mode = CipherMode.CBC;

            IDictionary<String, String> kvp = new Dictionary<String, String>();

            byte[] plainBytes = new byte[4];
            byte[] IVBytes = new byte[4];

            using (FileStream cipherFile = new FileStream(inFile, FileMode.Open))
            {
                cipherFile.Seek(0, SeekOrigin.Begin);
                cipherFile.Read(plainBytes, 0, 3);
                cipherFile.Seek(4, SeekOrigin.Begin);
                cipherFile.Read(IVBytes, 0, 3);
                int encryptedKeyLen = System.BitConverter.ToInt32(plainBytes, 0);
                int IVLen = System.BitConverter.ToInt32(IVBytes, 0);
                int lenKeyIV = encryptedKeyLen + IVLen + 8;
                int lenContent = (int)cipherFile.Length - lenKeyIV;
                byte[] enKeyBytes = new byte[encryptedKeyLen];
                byte[] IVBytes2 = new byte[IVLen];
                cipherFile.Seek(8, SeekOrigin.Begin);
                cipherFile.Read(enKeyBytes, 0, encryptedKeyLen);
                cipherFile.Seek(8 + encryptedKeyLen, SeekOrigin.Begin);
                cipherFile.Read(IVBytes2, 0, IVLen);
                byte[] KeyPlain = rsa.Decrypt(enKeyBytes, false);
                ICryptoTransform decryptor = EncryptorDecrypter.CreateDecryptor(KeyPlain, IVBytes2);

                using (MemoryStream memoryStream = new MemoryStream())
                {
                    int iNumBytesRead = 0;
                    int iNumReadTotal = 0;
                    int iByteArrdLen = EncryptorDecrypter.BlockSize / 8;
                    byte[] cipherBytes = new byte[iByteArrdLen];
                    cipherFile.Seek(lenKeyIV, SeekOrigin.Begin);
                    using (CryptoStream decryptStream = new CryptoStream(memoryStream, decryptor, CryptoStreamMode.Write))
                    {
                        do
                        {
                            iNumBytesRead = cipherFile.Read(cipherBytes, 0, iByteArrdLen);
                            iNumReadTotal += iNumBytesRead;
                            decryptStream.Write(cipherBytes, 0, iNumBytesRead);
                        } while (iNumBytesRead != 0);
                        decryptStream.FlushFinalBlock();
                        decryptStream.Close();
                    }
                    // The decrypted bytes are read as UTF-8, so anything sealed for this method
                    // must carry UTF-8 text, unlike EncryptString's UTF-16.
                    using (MemoryStream plainTextMem = new MemoryStream(memoryStream.ToArray(), false))
                    {
                        StreamReader sr = new StreamReader(plainTextMem, Encoding.UTF8);
                        String line = String.Empty;
                        do
                        {
                            line = sr.ReadLine();
                            if (!String.IsNullOrEmpty(line))
                            {
                                int index = line.IndexOf('=');
                                if (index != -1)
                                {
                                    String key = line.Substring(0, index).Trim();
                                    String val = line.Substring(index + 1).Trim();
                                    kvp.Add(key, val);
                                }
                            }
                        } while (!String.IsNullOrEmpty(line));
                        plainTextMem.Close();
                    }
                    memoryStream.Close();
                }
                cipherFile.Close();
            }
            return kvp;
        }

        /// <summary>
        /// Same decryption and UTF-8 parsing as DecryptFile, from an in-memory buffer.
        /// LoadLicenseContent uses it for a pasted licence.
        /// </summary>
        internal static IDictionary<String, String> DecryptBytes(RSACryptoServiceProvider rsa, byte[] inFile)
        {
            //The RijndaelManaged class performs symmetric encryption and decryption
            RijndaelManaged EncryptorDecrypter = new RijndaelManaged();
            EncryptorDecrypter.KeySize = 256;
            EncryptorDecrypter.BlockSize = 256;
            EncryptorDecrypter.Mode = CipherMode.CBC;

            IDictionary<String, String> kvp = new Dictionary<String, String>();

            byte[] plainBytes = new byte[4];
            byte[] IVBytes = new byte[4];

            // The stream is read-only over the caller's array, so the input is not changed.
            using (MemoryStream cipherFile = new MemoryStream(inFile, false))
            {
                cipherFile.Seek(0, SeekOrigin.Begin);
                cipherFile.Read(plainBytes, 0, 3);
                cipherFile.Seek(4, SeekOrigin.Begin);
                cipherFile.Read(IVBytes, 0, 3);
                int encryptedKeyLen = System.BitConverter.ToInt32(plainBytes, 0);
                int IVLen = System.BitConverter.ToInt32(IVBytes, 0);
                int lenKeyIV = encryptedKeyLen + IVLen + 8;
                int lenContent = (int)cipherFile.Length - lenKeyIV;
                byte[] enKeyBytes = new byte[encryptedKeyLen];
                byte[] IVBytes2 = new byte[IVLen];
                cipherFile.Seek(8, SeekOrigin.Begin);
                cipherFile.Read(enKeyBytes, 0, encryptedKeyLen);
                cipherFile.Seek(8 + encryptedKeyLen, SeekOrigin.Begin);
                cipherFile.Read(IVBytes2, 0, IVLen);
                byte[] KeyPlain = rsa.Decrypt(enKeyBytes, false);
                ICryptoTransform decryptor = EncryptorDecrypter.CreateDecryptor(KeyPlain, IVBytes2);

                using (MemoryStream memoryStream = new MemoryStream())
                {
                    int iNumBytesRead = 0;
                    int iNumReadTotal = 0;
                    int iByteArrdLen = EncryptorDecrypter.BlockSize / 8;
                    byte[] cipherBytes = new byte[iByteArrdLen];
                    cipherFile.Seek(lenKeyIV, SeekOrigin.Begin);
                    using (CryptoStream decryptStream = new CryptoStream(memoryStream, decryptor, CryptoStreamMode.Write))
                    {
                        do
                        {
                            iNumBytesRead = cipherFile.Read(cipherBytes, 0, iByteArrdLen);
                            iNumReadTotal += iNumBytesRead;
                            decryptStream.Write(cipherBytes, 0, iNumBytesRead);
                        } while (iNumBytesRead != 0);
                        decryptStream.FlushFinalBlock();
                        decryptStream.Close();
                    }
                    using (MemoryStream plainTextMem = new MemoryStream(memoryStream.ToArray(), false))
                    {
                        StreamReader sr = new StreamReader(plainTextMem, Encoding.UTF8);
                        String line = String.Empty;
                        do
                        {
                            line = sr.ReadLine();
                            if (!String.IsNullOrEmpty(line))
                            {
                                int index = line.IndexOf('=');
                                if (index != -1)
                                {
                                    String key = line.Substring(0, index).Trim();
                                    String val = line.Substring(index + 1).Trim();
                                    kvp.Add(key, val);
                                }
                            }
                        } while (!String.IsNullOrEmpty(line));
                        plainTextMem.Close();
                    }
                    memoryStream.Close();
                }
                cipherFile.Close();
            }
            return kvp;
        }


        /// <summary>
        /// Decodes base64 text from EncryptString, decrypts it, and parses UTF-16 key=value lines.
        /// Returns null only when RSA decryption of the key fails; other errors propagate.
        /// </summary>
        internal static IDictionary<String, String> DecryptString(RSACryptoServiceProvider rsa, String inStr)
        {
            // Throws FormatException if the input is not valid base64.
            byte[] rawBytes = System.Convert.FromBase64String(inStr);

            IDictionary<String, String> kvp = new Dictionary<String, String>();

            //The RijndaelManaged class performs symmetric encryption and decryption
            RijndaelManaged EncryptorDecrypter = new RijndaelManaged();
            EncryptorDecrypter.KeySize = 256;
            EncryptorDecrypter.BlockSize = 256;
            EncryptorDecrypter.Mode = CipherMode.CBC;

            byte[] plainBytes = new byte[4];
            byte[] IVBytes = new byte[4];

            using (MemoryStream cipherFile = new MemoryStream(rawBytes, false))
            {
                cipherFile.Seek(0, SeekOrigin.Begin);
                cipherFile.Read(plainBytes, 0, 3);
                cipherFile.Seek(4, SeekOrigin.Begin);
                cipherFile.Read(IVBytes, 0, 3);
                int encryptedKeyLen = System.BitConverter.ToInt32(plainBytes, 0);
                int IVLen = System.BitConverter.ToInt32(IVBytes, 0);
                int lenKeyIV = encryptedKeyLen + IVLen + 8;
                int lenContent = (int)cipherFile.Length - lenKeyIV;
                byte[] enKeyBytes = new byte[encryptedKeyLen];
                byte[] IVBytes2 = new byte[IVLen];
                cipherFile.Seek(8, SeekOrigin.Begin);
                cipherFile.Read(enKeyBytes, 0, encryptedKeyLen);
                cipherFile.Seek(8 + encryptedKeyLen, SeekOrigin.Begin);
                cipherFile.Read(IVBytes2, 0, IVLen);

                byte[] KeyPlain = null;
                // A key sealed to another container ends here with null instead of an exception,
                // so callers must expect null.
                try
                {
                    KeyPlain = rsa.Decrypt(enKeyBytes, false);
                }
                catch (CryptographicException)
                {
                    // license file is invalid
                    return null;
                }
                ICryptoTransform decryptor = EncryptorDecrypter.CreateDecryptor(KeyPlain, IVBytes2);

                using (MemoryStream memoryStream = new MemoryStream())
                {
                    int iNumBytesRead = 0;
                    int iNumReadTotal = 0;
                    int iByteArrdLen = EncryptorDecrypter.BlockSize / 8;
                    byte[] cipherBytes = new byte[iByteArrdLen];
                    cipherFile.Seek(lenKeyIV, SeekOrigin.Begin);
                    using (CryptoStream decryptStream = new CryptoStream(memoryStream, decryptor, CryptoStreamMode.Write))
                    {
                        do
                        {
                            iNumBytesRead = cipherFile.Read(cipherBytes, 0, iByteArrdLen);
                            iNumReadTotal += iNumBytesRead;
                            decryptStream.Write(cipherBytes, 0, iNumBytesRead);
                        } while (iNumBytesRead != 0);
                        decryptStream.FlushFinalBlock();
                        decryptStream.Close();
                    }
                    using (MemoryStream plainTextMem = new MemoryStream(memoryStream.ToArray(), false))
                    {
                        // Matches EncryptString's Encoding.Unicode; reading it as UTF-8 would
                        // garble the keys.
                        StreamReader sr = new StreamReader(plainTextMem, Encoding.Unicode);
                        String line = String.Empty;
                        do
                        {
                            line = sr.ReadLine();
                            if (!String.IsNullOrEmpty(line))
                            {
                                int index = line.IndexOf('=');
                                if (index != -1)
                                {
                                    String key = line.Substring(0, index).Trim();
                                    String val = line.Substring(index + 1).Trim();
                                    kvp.Add(key, val);
                                }
                            }
                        } while (!String.IsNullOrEmpty(line));
                        plainTextMem.Close();
                    }
                    memoryStream.Close();
                }
                cipherFile.Close();
            }
            return kvp;
        }

        /// <summary>
        /// Posts one form field named "rd" with a fixed text to the registrar service and decodes
        /// the reply as UTF-8.
        /// </summary>
        internal static void Step1_postdata(StartupSettings startup)
        {
            using (WebClient client = new WebClient())
            {
                NameValueCollection postParams = new NameValueCollection
                                              {
                                                  { "rd", "public key encrypted registration data" },
                                              };
                byte[] returnData = client.UploadValues("http://www.registrar.example/service/registrar", postParams);
                String sReturn = Encoding.UTF8.GetString(returnData);
            }
        }

        internal static void EncryptUserData(StartupSettings startup, IDictionary<String, String> userdata)
        {
        }

        /// <summary>
        /// Writes nothing when there is no config folder. Otherwise it seals the data to the client
        /// key and overwrites userdata.enc.
        /// </summary>
        internal static void SaveLocalUserData(StartupSettings startup, IDictionary<String, String> userdata)
        {
            String file = LocalUserDataFilePath(startup);
            if (!String.IsNullOrEmpty(file)) SaveUserDataFile(userdata, file);
        }

        /// <summary>
        /// Writes nothing when there is no config folder. The call adds the client public key to
        /// the given dictionary.
        /// </summary>
        internal static void SaveLocalLicenseRequestData(StartupSettings startup, IDictionary<String, String> userdata)
        {
            String file = LocalLicenseRequestFilePath(startup);
            if (!String.IsNullOrEmpty(file)) SaveLicenseRequestFile(userdata, file);
        }

        /// <summary>
        /// Returns &lt;config&gt;/lic/userdata.enc, creating both folders if missing, or an empty
        /// string when no config folder is set.
        /// </summary>
        internal static String LocalUserDataFilePath(StartupSettings startup)
        {
            String configDir = startup.ConfigDirectory;
            if (String.IsNullOrEmpty(configDir)) return String.Empty;
            if (!Directory.Exists(configDir))
            {
                Directory.CreateDirectory(configDir);
            }
            String licDir = Path.Combine(configDir, "lic");
            if (!Directory.Exists(licDir))
            {
                Directory.CreateDirectory(licDir);
            }

            return Path.Combine(licDir, "userdata.enc");
        }

        /// <summary>
        /// Returns &lt;config&gt;/lic/license.req, with the same folder creation and the same empty
        /// result as LocalUserDataFilePath.
        /// </summary>
        internal static String LocalLicenseRequestFilePath(StartupSettings startup)
        {
            String configDir = startup.ConfigDirectory;
            if (String.IsNullOrEmpty(configDir)) return String.Empty;
            if (!Directory.Exists(configDir))
            {
                Directory.CreateDirectory(configDir);
            }
            String licDir = Path.Combine(configDir, "lic");
            if (!Directory.Exists(licDir))
            {
                Directory.CreateDirectory(licDir);
            }

            return Path.Combine(licDir, "license.req");
        }

        /// <summary>
        /// Returns &lt;config&gt;/lic/license.lic, with the same folder creation and the same empty
        /// result as LocalUserDataFilePath.
        /// </summary>
        internal static String LocalLicenseFilePath(StartupSettings startup)
        {
            String configDir = startup.ConfigDirectory;
            if (String.IsNullOrEmpty(configDir)) return String.Empty;
            if (!Directory.Exists(configDir))
            {
                Directory.CreateDirectory(configDir);
            }
            String licDir = Path.Combine(configDir, "lic");
            if (!Directory.Exists(licDir))
            {
                Directory.CreateDirectory(licDir);
            }

            return Path.Combine(licDir, "license.lic");
        }

        /// <summary>
        /// Turning persistence off before Clear removes the key pair from the named container. Data
        /// sealed to that container can no longer be decrypted, and a new pair is created on next
        /// use.
        /// </summary>
        internal static void DeleteKeyFromContainer(string skey)
        {
            CspParameters cspParams = new CspParameters();
            cspParams.KeyContainerName = skey;
            RSACryptoServiceProvider rsa = new RSACryptoServiceProvider(cspParams);
            rsa.PersistKeyInCsp = false;
            rsa.Clear();
        }

        /// <summary>
        /// Opens or creates the client container and keeps its key pair stored for later runs.
        /// </summary>
        internal static void CreateUserAsmKeys()
        {
            CspParameters cspParams = new CspParameters();
            cspParams.KeyContainerName = ClientKeyName;
            RSACryptoServiceProvider rsa = new RSACryptoServiceProvider(cspParams);
            rsa.PersistKeyInCsp = true;
        }

        /// <summary>
        /// Unlike the path helpers, this creates no folders. It returns null when the config
        /// folder, the lic folder or the user data file is missing, and otherwise the decrypted
        /// user data, which may also be null.
        /// </summary>
        internal static IDictionary<String, String> DetectLocalCopy(StartupSettings startup)
        {
            IDictionary<String, String> ret = null;
            String configDir = startup.ConfigDirectory;
            if (String.IsNullOrEmpty(configDir)) return null;
            if (!Directory.Exists(configDir)) return null;

            String licDir = Path.Combine(configDir, "lic");
            if (!Directory.Exists(licDir)) return null;

            String loginFile = Path.Combine(licDir, "userdata.enc");

            if (File.Exists(loginFile))
            {
                ret = LoadUserDataFile(loginFile);
            }

            return ret;
        }

        /// <summary>
        /// Reads the base64 text of a user data file and decrypts it with the client key. Returns
        /// null when that key cannot decrypt it.
        /// </summary>
        internal static IDictionary<String, String> LoadUserDataFile(String userdataFile)
        {
            CspParameters cspParams = new CspParameters();
            cspParams.KeyContainerName = ClientKeyName;
            RSACryptoServiceProvider rsa = new RSACryptoServiceProvider(cspParams);
            // Logs the container name to the console only; the value is not used.
            Console.WriteLine("key added to container: {0}", rsa.CspKeyContainerInfo.KeyContainerName);
            String content = System.IO.File.ReadAllText(userdataFile, Encoding.UTF8);
            IDictionary<String, String> userdata = DecryptString(rsa, content);
            return userdata;
        }

        /// <summary>
        /// Decrypts a binary licence file with the client private key. Exceptions from a wrong key
        /// or a damaged file reach the caller.
        /// </summary>
        internal static IDictionary<String, String> LoadLicenseFile(String licenseFile)
        {
            CspParameters cspParams = new CspParameters();
            cspParams.KeyContainerName = ClientKeyName;
            RSACryptoServiceProvider rsa = new RSACryptoServiceProvider(cspParams);
            IDictionary<String, String> lic = DecryptFile(rsa, licenseFile);
            return lic;           
        }

        /// <summary>
        /// Turns pasted base64 into a licence dictionary. A FormatException or
        /// CryptographicException reaches the caller, and the licence dialog reports it.
        /// </summary>
        internal static IDictionary<String, String> LoadLicenseContent(String licenseContent)
        {
            byte[] rawBytes = System.Convert.FromBase64String(licenseContent);
            CspParameters cspParams = new CspParameters();
            cspParams.KeyContainerName = ClientKeyName;
            RSACryptoServiceProvider rsa = new RSACryptoServiceProvider(cspParams);
            IDictionary<String, String> lic = DecryptBytes(rsa, rawBytes);
            return lic;
        }

        /// <summary>
        /// Writes every entry as a key=value line and seals the text to the client key, so only
        /// this container can read it back. Stored as base64 text in UTF-8.
        /// </summary>
        internal static void SaveUserDataFile(IDictionary<String, String> userdata, String file)
        {
            CspParameters cspParams = new CspParameters();
            cspParams.KeyContainerName = ClientKeyName;
            RSACryptoServiceProvider rsa = new RSACryptoServiceProvider(cspParams);
            Console.WriteLine("key added to container: {0}", rsa.CspKeyContainerInfo.KeyContainerName);

            StringBuilder sb = new StringBuilder();
            foreach (KeyValuePair<String, String> kvp in userdata)
            {
                // A value containing a line break would be read back as several lines, and an
                // empty line would end parsing. Values must therefore stay on one line.
                sb.AppendLine(kvp.Key + "=" + kvp.Value);
            }
            String cipher = EncryptString(rsa, sb.ToString());
            File.WriteAllText(file, cipher, Encoding.UTF8);
        }

        /// <summary>
        /// Adds the client public key to the caller's dictionary under ClientKeyName, writes all
        /// entries as lines, and seals them to the vendor public key. Only the holder of the vendor
        /// private key can read the request, and the reply can be sealed to the client key.
        /// </summary>
        internal static String CreateLicenseRequestContent(IDictionary<String, String> userdata)
        {
            CspParameters cspParams = new CspParameters();
            cspParams.KeyContainerName = ClientKeyName;
            RSACryptoServiceProvider rsa = new RSACryptoServiceProvider(cspParams);
            // false exports only the public parameters (modulus and exponent) as XML; the private
            // key stays in the container.
            String clientKey = rsa.ToXmlString(false);

            // Removing first lets the call be repeated on the same dictionary without Add throwing
            // on a duplicate key.
            if (userdata.ContainsKey(ClientKeyName))
            {
                userdata.Remove(ClientKeyName);
            }
            userdata.Add(ClientKeyName, clientKey);

            StringBuilder sb = new StringBuilder();
            foreach (KeyValuePair<String, String> kvp in userdata)
            {
                sb.AppendLine(kvp.Key + "=" + kvp.Value);
            }

            // Imports the public key from the resources into the KeyName container; that key only
            // encrypts here.
            CspParameters cspParams2 = new CspParameters();
            cspParams2.KeyContainerName = LicenseUtils.KeyName;
            RSACryptoServiceProvider rsa2 = new RSACryptoServiceProvider(cspParams2);
            // Import public key
            rsa2.FromXmlString(Resources.publickey);
            String cipher = EncryptString(rsa2, sb.ToString());

            return cipher;
        }

        /// <summary>
        /// Overwrites the request file with the base64 request text in UTF-8. The licence dialog
        /// reads this file back and shows it to the user.
        /// </summary>
        internal static void SaveLicenseRequestFile(IDictionary<String, String> userdata, String file)
        {
            String cipher = CreateLicenseRequestContent(userdata);
            File.WriteAllText(file, cipher, Encoding.UTF8);
        }

        internal static void ClientValidateUserData(IDictionary<String, String> userdata)
        { 
        }

        /// <summary>
        /// Builds the request lines from the dictionary as given, without adding the client key,
        /// and seals them to the vendor public key. It then posts them to the registrar service as
        /// "rd" and treats the reply as a base64 licence.
        /// </summary>
        internal static LicenseRequestState PostLicenseRequest(StartupSettings startup, IDictionary<String, String> userdata)
        {
            using (WebClient client = new WebClient())
            {
                NameValueCollection inputData = new NameValueCollection();
                StringBuilder sb = new StringBuilder();
                foreach (KeyValuePair<String, String> kvp in userdata)
                {
                    sb.AppendLine(kvp.Key + "=" + kvp.Value);
                }

                CspParameters cspParams2 = new CspParameters();
                cspParams2.KeyContainerName = LicenseUtils.KeyName;
                RSACryptoServiceProvider rsa2 = new RSACryptoServiceProvider(cspParams2);
                // Import public key
                rsa2.FromXmlString(Resources.publickey);
                String cipher = EncryptString(rsa2, sb.ToString());

                // Blocks until the service replies. Network failures propagate as WebException.
                byte[] returnData = client.UploadValues("http://www.registrar.example/service/registrar", new NameValueCollection
                { 
                    { "rd", cipher }, 
                });
                String returned = Encoding.UTF8.GetString(returnData);
                // A reply that is not base64 throws FormatException here.
                byte[] lic = System.Convert.FromBase64String(returned);
                IDictionary<String, String> licdata = DecryptBytes(rsa2, lic);
                // Validates against the given user data, with the same rules as CheckLicense.
                LicenseRequestState state = ValidateLicense(startup, userdata, licdata);
                if (state == LicenseRequestState.Registered)
                {
                    // The licence file is saved only when validation gives Registered, in the same
                    // raw form that CheckLicense later decrypts.
                    System.IO.File.WriteAllBytes(LocalLicenseFilePath(startup), lic);
                }
            }
            return LicenseRequestState.None;
        }
    }
}
