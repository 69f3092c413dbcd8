/*
 * Holds process-wide settings and working values as public static fields of one class, so one form
 * or module can hand a value to another by writing a field that the other reads later. No order is
 * enforced: a field read before any code assigns it gives its type's default, which is null for
 * the dictionaries and lists that have no initializer. The nested enums name dialog button styles
 * and licence states, and the nested ResponseTimeInputs class is the item type of one list. There
 * are no methods; all behaviour lies with the callers that set and read these fields.
 */
using System;
using System.Collections.Generic;
using System.Windows.Forms;

namespace CommonProject
{
    public class Valuestore
    {
        // Variables to hold Database credentials with login name as key
        public static Dictionary<string, string> diccredvalues;
        public static string EmailUserName;
        public static string SqlServerName;
        public static string SqlUserName;
        public static string SqlPassword;
        /// <summary>
        /// SqlAuthentication and DBType are 0 until assigned. Nothing in this class maps their
        /// numbers to meanings.
        /// </summary>
        public static short SqlAuthentication;
        public static bool AutoMappingFullAccess;
        public static bool Onedrivefiles;
        public static short DBType;
        public static string accessdblocation;
        public static string SqliteDbLocation;
        public static string SPAccessdbLocation;
        public static string TenantName;
        public static string SPTenantName;
        public static bool IsLoadSecurityReports;

        public static string UserName;
        public static string Password;
        public static string Url;  
        public static bool ShowAllModules;
        public static string PersonalURL;
        public static string ODTenantName;
        public static int ODAuthindex;


        /// <summary>
        /// Null until assigned, like the other collections here that have no initializer. Each key
        /// maps to a string array whose layout is set by the code that fills it.
        /// </summary>
        public static Dictionary<string, string[]> UserCollection;         // Dictionary Collection for Bulk user Migration.
        public static bool GrantUsers;
        public static bool RemoveUsers;
        public static bool RefreshUserAttributes;

        public static string ReportId;
        public static string ReportName;
        public static string ReportCategory;

        public static bool SpecificMailbox;
        public static bool AllMailbox;
        public static Dictionary<string, string[]> RecipientCollection;
        /// <summary>
        /// Keyed by short, unlike the string-keyed collections around it, so lookups need a short
        /// value and not a string.
        /// </summary>
        public static Dictionary<short, string[]> dicProxy;

        public static string strPreviousReportConsolidateTableName;


        public static bool IsEvalVersion;                                  // Used to hold whether the application is in Evaluation Version or not.
        public static string appDataPath;
        public static string LogFolderPath;
        public static string PublicFolderPath;

        public static string ExportQuery;

        public static bool ExportFilter;

        /// <summary>
        /// These numeric limits start at zero and stay there until set. A caller that compares
        /// against them before assignment sees a limit of 0.
        /// </summary>
        public static int ExchgEvalLimit = 0;
        public static int SPEvalLimit = 0;
        public static int AuditEvalLimit = 0;
        public static bool AuditDataCollectionStarted = false;
        public static int AnalyticsEvalLimit = 0;
        /// <summary>
        /// These evaluation limits are strings, not numbers, and they start empty rather than null.
        /// String methods can be called on them before assignment without a null check.
        /// </summary>
        public static string WindowsEvalLimit = string.Empty;
        public static string AzureEvalLimit = string.Empty;
        public static string HyperVEvalLimit = string.Empty;
        public static string WindowsDisplayName = string.Empty;
        public static string AzureDisplayName = string.Empty;
        public static string HyperVDisplayName = string.Empty;

        public static int ExportMailBoxLimit = 0;
        public static int ExportPublicFolderLimit = 0;


        public static string ReportTypeValue;

        public static DateTime StartDate;
        public static DateTime EndDate;
        public static bool dgridchange;
        public static int DataRetentionSettings;

        public static List<string> lstAnalyticsSubject;
        public static List<string> lstAnalyticsBodykeyword;
        public static List<string> lstAnalyticsMailboxFolder;

        public static List<string> lstAnalyticsFileExtension;

        public static string MailVolumeFolders;
        public static bool IncludeMailVolumeSubfolders;
        public static string MailAnalyticsDateOption;

        public static string strAnalyticsDateRange = string.Empty;
        public static string strAnalyticsDateValue = string.Empty;
        public static string strAnalyticsTimeValue = string.Empty;
        public static string strAnalyticsSize = String.Empty;
        public static string strAnalyticsVolumeDistSize = string.Empty;
        public static string strAnalyticsAttachmentSize = string.Empty;

        public static string MailItemDateOption = String.Empty;
        public static string MailItemDateValue = String.Empty;
        public static List<string> lstSelectedMailItemFolder;
        /// <summary>
        /// DateTime.Now is captured once, when the type's static fields are initialized, not on
        /// each read. The two initializers run separately, so ToDate can be slightly later than
        /// FromDate until either is reassigned.
        /// </summary>
        public static DateTime MailItemFromDate = DateTime.Now;
        public static DateTime MailItemToDate = DateTime.Now;

        public static int ExportSubFolderLimit = 0;

        public static string Timestamp;
        public static bool ChkSend;
        public static string TxtEmailAddr;

        public static bool SendAsPermission;
        public static bool FullAccessPermission;
        public static bool SendOnbehalfOfPermission;
        public static bool GranMailboxPermission;
        public static bool RemoveMailboxPermission;
        /// <summary>
        /// Manager limits start at zero, like the export limits above.
        /// </summary>
        public static int MgrMailboxLimit = 0;
        public static int MgrGroupLimit = 0;
        public static int MgrAdminRolesLimit = 0;
        public static int MgrUserAccountLimit = 0;
        public static int MgrRecordsLimit = 0;
        public static Dictionary<string, string[]> lstMailboxes;
        public static string ImportedCsvFileName;
        public static string ExportedCsvFileName;
        public static string LicensePlanName;
        public static string CountryName;

        public static string CurrentLocation;


        public static List<string> lstLicensePlans;


        /// <summary>
        /// Keyed by int, while lstLicensePlans above is a plain list of strings. The two are
        /// independent fields, and nothing here keeps them in step.
        /// </summary>
        public static Dictionary<int, string[]> dicLicenseplans;
        public static string AccountType;
        public static string CurrentModuleName;
        public static Dictionary<string, string[]> FolderSelection;
        public static string FolderPermission;
        public static List<string> MBCustomFoldPerm;

        public enum DialogButtonStyleEnum
        {
            /// <summary>
            /// Close is 0, the default, so a field of this type that is never set means Close.
            /// </summary>
            DialogButtonClose = 0,

            DialogButtonStart = 1
        }
        
        public enum EvalTypeEnum
        {
            /// <summary>
            /// Expired is the zero member, so an unassigned field of this enum type reads as
            /// Expired.
            /// </summary>
            Expired = 0,
            /// <summary>
            /// Allows to use the application for 'x numbers of days'
            /// </summary>
            Eval = 1,
            /// <summary>
            /// Allows to use the application fully.
            /// </summary>
            Full = 2,
            /// <summary>
            /// Not applicable
            /// </summary>
            NFR = 3,
            /// <summary>
            /// Allows to use the application fully.
            /// </summary>
            Corporate = 4,
            /// <summary>
            /// Allows to use the application fully.
            /// </summary>
            Consulting = 5
        }
        public enum FENNODEXEvalType
        {
            FENNODEXEvalTypeExpired = 0,
            FennodexEvalTypeEval = 1,
            FennodexEvalTypeFull = 2,
            FennodexEvalTypeFullFeature = 3,
            FennodexEvalTypeCorporate = 4,
            FennodexEvalTypeConsulting = 5
        }
        /// <summary>
        /// Starts as FENNODEXEvalTypeExpired, the zero member, until a caller stores another state.
        /// </summary>
        public static FENNODEXEvalType gFennodexEvalType;

        /// <summary>
        /// Licence state of the last CheckEval, in the licence engine's numbering (0 to 5, the same
        /// numbers as VssLic.VSSEvalClass.VSSEvalType). Starts at zero, the expired member.
        /// </summary>
        public enum VSSEvalType
        {
            VSSEvalTypeExpired = 0,
            VssEvalTypeEval = 1,
            VssEvalTypeFull = 2,
            VssEvalTypeFullFeature = 3,
            VssEvalTypeCorporate = 4,
            VssEvalTypeConsulting = 5
        }
        /// <summary>
        /// Default is VSSEvalTypeExpired because static enum fields start at zero.
        /// </summary>
        public static VSSEvalType gVssEvalType;


        /// <summary>
        /// Both flags start false until a caller sets them.
        /// </summary>
        public static bool GB_FullVersion;

        public static string gStr_EvalMesg;
        /// <summary>
        /// The text starts with a space, so appending it after another sentence keeps the two
        /// apart.
        /// </summary>
        public static string gStr_EvalRequest = " Please purchase the product to activate all features. Thank you for evaluating Admin Report Kit for Windows Enterprise.";

        public static string gstrCustomerName;
        public static string gstrLicenseDescription;
        public static string gstrLicenseDisplayName;
        public static string gstrLicenseType;
        public static string gstrModuleName;
        public static string gstrModuleversion;
        public static string GStr_EvalExpMesg;
        /// <summary>
        /// Both day counters are short, so they hold values up to 32767, and both start at zero.
        /// </summary>
        public static short giMaxEvalDays;
        public static short giNthEvalDay;
        public static string CopyRightString = "Copyright © 2018 Pelvera Software Systems Private Limited. All rights reserved.";
        public static bool gblnEvalExpired;
        public static bool blnIsPathChanged;
        public static bool blnIsAppDataFolderChanged;
        public static bool GB_IsCorporate;

        /// <summary>
        /// Using Same Mailbox checkbox value
        /// </summary>
        public static bool UseSameMailbox;

        /// <summary>
        /// Including OneDrive Files Checkbox Value
        /// </summary>
        public static bool IncludeOneDriveFiles;
        /// <summary>
        /// These collections, unlike most above, are created empty at type initialization. Callers
        /// can add to them at once without a null check.
        /// </summary>
        public static Dictionary<string, string[]> SharedPermissionReplyList = new Dictionary<string, string[]>();
        public static Dictionary<string, string[]> SharedMBReportGridview = new Dictionary<string, string[]>();
        /// <summary>
        /// Plain settable properties with no validation. FromDate and ToDate are DateTime.MinValue
        /// and the strings are null until set.
        /// </summary>
        public class ResponseTimeInputs
        {
            public string DateRange { get; set; }
            public DateTime FromDate { get; set; }
            public DateTime ToDate { get; set; }
            public string TimeValue { get; set; }
            public string TimeFormat { get; set; }
        }
        /// <summary>
        /// Reading a missing key through the indexer throws KeyNotFoundException. Callers need
        /// TryGetValue or ContainsKey before reading or incrementing a count.
        /// </summary>
        public static Dictionary<string, int> sharemailboxexceedtimecount = new Dictionary<string, int>();
        public static Dictionary<string, string> Userinboxconversationsummary = new Dictionary<string, string>();
        /// <summary>
        /// Holds one ResponseTimeInputs per entry. It starts empty and keeps growing until a caller
        /// clears it, because nothing here removes items.
        /// </summary>
        public static List<ResponseTimeInputs> UserinboxinputDetails = new List<ResponseTimeInputs>();
        /// <summary>
        /// Starts as an empty string rather than null.
        /// </summary>
        public static string conversationName = String.Empty;
        /// <summary>
        /// Using Same Groups checkbox value
        /// </summary>
        public static bool UseSameGroups;

        /// <summary>
        /// Using Same Public Folders checkbox value
        /// </summary>
        public static bool UseSamePublicFolders;

        /// <summary>
        /// Using Same Contacts checkbox value
        /// </summary>
        public static bool UseSameContacts;

        /// <summary>
        /// Using Same Users checkbox value
        /// </summary>
        public static bool UseSameUsers;

        /// <summary>
        /// False until set. Every part of the process reads the same single value.
        /// </summary>
        public static bool DontShowDialog;
    }
 }
