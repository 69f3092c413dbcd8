/*
 * Keeps named login profiles as Generic entries in the credential store exposed by
 * StoredCredential, recognizing only entries whose description equals StoredProfileDescription.
 * AddProfile and UpdateProfile encrypt passwords with Cryptographer.RijndaelEncrypt before saving
 * them. GetNetworkCredentials decrypts them with the same constants, and GetPasswordForProfile
 * builds on it. IsProfileExist gates reading and updating. Errors are logged through LogService
 * and turned into false, an empty result or default credentials instead of being thrown.
 */
using System;
using System.Collections.Generic;
using System.Net;
using System.Runtime.InteropServices;
using System.Security;

using Pelvera.Enterprise.Services.Logging;

using Pelvera.Windows.Application.Text;

using Pelvera.Windows.Management;

namespace Azure_Management_Suite_Common
{
    public class ProfileManagement
    {
        private const string MODULE_NAME = "ProfileManagerBase";
        /// <summary>
        /// These encryption inputs are passed identically to every encrypt and decrypt call in this
        /// class, so a stored password is read back with the same set that saved it.
        /// </summary>
        private const string EncryptionAdditive = "<PROFILE_PASSPHRASE>";
        private const string EncryptionHashAlgorithm = "<PROFILE_SALT>";
        private const int EncryptionIterationCount = 1000;
        private const string EncryptionSharedSecret = "<PROFILE_SHARED_SECRET>";
        private const int EncryptionStrength = 256;

        /// <summary>
        /// Marker written into each saved entry's description. IsProfileExist and GetProfile
        /// compare it case-insensitively to tell profiles apart from other generic credentials.
        /// </summary>
        private const string StoredProfileDescription = "Pelvera Stored Profile";

        ///<summary>
        ///<para>Check for the existence of the profile or not</para>
        ///</summary>
        ///<param name="ProfileName">Profile Name</param>
        ///<returns>returns true if profile exists else false</returns>
        public static bool IsProfileExist(string ProfileName)
        {
            bool IsTrue = false;
            // The existence check avoids loading a missing entry. An entry that exists but carries
            // another description yields false, and a failed load is logged and also yields false.
            if (StoredCredential.Exists(ProfileName, StoredCredentialType.Generic))
            {
                try
                {
                    StoredCredential objStoredcred = null;
                    objStoredcred = new StoredCredential(ProfileName, StoredCredentialType.Generic);
                    objStoredcred.Load();
                    IsTrue = string.Equals(objStoredcred.Description, StoredProfileDescription, StringComparison.InvariantCultureIgnoreCase);
                }
                catch (Exception ex)
                {
                    LogService.WriteToLog(MODULE_NAME, "IsProfileExist", ex.Message);
                }
            }
            return IsTrue;
        }

        ///<summary>
        ///<para>Use to get network credential of the profile</para>
        ///</summary>
        ///<param name="ProfileName">Profile Name</param>
        ///<returns>returns ICredentials  with credentials</returns>
        public static ICredentials GetNetworkCredentials(string ProfileName)
        {
            string strUserName;
            string strPassword = null;
            StoredCredential storedcred = null;
            ICredentials credentials;

            // DefaultCredentials is returned for a missing profile or any failure below, so a
            // caller gets the process's own credentials instead of an error.
            credentials = CredentialCache.DefaultCredentials;
            if (IsProfileExist(ProfileName))
            {
                try
                {
                    storedcred = new StoredCredential(ProfileName, StoredCredentialType.Generic);
                    storedcred.Load();
                    // The SecureString is copied to an unmanaged BSTR so it can be read as a
                    // string; the finally below frees that BSTR even when decryption throws.
                    IntPtr pw = Marshal.SecureStringToBSTR(storedcred.Password);
                    try
                    {
                        strPassword = Marshal.PtrToStringBSTR(pw);

                        // The stored password is ciphertext written by AddProfile or
                        // UpdateProfile, so it is decrypted here before use.
                        strPassword = Cryptographer.RijndaelDecrypt(strPassword, EncryptionAdditive, EncryptionHashAlgorithm, EncryptionIterationCount, EncryptionSharedSecret, EncryptionStrength);
                    }
                    finally
                    {
                        Marshal.FreeBSTR(pw);
                    }
                    strUserName = storedcred.UserName;
                    // Reached only when load and decryption succeed; otherwise the default
                    // credentials set above are returned.
                    credentials = new NetworkCredential(strUserName, strPassword);
                }
                catch (Exception ex)
                {
                    LogService.WriteToLog(MODULE_NAME, "GetNetworkCredentials", ex.Message);
                }
                finally
                {
                    if (storedcred != null)
                    {
                        storedcred.Dispose();
                        storedcred = null;
                    }
                }
            }
            return credentials;
        }

        ///<summary>
        ///<para>Use to get all the profile and store the values inside the array</para>
        ///</summary>
        ///<returns>Sting array</returns>
        public static string[] GetProfile()
        {
            List<string> _profileNames = new List<string>();
            try
            {
                // The "*" filter enumerates every stored credential, and the condition below keeps
                // only Generic entries carrying the profile description.
                StoredCredentialCache stCache = new StoredCredentialCache("*");
                foreach (StoredCredential storedCredential in stCache)
                {
                    if (storedCredential.Type == StoredCredentialType.Generic && (string.Compare(storedCredential.Description, StoredProfileDescription, StringComparison.InvariantCultureIgnoreCase) == 0))
                    {
                        _profileNames.Add(storedCredential.TargetName);
                    }
                }
            }
            catch (Exception ex)
            {
                LogService.WriteToLog(MODULE_NAME, "GetProfile", ex.Message);
            }
            // The result is an empty array when nothing matches or enumeration fails at the start.
            // A failure partway returns the names gathered so far.
            _profileNames.TrimExcess();
            return _profileNames.ToArray();
        }

        ///<summary>
        ///<para>Use to add a new profile with the user name and password</para>
        ///</summary>
        ///<param name="UserName">User name</param>
        ///<param name="Password">Password</param>
        ///<returns>True if profile is added successfull otherwise false</returns>
        public static bool AddProfile(string UserName, string Password)
        {
            SecureString pass = null;
            StoredCredential cred = null;
            bool IsSuccess = false;
            try
            {
                // Any existing Generic entry with this name is deleted first, whatever its
                // description, so adding also replaces credentials that are not profiles.
                if (StoredCredential.Exists(UserName, StoredCredentialType.Generic))
                {
                    StoredCredential.Delete(UserName, StoredCredentialType.Generic);
                }

                // Re-checked after the delete, so a save is attempted only when no entry with this
                // name remains; otherwise false is returned.
                if (!StoredCredential.Exists(UserName, StoredCredentialType.Generic))
                {
                    pass = new SecureString();
                    // The parameter is replaced by its ciphertext, which is then copied character
                    // by character into the SecureString that is stored.
                    Password = Cryptographer.RijndaelEncrypt(Password, EncryptionAdditive, EncryptionHashAlgorithm, EncryptionIterationCount, EncryptionSharedSecret, EncryptionStrength);
                    foreach (char c in Password)
                    {
                        pass.AppendChar(c);
                    }
                    // The user name serves both as the target name that later lookups use and as
                    // the stored user name.
                    cred = new StoredCredential(UserName, StoredCredentialType.Generic, UserName, pass, StoredCredentialPersistence.Enterprise, StoredProfileDescription);
                    cred.Save();
                    IsSuccess = true;
                }
            }
            catch (Exception ex)
            {
                LogService.WriteToLog(MODULE_NAME, "AddProfile", ex.Message);
            }
            finally
            {
                // Both the credential object and the SecureString are disposed on every path,
                // including after a failed save.
                if (cred != null)
                {
                    cred.Dispose();
                    cred = null;
                }
                if (pass != null)
                {
                    pass.Dispose();
                    pass = null;
                }
            }
            return IsSuccess;
        }

        ///<summary>
        ///<para>Use to update the profile's password</para>
        ///</summary>
        ///<param name="UserName">User name</param>
        ///<param name="Password">Password</param>
        ///<returns>True if the update is successfull otherwise false</returns>
        public static bool UpdateProfile(string UserName, string Password)
        {
            SecureString pass = null;
            StoredCredential cred = null;
            bool IsSuccess = false;
            // Only a recognized profile is updated; any other name returns false without touching
            // the store.
            if (IsProfileExist(UserName))
            {
                try
                {
                    cred = new StoredCredential(UserName, StoredCredentialType.Generic);
                    cred.Load();

                    pass = new SecureString();
                    Password = Cryptographer.RijndaelEncrypt(Password, EncryptionAdditive, EncryptionHashAlgorithm, EncryptionIterationCount, EncryptionSharedSecret, EncryptionStrength);
                    foreach (char c in Password)
                    {
                        pass.AppendChar(c);
                    }

                    // Only the password of the loaded entry is replaced before Save. It uses the
                    // same encryption as AddProfile, so GetNetworkCredentials can decrypt it.
                    cred.Password = pass;
                    cred.Save();
                    IsSuccess = true;
                }
                catch (Exception ex)
                {
                    LogService.WriteToLog(MODULE_NAME, "UpdateProfile", ex.Message);
                }
                finally
                {
                    if (cred != null)
                    {
                        cred.Dispose();
                        cred = null;
                    }
                    if (pass != null)
                    {
                        pass.Dispose();
                        pass = null;
                    }
                }
            }
            return IsSuccess;
        }

        ///<summary>
        ///<para>Use to get the password for the profile</para>
        ///</summary>
        ///<param name="UserName">User name</param>
        ///<returns>profile password</returns>
        public static string GetPasswordForProfile(string UserName)
        {
            ICredentials _credentials = null;
            NetworkCredential _networkCredentials;
            string _password = "";
            try
            {
                _credentials = GetNetworkCredentials(UserName);
                // If the as-cast gives null, reading Password throws, the error is logged and the
                // initial empty string is returned.
                _networkCredentials = _credentials as NetworkCredential;
                _password = _networkCredentials.Password;
            }
            catch (Exception ex)
            {
                LogService.WriteToLog(MODULE_NAME, "GetPasswordForProfile", ex.Message);
            }
            return _password;
        }
    }
}
