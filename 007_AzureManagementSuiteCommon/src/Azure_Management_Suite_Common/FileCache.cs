/*
 * Keeps the ADAL token cache in a file encrypted with Windows DPAPI for the current user, so the
 * tokens outlive the process but only that Windows user can decrypt them. The constructor loads
 * the file once and hooks two notifications. Before each cache access the file is read back in,
 * and after an access that changed the cache the contents are encrypted and written out. A static
 * lock shared by all instances in the process keeps these file reads and writes from overlapping.
 */
using System;
using System.IO;
using System.Security.Cryptography;
using Microsoft.IdentityModel.Clients.ActiveDirectory;
using Pelvera.Enterprise.Services.Logging;

namespace Azure_Management_Suite_Common
{
    public class FileCache: TokenCache
    {
        public const string MODULE_NAME = "FileCache";
        public string CacheFilePath;
        /// <summary>
        /// This lock is static, so two FileCache objects in one process never read or write the
        /// file at the same time. It gives no protection against other processes.
        /// </summary>
        private static readonly object FileLock = new object();

        public FileCache(string Path)
        {
            try
            {
                CacheFilePath = Path;
                this.AfterAccess = AfterAccessNotification;
                this.BeforeAccess = BeforeAccessNotification;
                lock (FileLock)
                {
                    // When there is no file yet, null is passed to Deserialize. A file that cannot
                    // be decrypted, for example one written by a different Windows user, throws
                    // here and is only logged.
                    this.Deserialize(File.Exists(CacheFilePath)
                      ? ProtectedData.Unprotect(File.ReadAllBytes(CacheFilePath), null, DataProtectionScope.CurrentUser)
                      : null);
                }
            }
            catch (Exception ex)
            {
                LogService.WriteToLog(MODULE_NAME, MODULE_NAME, ex.Message);
            }
        }
        
           
        // Empties the persistent store.
       public override void Clear()
        {
            base.Clear();
            // File.Delete does nothing when the file is missing. Other I/O errors are not caught
            // here and reach the caller.
            File.Delete(CacheFilePath);
        }


        // Triggered right before ADAL needs to access the cache.
        // Reload the cache from the persistent store in case it changed since the last access.
        void BeforeAccessNotification(TokenCacheNotificationArgs args)
        {
            try
            {
                lock (FileLock)
                {
                    this.Deserialize(File.Exists(CacheFilePath)
                      ? ProtectedData.Unprotect(File.ReadAllBytes(CacheFilePath), null, DataProtectionScope.CurrentUser)
                      : null);
                }
            }
            catch(Exception ex)
            {
                LogService.WriteToLog(MODULE_NAME, "BeforeAccessNotification", ex.Message);
            }
        }

        // Triggered right after ADAL accessed the cache.
        void AfterAccessNotification(TokenCacheNotificationArgs args)
        {
            
                try
                {
                    // if the access operation resulted in a cache update
                    if (this.HasStateChanged)
                    {
                        lock (FileLock)
                        {
                            // The flag is reset only after the write succeeds. If the write
                            // throws, the flag stays set, so a later after-access notification
                            // writes the file again.
                            File.WriteAllBytes(CacheFilePath, ProtectedData.Protect(this.Serialize(), null, DataProtectionScope.CurrentUser));
                            // reflect changes in the persistent store
                            this.HasStateChanged = false;
                        }
                    }
                }
                catch (Exception ex)
                {
                    LogService.WriteToLog(MODULE_NAME, "AfterAccessNotification", ex.Message);
                }
           
        }
    }
}
