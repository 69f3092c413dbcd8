using System;
using System.Collections;
using System.Collections.Generic;
using System.ComponentModel;
using System.Runtime.InteropServices;
using System.Security;

namespace Pelvera.Windows.Management
{
    /// <summary>
    /// Kinds of entries in the Windows credential store (CRED_TYPE_*).
    /// </summary>
    public enum StoredCredentialType
    {
        Generic = 1,
        DomainPassword = 2,
        DomainCertificate = 3,
        DomainVisible = 4
    }

    /// <summary>
    /// How long a stored credential lives (CRED_PERSIST_*).
    /// </summary>
    public enum StoredCredentialPersistence
    {
        Session = 1,
        LocalMachine = 2,
        Enterprise = 3
    }

    /// <summary>
    /// One entry of the Windows credential store (Credential Manager), read and written through
    /// advapi32. Failures of the store throw Win32Exception.
    /// </summary>
    public class StoredCredential : IDisposable
    {
        public string TargetName { get; private set; }
        public StoredCredentialType Type { get; private set; }
        public string UserName { get; set; }
        public string Description { get; set; }
        public SecureString Password { get; set; }
        public StoredCredentialPersistence Persistence { get; set; }

        public StoredCredential(string targetName, StoredCredentialType type)
        {
            TargetName = targetName;
            Type = type;
            Persistence = StoredCredentialPersistence.LocalMachine;
        }

        public StoredCredential(string targetName, StoredCredentialType type, string userName, SecureString password, StoredCredentialPersistence persistence, string description)
        {
            TargetName = targetName;
            Type = type;
            UserName = userName;
            Password = password == null ? null : password.Copy();
            Persistence = persistence;
            Description = description;
        }

        public static bool Exists(string targetName, StoredCredentialType type)
        {
            IntPtr pCredential;
            if (!NativeMethods.CredRead(targetName, type, 0, out pCredential))
            {
                return false;
            }
            NativeMethods.CredFree(pCredential);
            return true;
        }

        public static void Delete(string targetName, StoredCredentialType type)
        {
            if (!NativeMethods.CredDelete(targetName, type, 0))
            {
                throw new Win32Exception(Marshal.GetLastWin32Error());
            }
        }

        /// <summary>
        /// Reads user name, description and password of this entry from the store.
        /// </summary>
        public void Load()
        {
            IntPtr pCredential;
            if (!NativeMethods.CredRead(TargetName, Type, 0, out pCredential))
            {
                throw new Win32Exception(Marshal.GetLastWin32Error());
            }
            try
            {
                Fill((NativeMethods.CREDENTIAL)Marshal.PtrToStructure(pCredential, typeof(NativeMethods.CREDENTIAL)));
            }
            finally
            {
                NativeMethods.CredFree(pCredential);
            }
        }

        /// <summary>
        /// Writes this entry to the store, replacing an entry of the same target and type.
        /// </summary>
        public void Save()
        {
            IntPtr pPassword = Password == null ? IntPtr.Zero : Marshal.SecureStringToCoTaskMemUnicode(Password);
            try
            {
                NativeMethods.CREDENTIAL credential = new NativeMethods.CREDENTIAL
                {
                    Type = (int)Type,
                    TargetName = TargetName,
                    UserName = UserName,
                    Comment = Description,
                    Persist = (int)Persistence,
                    CredentialBlob = pPassword,
                    CredentialBlobSize = Password == null ? 0 : Password.Length * 2
                };
                if (!NativeMethods.CredWrite(ref credential, 0))
                {
                    throw new Win32Exception(Marshal.GetLastWin32Error());
                }
            }
            finally
            {
                if (pPassword != IntPtr.Zero) Marshal.ZeroFreeCoTaskMemUnicode(pPassword);
            }
        }

        internal void Fill(NativeMethods.CREDENTIAL credential)
        {
            TargetName = credential.TargetName;
            Type = (StoredCredentialType)credential.Type;
            UserName = credential.UserName;
            Description = credential.Comment;
            Persistence = (StoredCredentialPersistence)credential.Persist;
            Password = new SecureString();
            if (credential.CredentialBlob != IntPtr.Zero)
            {
                foreach (char c in Marshal.PtrToStringUni(credential.CredentialBlob, credential.CredentialBlobSize / 2))
                {
                    Password.AppendChar(c);
                }
            }
        }

        public void Dispose()
        {
            if (Password != null)
            {
                Password.Dispose();
                Password = null;
            }
        }
    }

    /// <summary>
    /// The store's entries whose target matches a filter ("*" for all), read once when made.
    /// </summary>
    public class StoredCredentialCache : IEnumerable<StoredCredential>
    {
        private readonly List<StoredCredential> _credentials = new List<StoredCredential>();

        public StoredCredentialCache(string filter)
        {
            int count;
            IntPtr pCredentials;
            if (!NativeMethods.CredEnumerate(filter, 0, out count, out pCredentials))
            {
                return;
            }
            try
            {
                for (int i = 0; i < count; i++)
                {
                    IntPtr pCredential = Marshal.ReadIntPtr(pCredentials, i * IntPtr.Size);
                    StoredCredential stored = new StoredCredential(null, StoredCredentialType.Generic);
                    stored.Fill((NativeMethods.CREDENTIAL)Marshal.PtrToStructure(pCredential, typeof(NativeMethods.CREDENTIAL)));
                    _credentials.Add(stored);
                }
            }
            finally
            {
                NativeMethods.CredFree(pCredentials);
            }
        }

        public IEnumerator<StoredCredential> GetEnumerator() { return _credentials.GetEnumerator(); }
        IEnumerator IEnumerable.GetEnumerator() { return GetEnumerator(); }
    }

    internal static class NativeMethods
    {
        [StructLayout(LayoutKind.Sequential, CharSet = CharSet.Unicode)]
        internal struct CREDENTIAL
        {
            public int Flags;
            public int Type;
            public string TargetName;
            public string Comment;
            public System.Runtime.InteropServices.ComTypes.FILETIME LastWritten;
            public int CredentialBlobSize;
            public IntPtr CredentialBlob;
            public int Persist;
            public int AttributeCount;
            public IntPtr Attributes;
            public string TargetAlias;
            public string UserName;
        }

        [DllImport("advapi32.dll", EntryPoint = "CredReadW", CharSet = CharSet.Unicode, SetLastError = true)]
        internal static extern bool CredRead(string target, StoredCredentialType type, int flags, out IntPtr credential);

        [DllImport("advapi32.dll", EntryPoint = "CredWriteW", CharSet = CharSet.Unicode, SetLastError = true)]
        internal static extern bool CredWrite(ref CREDENTIAL credential, int flags);

        [DllImport("advapi32.dll", EntryPoint = "CredDeleteW", CharSet = CharSet.Unicode, SetLastError = true)]
        internal static extern bool CredDelete(string target, StoredCredentialType type, int flags);

        [DllImport("advapi32.dll", EntryPoint = "CredEnumerateW", CharSet = CharSet.Unicode, SetLastError = true)]
        internal static extern bool CredEnumerate(string filter, int flags, out int count, out IntPtr credentials);

        [DllImport("advapi32.dll", SetLastError = true)]
        internal static extern void CredFree(IntPtr buffer);
    }
}
