/*
 * Makes sure the storage for each Azure report area exists before data is written to it. There are
 * three backends: a Jet .ark file per resource group, one SQLite file per tenant and user, and one
 * SQL Server database whose tables carry a tenant-and-user prefix. Each Check method follows the
 * same steps. It resolves the database name and creates the database when it is absent. It then
 * opens a connection through Common, reads the existing table names once, and issues CREATE TABLE
 * only for the tables the matching switch branch lacks. DBName reads Gstr_Path, and GetSQLiteDB
 * overwrites it, so call order decides which folder the .ark names point to. Errors are caught and
 * logged under MODULE_NAME instead of reaching the caller.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.IO;
using System.Data;
using System.Data.OleDb;
using ADOX;
using Azure_Management_Suite_Common;
using System.Data.SqlClient;

namespace Azure_Management_Suite_Analyzer
{
    /// <summary>
    /// Keeps one piece of instance state across calls, Gstr_Path, which DBName reads and
    /// GetSQLiteDB rewrites. Every other member works from its arguments and from the static
    /// settings in Common: the backend option, the SQL database creation mode, and the tenant and
    /// user names. The static members can be called without an instance. The Check methods and the
    /// name builders that read or set Gstr_Path need one, and two instances can hold different
    /// paths at the same time.
    /// </summary>
    public class DataHandler
    {

        /// <summary>
        /// This is the base name of the shared SQL Server database. In MultipleDB (per-machine) mode, a dash and the
        /// machine name are appended.
        /// </summary>
        public const string AZURE_SQLDBNAME = "ARKWEAzure";
        /// <summary>
        /// Passed as the module argument to every log call in this class, together with a method
        /// tag. Several tags differ from the method that logs them, as noted where they occur, so
        /// search the log by the tag string rather than by the method name.
        /// </summary>
        public const string MODULE_NAME = "Data Handler";

        #region Properties

        public string Gstr_Resource { get; set; }
        /// <summary>
        /// Folder prefix placed directly in front of the .ark file names in DBName, with no
        /// separator added, so it must end in one. GetSQLiteDB replaces it with the product's
        /// current path every time it runs. That changes what later DBName calls return, even for
        /// callers that set it themselves beforehand.
        /// </summary>
        public string Gstr_Path { get; set; }

        #endregion Properties

        #region MDB Creation
        /// <summary>
        /// Prepares the Jet file for one resource. DBName gives the path, and MDBCreation makes the
        /// file when Common reports it absent. The table list is then read once, and each table of
        /// the matching branch is created only when its name is not in that list. The result starts
        /// as true and no branch assigns it, so callers get true even when creation, the open or a
        /// CREATE fails; problems show only in the log. Calling it again issues no CREATE for
        /// checked tables that already exist.
        /// </summary>
        public bool CheckDB(string ResourceName)
        {
            string MDBName;
            bool functionReturnValue = true;
            OleDbConnection objOleDBconn = null;
            // Starts as true so that an existing file skips creation and goes straight to the
            // open. Only a false result from MDBCreation changes it. That skips the open, the
            // table list and every CREATE, leaving just the close in finally with a null
            // connection.
            bool IsSuccess = true;
            string strQuery;
            List<string> mylist = null;
            try
            {
                // Resource names that DBName does not map give an empty path here, and the
                // existence check and creation then run against that empty string. For example,
                // "Anamoly Reports" has a branch in the switch below but no entry in DBName.
                MDBName = DBName(ResourceName);
                // Existence is decided by Common. When Common says the file exists, creation is
                // skipped, even if the file later turns out not to open.
                if (!Common.DoesMDBExist(MDBName))
                {
                    string fileErr = "";
                    // Only the boolean result steers the rest of this method. A COMException from
                    // ADOX leaves fileErr empty and is logged inside MDBCreation, while any other
                    // exception fills fileErr and is not logged anywhere.
                    IsSuccess = MDBCreation(MDBName, ref fileErr);
                    
                }
                if (IsSuccess)
                {
                    // When the open fails, the switch is skipped and control goes on to the close
                    // calls with whatever connection value Common placed in the out parameter.
                    if (Common.OpenMDBConnection(MDBName, "CheckDB", out objOleDBconn))
                    {
                        // The list is a snapshot taken before any creation, so tables made during
                        // this call are not added to it. Each table name is checked at most once
                        // per branch, so the snapshot is enough. List.Contains compares exactly
                        // and case-sensitively, so the table names written below must match the
                        // stored names character for character.
                        mylist = Common.GetTableNamesinMDB(objOleDBconn);
                        // Only the listed resource names create anything, and any other name
                        // passes through without effect. Plain and classic names share a branch,
                        // for example VirtualMachines and VirtualMachinesClassic, because DBName
                        // points both at the same file. Whichever of the pair is checked first
                        // builds the tables for both.
                        switch (ResourceName)
                        {
                            case "Subscriptions":
                                // In Jet, Memo holds long text and Text(255) holds at most 255
                                // characters. Here identifiers and e-mail fields are Memo, the
                                // min/max counts are text, and only the two per-group limits are
                                // Numeric. The SQLite and SQL Server versions of this table add
                                // the two session columns, which this one lacks.
                                if (!mylist.Contains("tblAzureSubscriptions"))
                                {
                                    strQuery = "Create Table [tblAzureSubscriptions] ([Subscription ID] Memo,[Subscription Name] Memo,[Subscription Status] Text(255),[Tenant ID] Memo,[Created Time] Text(255),[Account Admin Email ID] Memo,[Service Admin Email ID] Memo,[Core Count(Min/Max)] Text(255),[Storage Accounts Count (Min/Max)] Text(255),[Hosted Services Count (Min/Max)] Text(255),[Virtual Network Sites Count (Min/Max)] Text(255),[Local Network Sites Count (Min/Max)] Text(255),[Network Security Group Count (Min/Max)] Text(255),[Maximum Network Security Rules PerGroup Count] Numeric,[Maximum Dns Servers] Numeric)";
                                    // The boolean from ExecuteMDBQuery is not checked anywhere in
                                    // this switch. A CREATE that fails is logged by the helper,
                                    // and the branch carries on with the next table.
                                    ExecuteMDBQuery(strQuery, objOleDBconn, "CheckDB");
                                }
                                break;
                            case "ResourceGroups":
                                // In this format one table holds the resource group columns next
                                // to item columns (Name, Type, Location) and deployment columns.
                                // The SQLite and SQL Server branches split the same area into
                                // tblResourcesList, tblDeploymentsList and
                                // tblAdminPrivilegesResources instead.
                                if (!mylist.Contains("tblAzureResourceGroups"))
                                {
                                    strQuery = "Create Table [tblAzureResourceGroups] ([Subscription Name] Memo, [Subscription Id] Memo, [Resource Group Name] Memo, [Resource Group ID] Text(255), [Resource Group Location] Text(255), [Name] Text(255), [Type] Text(255), [Location] Text(255), [Deployment Name] Text(255), [Created Date] Text(255),[Status] Text(255),[Duration] Text(255))";
                                    ExecuteMDBQuery(strQuery, objOleDBconn, "CheckDB");
                                }
                                break;
                            case "VirtualMachines":
                            case "VirtualMachinesClassic":
                                // Both virtual machine names create the same eight tables: four
                                // tblAzureRM tables (list, hardware, network and storage) and four
                                // classic ones. The list is checked for each table, so a second
                                // call for the other name finds them all present and creates
                                // nothing.
                                if (!mylist.Contains("tblAzureRMVirtualMachines"))
                                {
                                    strQuery = "Create Table [tblAzureRMVirtualMachines] ([Subscription Name] Memo,[Subscription Id] Memo,[Resource Group Name] Memo,[VM Name] Text(255), [Status] Text(255), [Location] Text(255), [VM Type] Text(255))";
                                    ExecuteMDBQuery(strQuery, objOleDBconn, "CheckDB");
                                }
                                if (!mylist.Contains("tblAzureRMHardWareProfileVM"))
                                {
                                    // Memory and resource sizes are Memo, while CPU cores, OS size
                                    // and disk count are Text(255). Every figure is therefore
                                    // stored as text, and readers must convert a value before
                                    // doing arithmetic or numeric sorting on it.
                                    strQuery = "Create Table [tblAzureRMHardWareProfileVM] ([Subscription Name] Memo,[Subscription Id] Memo,[Resource Group Name] Memo,[VM Name] Text(255), [Status] Text(255), [Size Name] Text(255) , [Memory (MB)] Memo, [CPU Cores] Text(255),[OS Size (MB)] Text(255) , [Resources Size (MB)] Memo,[Data Disk Count] Text(255))";
                                    ExecuteMDBQuery(strQuery, objOleDBconn, "CheckDB");
                                }
                                if (!mylist.Contains("tblAzureRMNetworkProfileVM"))
                                {
                                    // Identity columns repeat the subscription, group, VM name and
                                    // status on every row. [Mac Address] is Memo while the address
                                    // and group columns are Text(255), so only the MAC column
                                    // accepts text longer than 255 characters.
                                    strQuery = "Create Table [tblAzureRMNetworkProfileVM] ([Subscription Name] Memo,[Subscription Id] Memo,[Resource Group Name] Memo,[VM Name] Text(255), [Status] Text(255), [Network Interface Name] Text(255),[Private IP Address] Text(255), [Public IP Address] Text(255),[Network Security Group] Text(255),[Subnet Name] Text(255),[IP Forwarding] Text(255),[Mac Address] Memo)";
                                    ExecuteMDBQuery(strQuery, objOleDBconn, "CheckDB");
                                }
                                if (!mylist.Contains("tblAzureRMStorageProfileVM"))
                                {
                                    // OS disk and data disk columns sit side by side in one table.
                                    // All sizes are Text(255), while the URIs, publisher,
                                    // encryption settings and caching columns are Memo, so the
                                    // long values such as VHD URIs fit without truncation errors.
                                    strQuery = "Create Table [tblAzureRMStorageProfileVM] ([Subscription Name] Memo, [Subscription Id] Memo,[Resource Group Name] Memo,[VM Name] Text(255), [Status] Text(255), [Publisher] Memo, [Offer] Text(255), [sku] Text(255), [Version] Text(255), [OS Disk Name] Text(255), [OS Creation Option] Text(255),[Os Type] Text(255), [OS Disk Size (GB)] Text(255), [OS Caching] Text(255), [OS Vhd URI] Memo, [Encryption Settings] Memo, [Disk Name] Text(255) , [Creation Option] Text(255) , [VHD Uri] Memo ,[Caching] Memo, [Disk Size (GB)] Text(255))";
                                    ExecuteMDBQuery(strQuery, objOleDBconn, "CheckDB");
                                }
                                if (!mylist.Contains("tblAzureClassicVMDetails"))
                                {
                                    // The classic tables keep the same leading identity columns as
                                    // the tblAzureRM ones, including [Resource Group Name], so
                                    // readers can join or union both models on subscription, group
                                    // and VM name.
                                    strQuery = "Create Table [tblAzureClassicVMDetails] ([Subscription Name] Memo , [Subscription Id] Memo, [Resource Group Name] Memo,[VM Name] Text(255),[VM Type] Text(255),[Status] Text(255),[DNS Name] Text(255),[Location] Text(255))";
                                    ExecuteMDBQuery(strQuery, objOleDBconn, "CheckDB");
                                }
                                if (!mylist.Contains("tblClassicVMSizeInfo"))
                                {
                                    strQuery = "Create Table [tblClassicVMSizeInfo] ([Subscription Name] Memo, [Subscription Id] Memo, [Resource Group Name] Memo,[VM Name] Text(255),[Status] Text(255), [Size Name] Text(255) , [Memory (MB)] Memo, [CPU Cores] Text(255),[OS Size (MB)] Text(255) , [Resources Size (MB)] Memo,[Data Disk Count] Text(255))";
                                    ExecuteMDBQuery(strQuery, objOleDBconn, "CheckDB");
                                }
                                if (!mylist.Contains("tblClassicVMNetworkInfo"))
                                {
                                    // Virtual IP, endpoint, port and protocol columns share one
                                    // row, and [IP Address] is Memo while the other network fields
                                    // are Text(255).
                                    strQuery = "Create Table [tblClassicVMNetworkInfo] ([Subscription Name] Memo, [Subscription Id] Memo, [Resource Group Name] Memo,[VM Name] Text(255),[Status] Text(255), [Virtual Network Name] Text(255), [Virtual IP Address] Text(255) , [Virtual IP Name] Text(255),  [IP Address] Memo, [Subnet Name] Text(255), [Network Security Group] Text(255) , [EndPoint Name] Text(255), [Port] Text(255) , [Protocol] Text(255))";
                                    ExecuteMDBQuery(strQuery, objOleDBconn, "CheckDB");
                                }
                                if (!mylist.Contains("tblClassicVMStorageInfo"))
                                {
                                    // Holds OS disk and data disk details for classic machines in
                                    // one row. [LogicalDiskSizeInGB] and [LogicalUnitNumber] are
                                    // stored as text even though they hold numbers.
                                    strQuery = "Create Table [tblClassicVMStorageInfo] ([Subscription Name] Memo,[Subscription Id] Memo,[Resource Group Name] Memo,[VM Name] Text(255), [Status] Text(255),[OS Name] Text(255),[OS Host Caching] Text(255),[OS IO Type] Text(255),[Operating System] Text(255),[Source Image Name] Text(255),[Resized Size GB] Text(255), [OS Storage Name] Memo,[Data Disk Name] Text(255),[Data Host Caching] Text(255),[Data IO Type] Text(255),[LogicalDiskSizeInGB] Text(255),[LogicalUnitNumber] Text(255),[Data Disk Storage] Memo)";
                                    ExecuteMDBQuery(strQuery, objOleDBconn, "CheckDB");
                                }
                                break;
                            case "Anamoly Reports":
                                // These three statements run without consulting the table list. On
                                // a file that already has the tables, each CREATE TABLE fails
                                // inside ExecuteMDBQuery, which logs the error and returns false,
                                // and the switch carries on. The third table name has no tbl
                                // prefix. DateTime and Integer columns here are typed, unlike most
                                // date and count columns elsewhere in this file.
                                strQuery = "Create Table [tblSignInsFromUnknownSources] ([Tenant Name] memo, [User ID] Text(255), [User Name] Text(255), [User Display Name] Text(255), [Number of Sign Ins] Integer,[IP Address] Text(255) , [timeOfLastSuccessfulSignIn] DateTime)";
                                ExecuteMDBQuery(strQuery, objOleDBconn, "CheckDB");
                                strQuery = "Create Table [tblSignInsAfterMultipleFailures] ([Tenant Name] memo, [User ID] Text(255), [User Name] Text(255), [User Display Name] Text(255), [Failed Attempts To SignIn] Integer,[First Successful SignIn] DateTime)";
                                ExecuteMDBQuery(strQuery, objOleDBconn, "CheckDB");
                                strQuery = "Create Table [SignInsFromMultipleGeographies] ([Tenant Name] memo, [User ID] Text(255), [User Name] Text(255), [User Display Name] Text(255), [First Signin From] Text(255),[Second Signin From] Text(255),[TimeOf Second SignIn] Integer, [Time Between SignIns] memo, [Estimated Travel Hours] Integer)";
                                ExecuteMDBQuery(strQuery, objOleDBconn, "CheckDB");
                                break;
                            case "StorageAccounts":
                            case "StorageAccountsClassic":
                                // Both storage names build both tables. The classic one differs
                                // only by the extra [Cloud Service Name] column. [Resource Group
                                // Name] is Text(255) in these two, while most other tables in this
                                // file make it Memo.
                                if (!mylist.Contains("tblAzureStorageDetails"))
                                {
                                    strQuery = "Create Table [tblAzureStorageDetails] ([Subscription Name] Memo , [Subscription Id] Memo, [Resource Group Name] Text(255) , [Storage Name] Memo , [Location] Text(255), [Container Name] Memo, [Container Url] Memo, [Blob Name] Memo, [Blob Type] Text(255), [Size] Text(255) , [Last Modified] Text(255))";
                                    ExecuteMDBQuery(strQuery, objOleDBconn, "CheckDB");
                                }
                                if (!mylist.Contains("tblAzureStorageClassicDetails"))
                                {
                                    strQuery = "Create Table [tblAzureStorageClassicDetails] ([Subscription Name] Memo , [Subscription Id] Memo, [Resource Group Name] Text(255) , [Cloud Service Name] Memo, [Storage Name] Memo , [Location] Text(255), [Container Name] Memo, [Container Url] Memo, [Blob Name] Memo, [Blob Type] Text(255), [Size] Text(255) , [Last Modified] Text(255))";
                                    ExecuteMDBQuery(strQuery, objOleDBconn, "CheckDB");
                                }
                                break;
                            case "CloudServices":
                                if (!mylist.Contains("tblAzureCloudServiceDetails"))
                                {
                                    // Three tables cover services, their role instances and their
                                    // certificates. [Date Created] and [Public IP Address] are
                                    // text, so dates here are compared as strings.
                                    strQuery = "Create Table [tblAzureCloudServiceDetails] ([Subscription Name] Memo , [Subscription Id] Memo, [Resource Group Name] Memo, [Deployment Name(Slot)] Text(255), [Cloud Service Name] Memo , [Location] Text(255), [Status] Text(255), [Public IP Address] Text(255),[Site URL] Memo,[Resverse DNS FQDN] Text(255) , [Date Created] Text(255))";
                                    ExecuteMDBQuery(strQuery, objOleDBconn, "CheckDB");
                                }
                                if (!mylist.Contains("tblCloudRoleInstances"))
                                {
                                    // tblCloudRoleInstances uses Text(255) for its subscription
                                    // and service names, unlike the Memo used in the other two
                                    // cloud tables. Names longer than 255 characters fit in those
                                    // two but not here.
                                    strQuery = "Create Table [tblCloudRoleInstances] ([Subscription Name] Text(255),[Cloud Service Name] Text(255),[Deployment Name] Text(255),[Role Name] Text(255), [Role Instance Name] Text(255),[Role Size] Memo, [Status] Text(255),[Private IP Address] Text(255), [Update Domain] Text(255) , [Fault Domain] Text(255))";
                                    ExecuteMDBQuery(strQuery, objOleDBconn, "CheckDB");
                                }
                                if (!mylist.Contains("tblCloudServiceCertificates"))
                                {
                                    // [Expires On] is a Jet DateTime. Values written here must
                                    // convert to a date, or the insert fails, while the other
                                    // date-like columns in this branch accept any text.
                                    strQuery = "Create Table [tblCloudServiceCertificates] ([Subscription Name] Memo, [Cloud Service Name] Memo, [Certificate Name] Text(255), [Status] Text(255) , [ThumbPrint] Memo , [Expires On] DateTime)";
                                    ExecuteMDBQuery(strQuery, objOleDBconn, "CheckDB");
                                }
                                break;
                            case "ActivityLogs":
                                if (!mylist.Contains("tblAzureActivityLogs"))
                                {
                                    // [Event TimeStamp] is stored as Text(255), so sorting on it
                                    // orders by the text form of the timestamp rather than by
                                    // time, unless the writer uses a sortable format.
                                    strQuery = "Create Table [tblAzureActivityLogs] ([Subscription Name] Memo , [Subscription Id] Memo, [Resource Group Name] Text(255),[Operation Name] Text(255),[Status] Text(255),[User Id] Text(255),[Event Name] Memo,[Event Level] Text(255),[Event TimeStamp] Text(255),[Resources Name] Memo, [Resources Provider Name] Memo)";
                                    ExecuteMDBQuery(strQuery, objOleDBconn, "CheckDB");
                                }
                                break;
                            case "Networking":
                            case "NetworkingClassic":
                                // Both network names build five tables: three for grouped networks
                                // and two classic ones without resource group columns. [Peer
                                // status] is Text(35) and the rule action columns are Text(25), so
                                // values written to them must fit those shorter limits.
                                if (!mylist.Contains("tblVirtualNetworks"))
                                {
                                    strQuery = "Create Table [tblVirtualNetworks] ([Subscription Name] Memo, [Subscription Id] Memo, [Resource Group Name] Memo, [Resource Group Location] Text(255), [Virtual Networks] Text(255) , [Address Space] Text(255), [Peer Name] Text(255), [Peer status] Text(35), [Gateway transit] Text(25), [Subnets] Text(255), [Address range] Text(255))";
                                    ExecuteMDBQuery(strQuery, objOleDBconn, "CheckDB");
                                }
                                if (!mylist.Contains("tblNetworkInterfaces"))
                                {
                                    strQuery = "Create Table [tblNetworkInterfaces] ([Subscription Name] Memo, [Subscription Id] Memo, [Resource Group Name] Memo, [Resource Group Location] Text(255), [Network Interfaces] Text(255),  [IP Configuration name] Text(255), [IP Address] Text(255))";
                                    ExecuteMDBQuery(strQuery, objOleDBconn, "CheckDB");
                                }
                                if (!mylist.Contains("tblNetworkSecurityGroups"))
                                {
                                    strQuery = "Create Table [tblNetworkSecurityGroups] ([Subscription Name] Memo, [Subscription Id] Memo, [Resource Group Name] Memo, [Resource Group Location] Text(255), [Network Security Group] Text(255), [Inbound security rule] Text(255), [Inbound security rule priority] Text(255), [Inbound security rule action] Text(25), [Outbound security rule] Text(255), [Outbound security rule priority] Text(255), [Outbound security rule action] Text(25))";
                                    ExecuteMDBQuery(strQuery, objOleDBconn, "CheckDB");
                                }
                                if (!mylist.Contains("tblVirtualNetworksClassic"))
                                {
                                    strQuery = "Create Table [tblVirtualNetworksClassic] ([Subscription Name] Memo, [Subscription Id] Memo, [Virtual Networks] Text(255) , [Address Space] Text(255), [Subnets] Text(255), [Address range] Text(255))";
                                    ExecuteMDBQuery(strQuery, objOleDBconn, "CheckDB");
                                }
                                if (!mylist.Contains("tblNetworkSecurityGroupsClassic"))
                                {
                                    strQuery = "Create Table [tblNetworkSecurityGroupsClassic] ([Subscription Name] Memo, [Subscription Id] Memo, [Network Security Group] Text(255),[Network Security Group location] Text(255), [Inbound security rule] Text(255), [Inbound security rule priority] Text(255), [Inbound security rule action] Text(25), [Outbound security rule] Text(255), [Outbound security rule priority] Text(255), [Outbound security rule action] Text(25))";
                                    ExecuteMDBQuery(strQuery, objOleDBconn, "CheckDB");
                                }
                                break;
                        }
                    }
                    // On the normal path the close helper runs here and then again in finally, so
                    // it is called twice. When IsSuccess is false, only the finally call runs, and
                    // it gets the null set at the start.
                    Common.CloseMDBConnection(objOleDBconn);
                }
            }
            catch (Exception ex)
            {

                // Only the exception message is logged, under the "CheckDB" tag. The resource name
                // and the stack trace are not recorded, and the exception is not rethrown, so the
                // caller still receives true.
                Pelvera.Enterprise.Services.Logging.LogService.WriteToLog(MODULE_NAME, "CheckDB", ex.Message);

            }
            finally
            {
                // Runs on every exit, including after an exception in the try block, so a
                // connection opened before a failure is still handed to the close helper.
                Common.CloseMDBConnection(objOleDBconn);
            }
            return functionReturnValue;
        }

        /// <summary>
        /// Maps a resource name to its .ark file under Gstr_Path by plain concatenation, so the
        /// path must end in a separator. With Gstr_Path "Reports\" and "NetworkingClassic", the
        /// result is "Reports\AzureNetwork.ark". Plain and classic names share one file. Names
        /// without a case, including the "Anamoly Reports" name that CheckDB handles, give an empty
        /// string. The match is exact, so "virtualmachines" also gives an empty string.
        /// </summary>
        public string DBName(string resourcename)
        {
            switch (resourcename)
            {
                case "Subscriptions":
                    return (Gstr_Path) + "AzureSubscriptions.ark";
                case "VirtualMachines":
                case "VirtualMachinesClassic":
                    return (Gstr_Path) + "AzureVM.ark";
                case "StorageAccounts":
                case "StorageAccountsClassic":
                    return (Gstr_Path) + "AzureBlob.ark";
                case "ResourceGroups":
                    return (Gstr_Path) + "AzureResources.ark";
                case "ActivityLogs":
                    return (Gstr_Path) + "AzureActivityLogs.ark";
                case "CloudServices":
                    return (Gstr_Path) + "AzureCloudServices.ark";
                case "Networking":
                case "NetworkingClassic":
                    return (Gstr_Path) + "AzureNetwork.ark";
                default:
                    return "";
            }
        }

        /// <summary>
        /// Returns the same file names as DBName, without the folder and without reading Gstr_Path,
        /// so it works without an instance. The two switches must be kept in step. Otherwise a
        /// resource would be prepared in one file and looked up in another.
        /// </summary>
        public static string GetMDBName(string ResourceName)
        {
            switch (ResourceName)
            {
                case "Subscriptions":
                    return "AzureSubscriptions.ark";
                case "VirtualMachines":
                case "VirtualMachinesClassic":
                    return "AzureVM.ark";
                case "StorageAccounts":
                case "StorageAccountsClassic":
                    return "AzureBlob.ark";
                case "ResourceGroups":
                    return "AzureResources.ark";
                case "ActivityLogs":
                    return "AzureActivityLogs.ark";
                case "CloudServices":
                    return "AzureCloudServices.ark";
                case "Networking":
                case "NetworkingClassic":
                    return "AzureNetwork.ark";
                default:
                    return "";
            }
        }

        /// <summary>
        /// Creates an empty Jet 4.0 database at FilePath through the ADOX catalog; tables are added
        /// later by CheckDB. A COMException is logged under the "CreateMsAccessDb" tag and leaves
        /// Error unchanged. Any other exception is returned in Error without being logged. Both
        /// paths return false, and nothing is thrown to the caller.
        /// </summary>
        private bool MDBCreation(string FilePath, ref string Error)
        {
            bool functionReturnValue = false;
            try
            {
                ADOX.Catalog catADOX = new ADOX.Catalog();
                // The connection string names the Jet 4.0 OLE DB provider, which exists only as a
                // 32-bit component, so this call and the later OLE DB opens need the process to
                // run as 32-bit.
                catADOX.Create("Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" + FilePath);
                functionReturnValue = true;
            }

            catch (System.Runtime.InteropServices.COMException ex)
            {
                Pelvera.Enterprise.Services.Logging.LogService.WriteToLog(MODULE_NAME, "CreateMsAccessDb", ex.Message);
                functionReturnValue = false;
            }
            catch (Exception ex)
            {
                functionReturnValue = false;
                Error = ex.Message;
            }
            return functionReturnValue;
        }

        /// <summary>
        /// Runs one statement that returns no rows, on an OLE DB connection the caller opened and
        /// still owns; it neither opens nor closes that connection. It returns true only after
        /// ExecuteNonQuery completes. A connection that is not open gives false with no log entry.
        /// Any exception, including one from a null connection, is logged under "ExecuteMDBQuery"
        /// and also gives false.
        /// </summary>
        public static bool ExecuteMDBQuery(string query, OleDbConnection objoledbconn, string callingFunction = "")
        {
            bool functionReturnValue = false;
            try
            {
                OleDbCommand cmd = new OleDbCommand();
                // The state check means a closed or broken connection does not throw. In that case
                // the command is built and disposed but never run, and the caller sees false.
                if (objoledbconn.State == ConnectionState.Open)
                {
                    cmd.CommandText = query;
                    cmd.Connection = objoledbconn;
                    // In ADO.NET a CommandTimeout of 0 means no time limit, so a long CREATE is
                    // not cut off by the default timeout.
                    cmd.CommandTimeout = 0;
                    cmd.ExecuteNonQuery();
                    functionReturnValue = true;
                    cmd.CommandText = "";
                }
                if (cmd != null)
                {
                    cmd.Dispose();
                }
            }
            catch (Exception ex)
            {

                // Only the provider message is logged. The statement text is not, unlike the
                // SQLite helper, so identifying which CREATE failed needs the surrounding context.
                Pelvera.Enterprise.Services.Logging.LogService.WriteToLog(MODULE_NAME, "ExecuteMDBQuery", ex.Message);

            }
            return functionReturnValue;
        }
        #endregion MDB Creation

        #region SQlite Creation

        /// <summary>
        /// Creates the SQLite file through SQLiteConnection.CreateFile. The file starts with no
        /// tables, and CheckSQLiteDB adds them right after. A failure is logged under
        /// "CreateSQLiteDb" and reported as false, which stops CheckSQLiteDB from opening the file.
        /// </summary>
        private bool CreateSQLiteDb(string FilePath)
        {
            bool functionReturnValue = false;
            try
            {
                System.Data.SQLite.SQLiteConnection.CreateFile(FilePath);
                functionReturnValue = true;
            }
            catch (Exception ex)
            {
                Pelvera.Enterprise.Services.Logging.LogService.WriteToLog(MODULE_NAME, "CreateSQLiteDb", ex.Message);
                functionReturnValue = false;
            }
            return functionReturnValue;
        }

        /// <summary>
        /// Same flow as CheckDB for the SQLite file: resolve the path, create the file when Common
        /// says it is absent, open it, read the table names once, and create whatever the matching
        /// branch lacks. The file name depends only on tenant and user, so every resource name ends
        /// up in the same file. Branches that share table names, such as GroupVM and
        /// VirtualMachines, must keep identical schemas. The result is true on every path; problems
        /// show only in the log.
        /// </summary>
        public bool CheckSQLiteDB(string ResourceName)
        {
            string DBName;
            bool functionReturnValue = true;
            System.Data.SQLite.SQLiteConnection sqliteconnection = null;
            string strQuery;
            bool IsSuccess = true;
            List<string> mylist = null;
            try
            {
                // Calling GetSQLiteDB also resets Gstr_Path to the product's current path. Any
                // DBName call made after this one therefore builds .ark paths in that folder,
                // whatever the caller had set before.
                DBName = GetSQLiteDB(ResourceName);
                // Existence is judged by Common. A file reported as present is opened as it is,
                // with no check of its contents beyond the table list.
                if (!Common.DoesSQLiteExist(DBName))
                {
                    IsSuccess = CreateSQLiteDb(DBName);
                }
                if (IsSuccess)
                {
                    // If the open fails, nothing is created, and the close below still runs with
                    // the out value Common returned.
                    if (Common.OpenSQLiteConnection(DBName, "CheckSQLiteDB", out sqliteconnection))
                    {
                        // Read once before any CREATE, and compared exactly with List.Contains, so
                        // each table name below must match the spelling stored in the file.
                        mylist = Common.GetTableNamesinSQLite(sqliteconnection);
                        // Besides the resource areas of the .ark files, this switch handles report
                        // areas such as SQLReports, CostAnalysisReport, GroupVM, the two uptime
                        // names, AccessControlList, Filter and CustomView. StorageAccountsClassic
                        // and NetworkingClassic have no case, so they create nothing; their tables
                        // come from the plain names.
                        switch (ResourceName)
                        {
                            case "SQLReports":
                                if (!mylist.Contains("tblSQLServer"))
                                {
                                    // Most tables from here on end with [Session Index] and
                                    // [Status Recorded as on], which the .ark schemas lack, so
                                    // rows written here carry both or leave them null. SQLite does
                                    // not enforce declared lengths, so nvarchar(25) on [Server
                                    // admin account] does not reject longer values.
                                    strQuery = "Create Table [tblSQLServer] ([SQL Server Name] nvarchar(255), [SQL Server Full name] nvarchar(255), [Location] nvarchar(255), [Subscription Name] nvarchar(255), [Subscription Id] nvarchar(255), [Resource Group Name] nvarchar(255), [Resource ID] nvarchar(255), [Server admin account] nvarchar(25), [Quota Name] nvarchar(255), [Quota Value] nvarchar(255), [Active Directory admin name] nvarchar(255), [Active Directory admin ID] nvarchar(255),[Session Index] int, [Status Recorded as on] DateTime)";
                                    SQLiteCommandExecution(strQuery, sqliteconnection, "CheckSQLiteDB");
                                }
                                if (!mylist.Contains("tblSQLDatabase"))
                                {
                                    strQuery = "Create Table [tblSQLDatabase] ([SQL Database Name] nvarchar(255), [State] nvarchar(255), [Subscription Name] nvarchar(255),[Subscription Id] nvarchar(255), [Resource Group Name] nvarchar(255), [Resource Group ID] nvarchar(255), [Collation Name] nvarchar(255), [Creation Date] DateTime, [Edition] nvarchar(255), [Database size] nvarchar(255), [Pricing tier] nvarchar(255),[Session Index] int, [Status Recorded as on] DateTime)";
                                    SQLiteCommandExecution(strQuery, sqliteconnection, "CheckSQLiteDB");
                                }
                                if (!mylist.Contains("tblSQLDeletedDatabase"))
                                {
                                    strQuery = "Create Table [tblSQLDeletedDatabase] ([Server Name] nvarchar(255), [Database Name] nvarchar(255), [State] nvarchar(255),[Subscription Name] nvarchar(255), [Subscription Id] nvarchar(255), [Creation date] DateTime, [Deletion date] DateTime, [Edition] nvarchar(255), [Database size] nvarchar(255), [Recovery period start date] DateTime,[Session Index] int, [Status Recorded as on] DateTime)";
                                    SQLiteCommandExecution(strQuery, sqliteconnection, "CheckSQLiteDB");
                                }
                                if (!mylist.Contains("tblAccessControlList"))
                                {
                                    strQuery = "Create Table [tblAccessControlList] ([Server Name] nvarchar(255),[Account Name] nvarchar(255), [Account Type] nvarchar(255), [Role Assignment Name] nvarchar(255),[Created by] nvarchar(255), [Created on] nvarchar(255),[Session Index] int, [Status Recorded as on] DateTime)";
                                    SQLiteCommandExecution(strQuery, sqliteconnection, "CheckSQLiteDB");
                                }
                                if (!mylist.Contains("tblSQLFirewallrules"))
                                {
                                    // A bare nvarchar with no length is accepted by SQLite and
                                    // gets text affinity, because the type name contains CHAR.
                                    // That is why several columns here and below omit a length
                                    // without any effect on what they can hold.
                                    strQuery = "Create Table [tblSQLFirewallrules] ([Rule Name] nvarchar(255), [Start IP Address] nvarchar(255), [End IP Address] nvarchar(255), [State] nvarchar(255),[Server Name] nvarchar(255),[Resource Group] nvarchar, [Subscription Name] nvarchar, [Subscription Id] nvarchar,[Session Index] int, [Status Recorded as on] DateTime)";
                                    SQLiteCommandExecution(strQuery, sqliteconnection, "CheckSQLiteDB");
                                }
                                break;
                            case "CostAnalysisReport":
                                if (!mylist.Contains("tblCostAnalysisReport"))
                                {
                                    // tblCostAnalysisReport keeps per-meter rows with rate,
                                    // quantity and usage as double, and has no session columns.
                                    // The tblCostAnalysisOutput statement is next.
                                    strQuery = "Create Table [tblCostAnalysisReport] ([Resource Name] nvarchar, [Resource Type] nvarchar(255), [Resource URI] nvarchar, [Resource Group Name] nvarchar, [Meter Name] nvarchar, [Meter Type] nvarchar(255) , [Meter Id] nvarchar(255), [Meter Rates] double, [Quantity] double, [Bill Usage] double,[Bill Date] DateTime, [Unit] nvarchar(75), [Subscription Name] nvarchar, [Subscription Id] nvarchar)";
                                    SQLiteCommandExecution(strQuery, sqliteconnection, "CheckSQLiteDB");
                                }
                                if (!mylist.Contains("tblCostAnalysisOutput"))
                                {
                                    // tblCostAnalysisOutput keeps [Bill Usage] against a text
                                    // [Bill Date Range], again without session columns. [Meter
                                    // Name's] and [Meter Id's] contain an apostrophe, so every
                                    // query that names them needs the brackets to stay valid.
                                    strQuery = "Create Table [tblCostAnalysisOutput] ([Resource Name] nvarchar, [Resource Type] nvarchar(255), [Resource URI] nvarchar, [Resource Group Name] nvarchar, [Meter Name's] nvarchar, [Meter Id's] nvarchar(255),[Bill Usage] double, [Bill Date Range] nvarchar, [Subscription Name] nvarchar, [Subscription Id] nvarchar)";
                                    SQLiteCommandExecution(strQuery, sqliteconnection, "CheckSQLiteDB");
                                }
                                break;
                            case "GroupVM":
                                // This branch creates seven grouping tables and then the same
                                // eight virtual machine tables as the VirtualMachines branch, with
                                // identical schemas. Each is checked against the list, so
                                // whichever branch runs first creates the shared tables and the
                                // other skips them.
                                if (!mylist.Contains("tblRemovedVMs"))
                                {
                                    strQuery = "Create Table [tblRemovedVMs] ([VM Name] nvarchar,[Resource Group Name] nvarchar,[Subscription Name] nvarchar,[Subscription Id] nvarchar,[Session Index] int, [Status Recorded as on] DateTime)";
                                    SQLiteCommandExecution(strQuery, sqliteconnection, "CheckSQLiteDB");
                                }
                                if (!mylist.Contains("tblVMlist"))
                                {
                                    strQuery = "Create Table [tblVMlist] ([VM Name] nvarchar, [Status] nvarchar(255), [Location] nvarchar(255), [Created Date] nvarchar, [Deployment Model] nvarchar(255), [Admin User Name] nvarchar(255), [Resource Group Name] nvarchar, [Subscription Name] nvarchar, [Subscription Id] nvarchar, [Session Index] int,  [Status Recorded as on] DateTime)";
                                    SQLiteCommandExecution(strQuery, sqliteconnection, "CheckSQLiteDB");
                                }
                                if (!mylist.Contains("tblAccountLogInfo"))
                                {
                                    // Log on and log off times are DateTime, while [Duration],
                                    // [Partition Key], [Row Key] and [Time Stamp] are text. Unlike
                                    // its neighbours, this table has no session columns, so its
                                    // rows are not tied to a session.
                                    strQuery = "Create Table [tblAccountLogInfo] ([VM Name] nvarchar, [Status] nvarchar(255), [Location] nvarchar(255), [Account Name] nvarchar(255), [Account Type] nvarchar(255),[Log on Time] DateTime,[Log off Time] DateTime,[Duration] nvarchar,[Partition Key] nvarchar,[Row Key] nvarchar,[Time Stamp] nvarchar, [Resource Group Name] nvarchar, [Subscription Name] nvarchar, [Subscription Id] nvarchar)";
                                    SQLiteCommandExecution(strQuery, sqliteconnection, "CheckSQLiteDB");
                                }
                                if (!mylist.Contains("tblUsagetimeHistory"))
                                {
                                    // Has [Status Recorded as on] but no [Session Index], the same
                                    // layout as the two uptime-history tables in the branch below,
                                    // so the three can be read with one query shape.
                                    strQuery = "Create Table [tblUsagetimeHistory] ([Subscription ID] nvarchar,[Subscription Name] nvarchar,[Resource Group Name] nvarchar,[VM Name] nvarchar,[Status] nvarchar(255),[Location] nvarchar,[Start Date Time] DateTime,[End Date Time] DateTime,[Duration] nvarchar(255),[Start Correlation ID] nvarchar,[End Correlation ID] nvarchar, [Status Recorded as on] DateTime)";
                                    SQLiteCommandExecution(strQuery, sqliteconnection, "CheckSQLiteDB");
                                }
                                if (!mylist.Contains("tblVMACLlist"))
                                {
                                    strQuery = "Create Table [tblVMACLlist] ([VM Name] nvarchar, [Status] nvarchar(255), [Location] nvarchar(255), [Deployment Model] nvarchar(255), [Account Name] nvarchar(255), [Account Type] nvarchar(255),[Role Assignment Name] nvarchar,[Created by] nvarchar(255),[Created on] nvarchar(255), [Resource Group Name] nvarchar, [Subscription Name] nvarchar, [Subscription Id] nvarchar, [Session Index] int,  [Status Recorded as on] DateTime)";
                                    SQLiteCommandExecution(strQuery, sqliteconnection, "CheckSQLiteDB");
                                }
                                if (!mylist.Contains("tblVMPasswordChange"))
                                {
                                    // tblVMPasswordChange also records [Status Recorded as on]
                                    // without [Session Index]. [Change made on] is a DateTime,
                                    // while [Password Changed Status] is free text.
                                    strQuery = "Create Table [tblVMPasswordChange] ([VM Name] nvarchar, [Status] nvarchar(255), [Deployment Model] nvarchar(255), [Target Account Name] nvarchar(255), [Password Changed Status] nvarchar,[Change made by] nvarchar(255), [Change made on] DateTime, [Resource Group Name] nvarchar, [Subscription Name] nvarchar, [Subscription Id] nvarchar, [Deployment Name] nvarchar, [Status Recorded as on] DateTime)";
                                    SQLiteCommandExecution(strQuery, sqliteconnection, "CheckSQLiteDB");
                                }
                                if (!mylist.Contains("tblCategoryVMInfo"))
                                {
                                    strQuery = "Create Table [tblCategoryVMInfo] ([VM Name] nvarchar, [Status] nvarchar(255), [Location] nvarchar(255), [Publisher Name] nvarchar, [Publisher Offer] nvarchar, [Publisher sku] nvarchar, [Resource Group Name] nvarchar, [Subscription Name] nvarchar, [Subscription Id] nvarchar, [Session Index] int,  [Status Recorded as on] DateTime)";
                                    SQLiteCommandExecution(strQuery, sqliteconnection, "CheckSQLiteDB");
                                }

                                // From here the branch repeats the VirtualMachines tables. A
                                // schema change to any of them has to be made in both branches.
                                // Otherwise the file's layout would depend on which resource name
                                // happened to be checked first.
                                if (!mylist.Contains("tblAzureRMVirtualMachines"))
                                {
                                    strQuery = "Create Table [tblAzureRMVirtualMachines] ([Subscription Name] nvarchar,[Subscription Id] nvarchar,[Resource Group Name] nvarchar,[VM Name] nvarchar(255), [Status] nvarchar(255), [Location] nvarchar(255), [VM Type] nvarchar(255),[Session Index] int, [Status Recorded as on] DateTime)";
                                    SQLiteCommandExecution(strQuery, sqliteconnection, "CheckSQLiteDB");
                                }
                                if (!mylist.Contains("tblAzureRMHardWareProfileVM"))
                                {
                                    strQuery = "Create Table [tblAzureRMHardWareProfileVM] ([Subscription Name] nvarchar,[Subscription Id] nvarchar,[Resource Group Name] nvarchar,[VM Name] nvarchar(255), [Status] nvarchar(255), [Size Name] nvarchar(255) , [Memory (MB)] nvarchar, [CPU Cores] nvarchar(255),[OS Size (MB)] nvarchar(255) , [Resources Size (MB)] nvarchar,[Data Disk Count] nvarchar(255),[Session Index] int, [Status Recorded as on] DateTime)";
                                    SQLiteCommandExecution(strQuery, sqliteconnection, "CheckSQLiteDB");
                                }
                                if (!mylist.Contains("tblAzureRMNetworkProfileVM"))
                                {
                                    strQuery = "Create Table [tblAzureRMNetworkProfileVM] ([Subscription Name] nvarchar,[Subscription Id] nvarchar,[Resource Group Name] nvarchar,[VM Name] nvarchar(255), [Status] nvarchar(255), [Network Interface Name] nvarchar(255),[Private IP Address] nvarchar(255), [Public IP Address] nvarchar(255),[Network Security Group] nvarchar(255),[Subnet Name] nvarchar(255),[IP Forwarding] nvarchar(255),[Mac Address] nvarchar,[Session Index] int, [Status Recorded as on] DateTime)";
                                    SQLiteCommandExecution(strQuery, sqliteconnection, "CheckSQLiteDB");
                                }
                                if (!mylist.Contains("tblAzureRMStorageProfileVM"))
                                {
                                    strQuery = "Create Table [tblAzureRMStorageProfileVM] ([Subscription Name] nvarchar, [Subscription Id] nvarchar,[Resource Group Name] nvarchar,[VM Name] nvarchar(255), [Status] nvarchar(255), [Publisher] nvarchar, [Offer] nvarchar(255), [sku] nvarchar(255), [Version] nvarchar(255), [OS Disk Name] nvarchar(255), [OS Creation Option] nvarchar(255),[Os Type] nvarchar(255), [OS Disk Size (GB)] nvarchar(255), [OS Caching] nvarchar(255), [OS Vhd URI] nvarchar, [Encryption Settings] nvarchar, [Disk Name] nvarchar(255) , [Creation Option] nvarchar(255) , [VHD Uri] nvarchar ,[Caching] nvarchar, [Disk Size (GB)] nvarchar(255), [Session Index] int, [Status Recorded as on] DateTime)";
                                    SQLiteCommandExecution(strQuery, sqliteconnection, "CheckSQLiteDB");
                                }
                                if (!mylist.Contains("tblAzureClassicVMDetails"))
                                {
                                    strQuery = "Create Table [tblAzureClassicVMDetails] ([Subscription Name] nvarchar , [Subscription Id] nvarchar, [Resource Group Name] nvarchar,[VM Name] nvarchar(255),[VM Type] nvarchar(255),[Status] nvarchar(255),[DNS Name] nvarchar(255),[Location] nvarchar(255),[Session Index] int, [Status Recorded as on] DateTime)";
                                    SQLiteCommandExecution(strQuery, sqliteconnection, "CheckSQLiteDB");
                                }
                                if (!mylist.Contains("tblClassicVMSizeInfo"))
                                {
                                    strQuery = "Create Table [tblClassicVMSizeInfo] ([Subscription Name] nvarchar, [Subscription Id] nvarchar, [Resource Group Name] nvarchar,[VM Name] nvarchar(255),[Status] nvarchar(255), [Size Name] nvarchar(255) , [Memory (MB)] nvarchar, [CPU Cores] nvarchar(255),[OS Size (MB)] nvarchar(255) , [Resources Size (MB)] nvarchar,[Data Disk Count] nvarchar(255),[Session Index] int, [Status Recorded as on] DateTime)";
                                    SQLiteCommandExecution(strQuery, sqliteconnection, "CheckSQLiteDB");
                                }
                                if (!mylist.Contains("tblClassicVMNetworkInfo"))
                                {
                                    strQuery = "Create Table [tblClassicVMNetworkInfo] ([Subscription Name] nvarchar, [Subscription Id] nvarchar, [Resource Group Name] nvarchar,[VM Name] nvarchar(255),[Status] nvarchar(255), [Virtual Network Name] nvarchar(255), [Virtual IP Address] nvarchar(255) , [Virtual IP Name] nvarchar(255),  [IP Address] nvarchar, [Subnet Name] nvarchar(255), [Network Security Group] nvarchar(255) , [EndPoint Name] nvarchar(255), [Port] nvarchar(255) , [Protocol] nvarchar(255),[Session Index] int, [Status Recorded as on] DateTime)";
                                    SQLiteCommandExecution(strQuery, sqliteconnection, "CheckSQLiteDB");
                                }
                                if (!mylist.Contains("tblClassicVMStorageInfo"))
                                {
                                    strQuery = "Create Table [tblClassicVMStorageInfo] ([Subscription Name] nvarchar,[Subscription Id] nvarchar,[Resource Group Name] nvarchar,[VM Name] nvarchar(255), [Status] nvarchar(255),[OS Name] nvarchar(255),[OS Host Caching] nvarchar(255),[OS IO Type] nvarchar(255),[Operating System] nvarchar(255),[Source Image Name] nvarchar(255),[Resized Size GB] nvarchar(255), [OS Storage Name] nvarchar,[Data Disk Name] nvarchar(255),[Data Host Caching] nvarchar(255),[Data IO Type] nvarchar(255),[LogicalDiskSizeInGB] nvarchar(255),[LogicalUnitNumber] nvarchar(255),[Data Disk Storage] nvarchar,[Session Index] int, [Status Recorded as on] DateTime)";
                                    SQLiteCommandExecution(strQuery, sqliteconnection, "CheckSQLiteDB");
                                }
                                break;
                            case "VirtualMachineUpTime":
                            case "VirtualMachineClassicUpTime":
                                // Both uptime names create the grouped and classic history tables,
                                // which share one layout. Start and end times are DateTime and
                                // [Duration] is text. Checking either name once prepares both
                                // tables.
                                if (!mylist.Contains("tblAzureVMUptimeHistory"))
                                {
                                    strQuery = "Create Table [tblAzureVMUptimeHistory] ([Subscription ID] nvarchar,[Subscription Name] nvarchar,[Resource Group Name] nvarchar,[VM Name] nvarchar,[Status] nvarchar(255),[Location] nvarchar,[Start Date Time] DateTime,[End Date Time] DateTime,[Duration] nvarchar,[Start Correlation ID] nvarchar,[End Correlation ID] nvarchar, [Status Recorded as on] DateTime)";
                                    SQLiteCommandExecution(strQuery, sqliteconnection, "CheckSQLiteDB");
                                }
                                if (!mylist.Contains("tblClassicVMUptimeHistory"))
                                {
                                    strQuery = "Create Table [tblClassicVMUptimeHistory] ([Subscription ID] nvarchar,[Subscription Name] nvarchar,[Resource Group Name] nvarchar,[VM Name] nvarchar,[Status] nvarchar(255),[Location] nvarchar,[Start Date Time] DateTime,[End Date Time] DateTime,[Duration] nvarchar,[Start Correlation ID] nvarchar,[End Correlation ID] nvarchar, [Status Recorded as on] DateTime)";
                                    SQLiteCommandExecution(strQuery, sqliteconnection, "CheckSQLiteDB");
                                }
                                break;
                            case "Subscriptions":
                                if (!mylist.Contains("tblAzureSubscriptions"))
                                {
                                    // The two per-group limits are int here, in place of Numeric
                                    // in the .ark schema, and the two session columns are added at
                                    // the end.
                                    strQuery = "Create Table [tblAzureSubscriptions] ([Subscription ID] nvarchar,[Subscription Name] nvarchar,[Subscription Status] nvarchar(255),[Tenant ID] nvarchar,[Created Time] nvarchar(255),[Account Admin Email ID] nvarchar,[Service Admin Email ID] nvarchar,[Core Count(Min/Max)] nvarchar(255),[Storage Accounts Count (Min/Max)] nvarchar(255),[Hosted Services Count (Min/Max)] nvarchar(255),[Virtual Network Sites Count (Min/Max)] nvarchar(255),[Local Network Sites Count (Min/Max)] nvarchar(255),[Network Security Group Count (Min/Max)] nvarchar(255),[Maximum Network Security Rules PerGroup Count] int,[Maximum Dns Servers] int ,[Session Index] int, [Status Recorded as on] DateTime)";
                                    SQLiteCommandExecution(strQuery, sqliteconnection, "CheckSQLiteDB");
                                }
                                break;
                            case "ResourceGroups":
                                if (!mylist.Contains("tblResourcesList"))
                                {
                                    // Resource group data is split across three tables, for
                                    // resources, deployments and accounts with admin privileges,
                                    // where the .ark file keeps a single tblAzureResourceGroups.
                                    strQuery = "Create Table [tblResourcesList] ([Resource Name] nvarchar(255), [Type] nvarchar(255), [Resource URI] nvarchar, [Location] nvarchar(255), [Resource Group Name] nvarchar, [Subscription Name] nvarchar, [Subscription Id] nvarchar, [Session Index] int, [Status Recorded as on] DateTime)";
                                    SQLiteCommandExecution(strQuery, sqliteconnection, "CheckSQLiteDB");
                                }
                                if (!mylist.Contains("tblDeploymentsList"))
                                {
                                    strQuery = "Create Table [tblDeploymentsList] ([Deployment Name] nvarchar(255), [Deployment Date] nvarchar(255),[Status] nvarchar(255),[Duration] nvarchar(255), [Resource Group Name] nvarchar, [Subscription Name] nvarchar, [Subscription Id] nvarchar, [Session Index] int, [Status Recorded as on] DateTime)";
                                    SQLiteCommandExecution(strQuery, sqliteconnection, "CheckSQLiteDB");
                                }
                                if (!mylist.Contains("tblAdminPrivilegesResources"))
                                {
                                    strQuery = "Create Table [tblAdminPrivilegesResources] ([Account Name] nvarchar(255), [Account Type] nvarchar(255), [Directory Role] nvarchar(255),[Resource Name] nvarchar, [Resource Group] nvarchar, [Subscription Name] nvarchar, [Subscription Id] nvarchar, [Session Index] int, [Status Recorded as on] DateTime)";
                                    SQLiteCommandExecution(strQuery, sqliteconnection, "CheckSQLiteDB");
                                }
                                break;
                            case "VirtualMachines":
                            case "VirtualMachinesClassic":
                                if (!mylist.Contains("tblAzureRMVirtualMachines"))
                                {
                                    strQuery = "Create Table [tblAzureRMVirtualMachines] ([Subscription Name] nvarchar,[Subscription Id] nvarchar,[Resource Group Name] nvarchar,[VM Name] nvarchar(255), [Status] nvarchar(255), [Location] nvarchar(255), [VM Type] nvarchar(255),[Session Index] int, [Status Recorded as on] DateTime)";
                                    SQLiteCommandExecution(strQuery, sqliteconnection, "CheckSQLiteDB");
                                }
                                if (!mylist.Contains("tblAzureRMHardWareProfileVM"))
                                {
                                    strQuery = "Create Table [tblAzureRMHardWareProfileVM] ([Subscription Name] nvarchar,[Subscription Id] nvarchar,[Resource Group Name] nvarchar,[VM Name] nvarchar(255), [Status] nvarchar(255), [Size Name] nvarchar(255) , [Memory (MB)] nvarchar, [CPU Cores] nvarchar(255),[OS Size (MB)] nvarchar(255) , [Resources Size (MB)] nvarchar,[Data Disk Count] nvarchar(255),[Session Index] int, [Status Recorded as on] DateTime)";
                                    SQLiteCommandExecution(strQuery, sqliteconnection, "CheckSQLiteDB");
                                }
                                if (!mylist.Contains("tblAzureRMNetworkProfileVM"))
                                {
                                    strQuery = "Create Table [tblAzureRMNetworkProfileVM] ([Subscription Name] nvarchar,[Subscription Id] nvarchar,[Resource Group Name] nvarchar,[VM Name] nvarchar(255), [Status] nvarchar(255), [Network Interface Name] nvarchar(255),[Private IP Address] nvarchar(255), [Public IP Address] nvarchar(255),[Network Security Group] nvarchar(255),[Subnet Name] nvarchar(255),[IP Forwarding] nvarchar(255),[Mac Address] nvarchar,[Session Index] int, [Status Recorded as on] DateTime)";
                                    SQLiteCommandExecution(strQuery, sqliteconnection, "CheckSQLiteDB");
                                }
                                if (!mylist.Contains("tblAzureRMStorageProfileVM"))
                                {
                                    strQuery = "Create Table [tblAzureRMStorageProfileVM] ([Subscription Name] nvarchar, [Subscription Id] nvarchar,[Resource Group Name] nvarchar,[VM Name] nvarchar(255), [Status] nvarchar(255), [Publisher] nvarchar, [Offer] nvarchar(255), [sku] nvarchar(255), [Version] nvarchar(255), [OS Disk Name] nvarchar(255), [OS Creation Option] nvarchar(255),[Os Type] nvarchar(255), [OS Disk Size (GB)] nvarchar(255), [OS Caching] nvarchar(255), [OS Vhd URI] nvarchar, [Encryption Settings] nvarchar, [Disk Name] nvarchar(255) , [Creation Option] nvarchar(255) , [VHD Uri] nvarchar ,[Caching] nvarchar, [Disk Size (GB)] nvarchar(255), [Session Index] int, [Status Recorded as on] DateTime)";
                                    SQLiteCommandExecution(strQuery, sqliteconnection, "CheckSQLiteDB");
                                }
                                if (!mylist.Contains("tblAzureClassicVMDetails"))
                                {
                                    strQuery = "Create Table [tblAzureClassicVMDetails] ([Subscription Name] nvarchar , [Subscription Id] nvarchar, [Resource Group Name] nvarchar,[VM Name] nvarchar(255),[VM Type] nvarchar(255),[Status] nvarchar(255),[DNS Name] nvarchar(255),[Location] nvarchar(255),[Session Index] int, [Status Recorded as on] DateTime)";
                                    SQLiteCommandExecution(strQuery, sqliteconnection, "CheckSQLiteDB");
                                }
                                if (!mylist.Contains("tblClassicVMSizeInfo"))
                                {
                                    strQuery = "Create Table [tblClassicVMSizeInfo] ([Subscription Name] nvarchar, [Subscription Id] nvarchar, [Resource Group Name] nvarchar,[VM Name] nvarchar(255),[Status] nvarchar(255), [Size Name] nvarchar(255) , [Memory (MB)] nvarchar, [CPU Cores] nvarchar(255),[OS Size (MB)] nvarchar(255) , [Resources Size (MB)] nvarchar,[Data Disk Count] nvarchar(255),[Session Index] int, [Status Recorded as on] DateTime)";
                                    SQLiteCommandExecution(strQuery, sqliteconnection, "CheckSQLiteDB");
                                }
                                if (!mylist.Contains("tblClassicVMNetworkInfo"))
                                {
                                    strQuery = "Create Table [tblClassicVMNetworkInfo] ([Subscription Name] nvarchar, [Subscription Id] nvarchar, [Resource Group Name] nvarchar,[VM Name] nvarchar(255),[Status] nvarchar(255), [Virtual Network Name] nvarchar(255), [Virtual IP Address] nvarchar(255) , [Virtual IP Name] nvarchar(255),  [IP Address] nvarchar, [Subnet Name] nvarchar(255), [Network Security Group] nvarchar(255) , [EndPoint Name] nvarchar(255), [Port] nvarchar(255) , [Protocol] nvarchar(255),[Session Index] int, [Status Recorded as on] DateTime)";
                                    SQLiteCommandExecution(strQuery, sqliteconnection, "CheckSQLiteDB");
                                }
                                if (!mylist.Contains("tblClassicVMStorageInfo"))
                                {
                                    strQuery = "Create Table [tblClassicVMStorageInfo] ([Subscription Name] nvarchar,[Subscription Id] nvarchar,[Resource Group Name] nvarchar,[VM Name] nvarchar(255), [Status] nvarchar(255),[OS Name] nvarchar(255),[OS Host Caching] nvarchar(255),[OS IO Type] nvarchar(255),[Operating System] nvarchar(255),[Source Image Name] nvarchar(255),[Resized Size GB] nvarchar(255), [OS Storage Name] nvarchar,[Data Disk Name] nvarchar(255),[Data Host Caching] nvarchar(255),[Data IO Type] nvarchar(255),[LogicalDiskSizeInGB] nvarchar(255),[LogicalUnitNumber] nvarchar(255),[Data Disk Storage] nvarchar,[Session Index] int, [Status Recorded as on] DateTime)";
                                    SQLiteCommandExecution(strQuery, sqliteconnection, "CheckSQLiteDB");
                                }
                                break;
                            case "Anamoly Reports":
                                // Runs without checking the list. On a file that already has these
                                // tables, each statement fails inside SQLiteCommandExecution,
                                // which logs the error with the query text and returns false, and
                                // the branch continues to the next statement.
                                strQuery = "Create Table [tblSignInsFromUnknownSources] ([Tenant Name] nvarchar, [User ID] nvarchar(255), [User Name] nvarchar(255), [User Display Name] nvarchar(255), [Number of Sign Ins] Integer,[IP Address] nvarchar(255) , [timeOfLastSuccessfulSignIn] DateTime)";
                                SQLiteCommandExecution(strQuery, sqliteconnection, "CheckSQLiteDB");
                                strQuery = "Create Table [tblSignInsAfterMultipleFailures] ([Tenant Name] nvarchar, [User ID] nvarchar(255), [User Name] nvarchar(255), [User Display Name] nvarchar(255), [Failed Attempts To SignIn] Integer,[First Successful SignIn] DateTime)";
                                SQLiteCommandExecution(strQuery, sqliteconnection, "CheckSQLiteDB");
                                strQuery = "Create Table [SignInsFromMultipleGeographies] ([Tenant Name] nvarchar, [User ID] nvarchar(255), [User Name] nvarchar(255), [User Display Name] nvarchar(255), [First Signin From] nvarchar(255),[Second Signin From] nvarchar(255),[TimeOf Second SignIn] Integer, [Time Between SignIns] nvarchar, [Estimated Travel Hours] Integer)";
                                SQLiteCommandExecution(strQuery, sqliteconnection, "CheckSQLiteDB");
                                break;
                            case "StorageAccounts":
                                if (!mylist.Contains("tblAzureStorageDetails"))
                                {
                                    // Only the plain storage name has a case here. Besides blobs,
                                    // it creates tables for container permissions, queues, queue
                                    // messages, file shares, share directories and share files:
                                    // seven in all, each checked separately.
                                    strQuery = "Create Table [tblAzureStorageDetails] ([Subscription Name] nvarchar , [Subscription Id] nvarchar, [Resource Group Name] nvarchar(255) , [Storage Name] nvarchar , [Location] nvarchar(255), [Container Name] nvarchar, [Container Url] nvarchar, [Blob Name] nvarchar, [Blob Type] nvarchar(255), [Size] nvarchar(255) , [Last Modified] nvarchar(255),[Session Index] int, [Status Recorded as on] DateTime)";
                                    SQLiteCommandExecution(strQuery, sqliteconnection, "CheckSQLiteDB");
                                }
                                if (!mylist.Contains("tblStoragePermissionsDetails"))
                                {
                                    strQuery = "Create Table [tblStoragePermissionsDetails] ([Storage Name] nvarchar , [Container Name] nvarchar, [Public Access] nvarchar(255), [Policy Name] nvarchar(255) , [Permissions] nvarchar, [Access Start Time] DateTime , [Access End Time] DateTime, [Resource Group Name] nvarchar, [Subscription ID] nvarchar, [Subscription Name] nvarchar(255), [Session Index] int, [Status Recorded as on] DateTime)";
                                    SQLiteCommandExecution(strQuery, sqliteconnection, "CheckSQLiteDB");
                                }
                                if (!mylist.Contains("tblQueueStorageDetails"))
                                {
                                    strQuery = "Create Table [tblQueueStorageDetails] ([Queue Name] nvarchar(255), [Message Text] nvarchar, [Message Id] nvarchar(50), [Size] int, [Dequeue Count] int, [Start Time] DateTime , [Expiry Time] DateTime, [Duration] nvarchar(255) , [Storage Name] nvarchar(255), [Resource Group] nvarchar, [Subscription Name] nvarchar, [Subscription Id] nvarchar,[Session Index] int, [Status Recorded as on] DateTime)";
                                    SQLiteCommandExecution(strQuery, sqliteconnection, "CheckSQLiteDB");
                                }
                                if (!mylist.Contains("tblQueueStoragelist"))
                                {
                                    strQuery = "Create Table [tblQueueStoragelist] ([Queue Name] nvarchar(255),[Queue URL] nvarchar,[Messages Count] int ,[Storage Name] nvarchar(255),[Resource Group] nvarchar, [Subscription Name] nvarchar, [Subscription Id] nvarchar,[Session Index] int, [Status Recorded as on] DateTime)";
                                    SQLiteCommandExecution(strQuery, sqliteconnection, "CheckSQLiteDB");
                                }
                                if (!mylist.Contains("tblFileSharelist"))
                                {
                                    strQuery = "Create Table [tblFileSharelist] ([Share Name] nvarchar(255),[Share URL] nvarchar,[Size (GB)] int ,[Directory Count] int, [File Count] int, [Storage Name] nvarchar(255),[Resource Group] nvarchar, [Subscription Name] nvarchar, [Subscription Id] nvarchar,[Session Index] int, [Status Recorded as on] DateTime)";
                                    SQLiteCommandExecution(strQuery, sqliteconnection, "CheckSQLiteDB");
                                }
                                if (!mylist.Contains("tblFileShareDirectoryDetails"))
                                {
                                    strQuery = "Create Table [tblFileShareDirectoryDetails] ([File Share Name] nvarchar(255),[Directory Name] nvarchar,[Directory URL] nvarchar , [Last Modified Date] DateTime, [Storage Name] nvarchar(255),[Resource Group] nvarchar, [Subscription Name] nvarchar, [Subscription Id] nvarchar,[Session Index] int, [Status Recorded as on] DateTime)";
                                    SQLiteCommandExecution(strQuery, sqliteconnection, "CheckSQLiteDB");
                                }
                                if (!mylist.Contains("tblFileShareFileDetails"))
                                {
                                    // [Size (MB)] in the file-details table is float, while [Size
                                    // (GB)] in the share list is int. Share sizes are therefore
                                    // whole numbers and file sizes can carry fractions.
                                    strQuery = "Create Table [tblFileShareFileDetails] ([File Share Name] nvarchar(255),[File Name] nvarchar,[File URL] nvarchar, [Size (MB)] float, [Content Type] nvarchar(255), [Last Modified Date] DateTime, [Storage Name] nvarchar(255),[Resource Group] nvarchar, [Subscription Name] nvarchar, [Subscription Id] nvarchar,[Session Index] int, [Status Recorded as on] DateTime)";
                                    SQLiteCommandExecution(strQuery, sqliteconnection, "CheckSQLiteDB");
                                }
                                break;
                            case "CloudServices":
                                if (!mylist.Contains("tblAzureCloudServiceDetails"))
                                {
                                    // The same three cloud service tables as the .ark version,
                                    // each with [Session Index] and [Status Recorded as on]
                                    // appended.
                                    strQuery = "Create Table [tblAzureCloudServiceDetails] ([Subscription Name] nvarchar , [Subscription Id] nvarchar, [Resource Group Name] nvarchar, [Deployment Name(Slot)] nvarchar(255), [Cloud Service Name] nvarchar , [Location] nvarchar(255), [Status] nvarchar(255), [Public IP Address] nvarchar(255),[Site URL] nvarchar,[Resverse DNS FQDN] nvarchar(255) , [Date Created] nvarchar(255),[Session Index] int, [Status Recorded as on] DateTime)";
                                    SQLiteCommandExecution(strQuery, sqliteconnection, "CheckSQLiteDB");
                                }
                                if (!mylist.Contains("tblCloudRoleInstances"))
                                {
                                    strQuery = "Create Table [tblCloudRoleInstances] ([Subscription Name] nvarchar(255),[Cloud Service Name] nvarchar(255),[Deployment Name] nvarchar(255),[Role Name] nvarchar(255), [Role Instance Name] nvarchar(255),[Role Size] nvarchar, [Status] nvarchar(255),[Private IP Address] nvarchar(255), [Update Domain] nvarchar(255) , [Fault Domain] nvarchar(255),[Session Index] int, [Status Recorded as on] DateTime)";
                                    SQLiteCommandExecution(strQuery, sqliteconnection, "CheckSQLiteDB");
                                }
                                if (!mylist.Contains("tblCloudServiceCertificates"))
                                {
                                    strQuery = "Create Table [tblCloudServiceCertificates] ([Subscription Name] nvarchar, [Cloud Service Name] nvarchar, [Certificate Name] nvarchar(255), [Status] nvarchar(255) , [ThumbPrint] nvarchar , [Expires On] DateTime,[Session Index] int, [Status Recorded as on] DateTime)";
                                    SQLiteCommandExecution(strQuery, sqliteconnection, "CheckSQLiteDB");
                                }
                                break;
                            case "ActivityLogs":
                                if (!mylist.Contains("tblAzureActivityLogs"))
                                {
                                    // [Event TimeStamp] stays text here as in the .ark file, while
                                    // [Status Recorded as on] is a DateTime, so only the recording
                                    // time has date typing.
                                    strQuery = "Create Table [tblAzureActivityLogs] ([Subscription Name] nvarchar , [Subscription Id] nvarchar, [Resource Group Name] nvarchar(255),[Operation Name] nvarchar(255),[Status] nvarchar(255),[User Id] nvarchar(255),[Event Name] nvarchar,[Event Level] nvarchar(255),[Event TimeStamp] nvarchar(255),[Resources Name] nvarchar, [Resources Provider Name] nvarchar,[Session Index] int, [Status Recorded as on] DateTime)";
                                    SQLiteCommandExecution(strQuery, sqliteconnection, "CheckSQLiteDB");
                                }
                                break;
                            case "Networking":
                                if (!mylist.Contains("tblVirtualNetworks"))
                                {
                                    // The grouped and classic network tables are all created under
                                    // the plain name, since NetworkingClassic has no case in this
                                    // switch. The grouped tables gain [Resource Group ID], a
                                    // location column and [Network Group] compared with the .ark
                                    // versions.
                                    strQuery = "Create Table [tblVirtualNetworks] ([Subscription Name] nvarchar, [Subscription Id] nvarchar, [Resource Group Name] nvarchar, [Resource Group Location] nvarchar(255), [Resource Group ID] nvarchar(255), [Virtual Network Name] nvarchar(255), [Virtual Network Location] nvarchar(255), [Address Space] nvarchar(255), [DNS Server] nvarchar(255), [Peer Name] nvarchar(255), [Peer status] nvarchar(35), [Gateway transit] nvarchar(25), [Subnet Name] nvarchar(255), [Address range] nvarchar(255), [Network Group] nvarchar(255), [Session Index] int, [Status Recorded as on] DateTime)";
                                    SQLiteCommandExecution(strQuery, sqliteconnection, "CheckSQLiteDB");
                                }
                                if (!mylist.Contains("tblNetworkInterfaces"))
                                {
                                    strQuery = "Create Table [tblNetworkInterfaces] ([Subscription Name] nvarchar, [Subscription Id] nvarchar, [Resource Group Name] nvarchar, [Resource Group Location] nvarchar(255), [Resource Group ID] nvarchar(255), [Network Interface Name] nvarchar(255), [Network Interface Location] nvarchar(255), [IP Configuration name] nvarchar(255), [Public IP Address] nvarchar(255), [Private IP Address] nvarchar(255), [Assignment] nvarchar(255), [Subnet Name] nvarchar(255), [DNS Server] nvarchar(255), [Network Security Group Name] nvarchar(255), [Session Index] int, [Status Recorded as on] DateTime)";
                                    SQLiteCommandExecution(strQuery, sqliteconnection, "CheckSQLiteDB");
                                }
                                if (!mylist.Contains("tblNetworkSecurityGroups"))
                                {
                                    // For both inbound and outbound rules, these security group
                                    // tables record the rule name, priority, source, source port
                                    // range, destination, destination port range, protocol and
                                    // action. [Network Interface Name] ties a rule row to an
                                    // interface.
                                    strQuery = "Create Table [tblNetworkSecurityGroups] ([Subscription Name] nvarchar, [Subscription Id] nvarchar, [Resource Group Name] nvarchar, [Resource Group Location] nvarchar(255), [Resource Group ID] nvarchar(255), [Network Security Group Name] nvarchar(255), [Network Security Group Location] nvarchar(255), [Inbound security rule] nvarchar(255), [Inbound security rule priority] nvarchar(255), [Inbound security rule Source] nvarchar(255), [Inbound security rule Source port range] nvarchar(255), [Inbound security rule Destination] nvarchar(255),[Inbound security rule Destination port range] nvarchar(255), [Inbound security rule Protocol] nvarchar(255), [Inbound security rule action] nvarchar(25), [Outbound security rule] nvarchar(255), [Outbound security rule priority] nvarchar(255), [Outbound security rule Source] nvarchar(255), [Outbound security rule Source port range] nvarchar(255), [Outbound security rule Destination] nvarchar(255),[Outbound security rule Destination port range] nvarchar(255), [Outbound security rule Protocol] nvarchar(255),  [Outbound security rule action] nvarchar(255), [Network Interface Name] nvarchar(255), [Session Index] int, [Status Recorded as on] DateTime)";
                                    SQLiteCommandExecution(strQuery, sqliteconnection, "CheckSQLiteDB");
                                }
                                if (!mylist.Contains("tblVirtualNetworksClassic"))
                                {
                                    strQuery = "Create Table [tblVirtualNetworksClassic] ([Subscription Name] nvarchar, [Subscription Id] nvarchar, [Virtual Network Name] nvarchar(255), [Virtual Network Location] nvarchar(255), [Address Space] nvarchar(255), [DNS Server Name] nvarchar(255), [DNS Server Address] nvarchar(255), [Subnet Name] nvarchar(255), [Address range] nvarchar(255), [Network Group] nvarchar(255), [Session Index] int, [Status Recorded as on] DateTime)";
                                    SQLiteCommandExecution(strQuery, sqliteconnection, "CheckSQLiteDB");
                                }
                                if (!mylist.Contains("tblNetworkSecurityGroupsClassic"))
                                {
                                    strQuery = "Create Table [tblNetworkSecurityGroupsClassic] ([Subscription Name] nvarchar, [Subscription Id] nvarchar, [Network Security Group Name] nvarchar(255),[Network Security Group location] nvarchar(255), [Inbound security rule] nvarchar(255), [Inbound security rule priority] nvarchar(255), [Inbound security rule Source] nvarchar(255), [Inbound security rule Source port range] nvarchar(255), [Inbound security rule Destination] nvarchar(255),[Inbound security rule Destination port range] nvarchar(255), [Inbound security rule Protocol] nvarchar(255), [Inbound security rule action] nvarchar(25), [Outbound security rule] nvarchar(255), [Outbound security rule priority] nvarchar(255), [Outbound security rule Source] nvarchar(255), [Outbound security rule Source port range] nvarchar(255), [Outbound security rule Destination] nvarchar(255),[Outbound security rule Destination port range] nvarchar(255), [Outbound security rule Protocol] nvarchar(255),  [Outbound security rule action] nvarchar(255), [Session Index] int, [Status Recorded as on] DateTime)";
                                    SQLiteCommandExecution(strQuery, sqliteconnection, "CheckSQLiteDB");
                                }
                                break;
                            case "AccessControlList":
                                if (!mylist.Contains("tblAccessControlListResources"))
                                {
                                    // tblAccessControlListResources has no session columns, so its
                                    // rows carry no record of when they were collected.
                                    strQuery = "Create Table [tblAccessControlListResources] ([Resource Name] nvarchar, [Resource ID] nvarchar, [Account Name] nvarchar(255), [Account Type] nvarchar(255), [Role Assignment Name] nvarchar(255), [Actions] nvarchar(255), [Created by] nvarchar(255), [Created on] nvarchar(255), [Scope] nvarchar(255))";
                                    SQLiteCommandExecution(strQuery, sqliteconnection, "CheckSQLiteDB");
                                }
                                break;
                            case "Filter":
                            case "CustomView":
                                if (!mylist.Contains("tblFilter"))
                                {
                                    // Filter and CustomView share tblFilter, whose four columns
                                    // carry no subscription or session fields.
                                    strQuery = "Create Table [tblFilter] ([RName] nvarchar, [STab] nvarchar, [SNo] int, [Conditions] nvarchar)";
                                    SQLiteCommandExecution(strQuery, sqliteconnection, "CheckSQLiteDB");
                                }
                                break;
                        }
                    }
                    // Runs after the switch whether or not the open succeeded, so a failed open
                    // still passes its out value to the close helper.
                    Common.CloseSQLiteConnection(sqliteconnection);

                }
            }
            catch (Exception ex)
            {
                // Logged under the "CheckSQLiteDB" tag with the message only; the method still
                // returns true.
                Pelvera.Enterprise.Services.Logging.LogService.WriteToLog(MODULE_NAME, "CheckSQLiteDB", ex.Message);
            }
            return functionReturnValue;
        }

        /// <summary>
        /// GetSQLiteDB
        /// </summary>
        public string GetSQLiteDB(string strResourceName)
        {
            // Assigns the product's current path to Gstr_Path before building the name, so this
            // call changes shared state that DBName reads. The name joins the path, tenant name
            // and user name with no separators and adds .sqlite. For example, path "Data\", tenant
            // "t1" and user "u1" give "Data\t1u1.sqlite". Nothing from the resource name goes in,
            // so every resource maps to the same file.
            Gstr_Path = Product.CurrentPath("", true);
            return Gstr_Path + Common.TenantName + Common.TenantUserName + ".sqlite";
        }

        public static string GetSQliteDBName(string ResourceName)
        {
            // Builds the same file name as GetSQLiteDB, without the folder and without changing
            // Gstr_Path. The parameterless GetSQliteDBName further down is the variant that
            // includes the folder.
            return Common.TenantName + Common.TenantUserName + ".sqlite";
        }

        /// <summary>
        /// SQLiteCommandExecution
        /// </summary>
        private bool SQLiteCommandExecution(string query, System.Data.SQLite.SQLiteConnection sqlitecon, string callingFunction = "")
        {
            // Same contract as ExecuteMDBQuery, for a SQLite connection that the caller keeps
            // open: true only after the statement has run, false for a connection that is not open
            // or for any exception. Failures are logged under the "ExecuteMDBQuery" tag rather
            // than a SQLite one, with the query text appended after a dash, so searches for SQLite
            // schema errors should use that tag.
            bool functionReturnValue = false;
            try
            {
                System.Data.SQLite.SQLiteCommand cmd = new System.Data.SQLite.SQLiteCommand();
                if (sqlitecon.State == ConnectionState.Open)
                {
                    cmd.CommandText = query;
                    cmd.Connection = sqlitecon;
                    cmd.CommandTimeout = 0;
                    cmd.ExecuteNonQuery();
                    functionReturnValue = true;
                    cmd.CommandText = "";
                }
                if (cmd != null)
                {
                    cmd.Dispose();
                }
            }
            catch (Exception ex)
            {
                Pelvera.Enterprise.Services.Logging.LogService.WriteToLog(MODULE_NAME, "ExecuteMDBQuery", ex.Message + "-" + query);
            }
            return functionReturnValue;
        }

        #endregion SQlite Creation

        #region SQL Creation


        /// <summary>
        /// SQL Server counterpart of the other Check methods. One database holds every resource,
        /// and tables are told apart by a prefix built from the tenant and user, so many tenants
        /// can share the database. It tests the database with CheckSQLExistence and calls
        /// CreateDatabase when that reports false. It then opens the database and creates each
        /// prefixed table that the branch lacks. The result is true on every path.
        /// </summary>
        public bool CheckSQLDB(string ResourceName)
        {

            string SQLDBName;

            bool functionReturnValue = true;
            try
            {

                // The resource name plays no part in the database name, so every resource lands in
                // the same database. Only the creation mode in Common changes the name.
                SQLDBName = SingleSQLDbName(ResourceName);
                SqlConnection sqlConnection;
                string strQuery;

                // Reports false not only when the database does not exist, but also when the
                // backend option is not SQL, when the master connection does not open, or when the
                // query throws. In each of those cases creation is attempted below.
                bool isSuccessCreation = CheckSQLExistence(SQLDBName);

                // Empty when the backend option is not SQL. In that case the tables below are
                // created and looked up without any prefix.
                string ResourceTableName = GetTableResName();
                // Doubling ']' keeps the prefix from closing the bracketed name early. For a
                // prefix "ab]c", the statement contains "[ab]]ctblSQLServer]", which SQL Server
                // stores as "ab]ctblSQLServer". That is exactly ResourceTableName +
                // "tblSQLServer", the string used in the list check.
                string SafeTableName = ResourceTableName.Replace("]", "]]");

                if (!isSuccessCreation)
                {
                    string sError = "";
                    // Neither the result nor sError is read afterwards. The open below is
                    // attempted whether creation succeeded or not.
                    CreateDatabase(SQLDBName, ref sError);
                }
                // Opens the tenant database itself, not master. If the open fails, no table is
                // checked or created, and the close below still runs.
                if (Common.OpenSQLConnection(SQLDBName, out sqlConnection, "CheckSQLDB"))
                {

                    // Holds the names as stored, prefix included. Every lookup below therefore
                    // adds the plain ResourceTableName, while the CREATE statements embed
                    // SafeTableName inside brackets; both produce the same stored name.
                    List<string> arrtblName = Common.GetTableNamesinSQL(sqlConnection);
                    // Resource names with no case, including the classic storage and network names
                    // and Filter or CustomView, create nothing in this database.
                    switch (ResourceName)
                    {
                        case "SQLReports":
                            if (!arrtblName.Contains(ResourceTableName + "tblSQLServer"))
                            {
                                // SQL Server enforces declared nvarchar lengths. Unlike in the
                                // SQLite file, a value longer than 255 characters, or 25 for
                                // [Server admin account], is rejected on insert under default
                                // settings instead of being stored.
                                strQuery = "Create Table [" + SafeTableName + "tblSQLServer] ([SQL Server Name] nvarchar(255), [SQL Server Full name] nvarchar(255), [Location] nvarchar(255), [Subscription Name] nvarchar(255), [Subscription Id] nvarchar(255), [Resource Group Name] nvarchar(255), [Resource ID] nvarchar(255), [Server admin account] nvarchar(25), [Quota Name] nvarchar(255), [Quota Value] nvarchar(255), [Active Directory admin name] nvarchar(255), [Active Directory admin ID] nvarchar(255),[Session Index] int, [Status Recorded as on] DateTime)";
                                ExecuteSQLQuery(strQuery, sqlConnection, "CheckSQLDB");

                            }
                            if (!arrtblName.Contains(ResourceTableName + "tblSQLDatabase"))
                            {
                                strQuery = "Create Table [" + SafeTableName + "tblSQLDatabase] ([SQL Database Name] nvarchar(255), [State] nvarchar(255), [Subscription Name] nvarchar(255),[Subscription Id] nvarchar(255), [Resource Group Name] nvarchar(255), [Resource Group ID] nvarchar(255), [Collation Name] nvarchar(255), [Creation Date] DateTime, [Edition] nvarchar(255), [Database size] nvarchar(255), [Pricing tier] nvarchar(255),[Session Index] int, [Status Recorded as on] DateTime)";
                                ExecuteSQLQuery(strQuery, sqlConnection, "CheckSQLDB");
                            }
                            if (!arrtblName.Contains(ResourceTableName + "tblSQLDeletedDatabase"))
                            {
                                strQuery = "Create Table [" + SafeTableName + "tblSQLDeletedDatabase] ([Server Name] nvarchar(255), [Database Name] nvarchar(255), [State] nvarchar(255),[Subscription Name] nvarchar(255), [Subscription Id] nvarchar(255), [Creation date] DateTime, [Deletion date] DateTime, [Edition] nvarchar(255), [Database size] nvarchar(255), [Recovery period start date] DateTime,[Session Index] int, [Status Recorded as on] DateTime)";
                                ExecuteSQLQuery(strQuery, sqlConnection, "CheckSQLDB");
                            }
                            if (!arrtblName.Contains(ResourceTableName + "tblAccessControlList"))
                            {
                                strQuery = "Create Table [" + SafeTableName + "tblAccessControlList] ([Server Name] nvarchar(255),[Account Name] nvarchar(255), [Account Type] nvarchar(255), [Role Assignment Name] nvarchar(255),[Created by] nvarchar(255), [Created on] nvarchar(255),[Session Index] int, [Status Recorded as on] DateTime)";
                                ExecuteSQLQuery(strQuery, sqlConnection, "CheckSQLDB");
                            }
                            if (!arrtblName.Contains(ResourceTableName + "tblSQLFirewallrules"))
                            {
                                // nvarchar(max) takes the place of SQLite's bare nvarchar. It
                                // gives the unbounded text columns, such as the resource group and
                                // subscription fields of the firewall rules table.
                                strQuery = "Create Table [" + SafeTableName + "tblSQLFirewallrules] ([Rule Name] nvarchar(255), [Start IP Address] nvarchar(255), [End IP Address] nvarchar(255), [State] nvarchar(255),[Server Name] nvarchar(255),[Resource Group] nvarchar(max), [Subscription Name] nvarchar(max), [Subscription Id] nvarchar(max),[Session Index] int, [Status Recorded as on] DateTime)";
                                ExecuteSQLQuery(strQuery, sqlConnection, "CheckSQLDB");
                            }
                            break;
                        case "CostAnalysisReport":
                            if (!arrtblName.Contains(ResourceTableName + "tblCostAnalysisReport"))
                            {
                                // float in SQL Server defaults to 8-byte floating point, the same
                                // size as SQLite's double, so meter rates, quantities and bill
                                // usage are approximate binary values rather than exact decimals.
                                strQuery = "Create Table [" + SafeTableName + "tblCostAnalysisReport] ([Resource Name] nvarchar(max), [Resource Type] nvarchar(255), [Resource URI] nvarchar(max), [Resource Group Name] nvarchar(max), [Meter Name] nvarchar(max), [Meter Type] nvarchar(255) , [Meter Id] nvarchar(255), [Meter Rates] float, [Quantity] float, [Bill Usage] float,[Bill Date] DateTime, [Unit] nvarchar(75), [Subscription Name] nvarchar(max), [Subscription Id] nvarchar(max))";
                                ExecuteSQLQuery(strQuery, sqlConnection, "CheckSQLDB");
                            }
                            if (!arrtblName.Contains(ResourceTableName + "tblCostAnalysisOutput"))
                            {
                                strQuery = "Create Table [" + SafeTableName + "tblCostAnalysisOutput] ([Resource Name] nvarchar(max), [Resource Type] nvarchar(255), [Resource URI] nvarchar(max), [Resource Group Name] nvarchar(max), [Meter Name's] nvarchar(max), [Meter Id's] nvarchar(255),[Bill Usage] float, [Bill Date Range] nvarchar(max), [Subscription Name] nvarchar(max), [Subscription Id] nvarchar(max))";
                                ExecuteSQLQuery(strQuery, sqlConnection, "CheckSQLDB");
                            }
                            break;
                        case "GroupVM":
                            if (!arrtblName.Contains(ResourceTableName + "tblRemovedVMs"))
                            {
                                // As in the SQLite file, this branch also creates the eight
                                // virtual machine tables. Their SQL Server definitions have to
                                // match the VirtualMachines branch below, because either branch
                                // may run first.
                                strQuery = "Create Table [" + SafeTableName + "tblRemovedVMs] ([VM Name] nvarchar(max),[Resource Group Name] nvarchar(max),[Subscription Name] nvarchar(max),[Subscription Id] nvarchar(max),[Session Index] int, [Status Recorded as on] DateTime)";
                                ExecuteSQLQuery(strQuery, sqlConnection, "CheckSQLDB");
                            }
                            if (!arrtblName.Contains(ResourceTableName + "tblVMlist"))
                            {
                                strQuery = "Create Table [" + SafeTableName + "tblVMlist] ([VM Name] nvarchar(max), [Status] nvarchar(255), [Location] nvarchar(255), [Created Date] nvarchar(max), [Deployment Model] nvarchar(255), [Admin User Name] nvarchar(255), [Resource Group Name] nvarchar(max), [Subscription Name] nvarchar(max), [Subscription Id] nvarchar(max), [Session Index] int,  [Status Recorded as on] DateTime)";
                                ExecuteSQLQuery(strQuery, sqlConnection, "CheckSQLDB");
                            }
                            if (!arrtblName.Contains(ResourceTableName + "tblAccountLogInfo"))
                            {
                                strQuery = "Create Table [" + SafeTableName + "tblAccountLogInfo] ([VM Name] nvarchar(max), [Status] nvarchar(255), [Location] nvarchar(255), [Account Name] nvarchar(255), [Account Type] nvarchar(255),[Log on Time] DateTime,[Log off Time] DateTime,[Duration] nvarchar(max),[Partition Key] nvarchar(max),[Row Key] nvarchar(max),[Time Stamp] nvarchar(max), [Resource Group Name] nvarchar(max), [Subscription Name] nvarchar(max), [Subscription Id] nvarchar(max))";
                                ExecuteSQLQuery(strQuery, sqlConnection, "CheckSQLDB");
                            }
                            if (!arrtblName.Contains(ResourceTableName + "tblUsagetimeHistory"))
                            {
                                strQuery = "Create Table [" + SafeTableName + "tblUsagetimeHistory] ([Subscription ID] nvarchar(max),[Subscription Name] nvarchar(max),[Resource Group Name] nvarchar(max),[VM Name] nvarchar(max),[Status] nvarchar(255),[Location] nvarchar(max),[Start Date Time] DateTime,[End Date Time] DateTime,[Duration] nvarchar(max),[Start Correlation ID] nvarchar(max),[End Correlation ID] nvarchar(max), [Status Recorded as on] DateTime)";
                                ExecuteSQLQuery(strQuery, sqlConnection, "CheckSQLDB");
                            }
                            if (!arrtblName.Contains(ResourceTableName + "tblVMACLlist"))
                            {
                                strQuery = "Create Table [" + SafeTableName + "tblVMACLlist] ([VM Name] nvarchar(max), [Status] nvarchar(255), [Location] nvarchar(255), [Deployment Model] nvarchar(255), [Account Name] nvarchar(255), [Account Type] nvarchar(255),[Role Assignment Name] nvarchar(max),[Created by] nvarchar(255),[Created on] nvarchar(max), [Resource Group Name] nvarchar(max), [Subscription Name] nvarchar(max), [Subscription Id] nvarchar(max), [Session Index] int,  [Status Recorded as on] DateTime)";
                                ExecuteSQLQuery(strQuery, sqlConnection, "CheckSQLDB");
                            }
                            if (!arrtblName.Contains(ResourceTableName + "tblVMPasswordChange"))
                            {
                                strQuery = "Create Table [" + SafeTableName + "tblVMPasswordChange] ([VM Name] nvarchar(max), [Status] nvarchar(255), [Deployment Model] nvarchar(255), [Target Account Name] nvarchar(255), [Password Changed Status] nvarchar(max),[Change made by] nvarchar(255), [Change made on] DateTime, [Resource Group Name] nvarchar(max), [Subscription Name] nvarchar(max), [Subscription Id] nvarchar(max), [Deployment Name] nvarchar(max), [Status Recorded as on] DateTime)";
                                ExecuteSQLQuery(strQuery, sqlConnection, "CheckSQLDB");
                            }
                            if (!arrtblName.Contains(ResourceTableName + "tblCategoryVMInfo"))
                            {
                                strQuery = "Create Table [" + SafeTableName + "tblCategoryVMInfo] ([VM Name] nvarchar(max), [Status] nvarchar(255), [Location] nvarchar(255), [Publisher Name] nvarchar(max), [Publisher Offer] nvarchar(max), [Publisher sku] nvarchar(max), [Resource Group Name] nvarchar(max), [Subscription Name] nvarchar(max), [Subscription Id] nvarchar(max), [Session Index] int,  [Status Recorded as on] DateTime)";
                                ExecuteSQLQuery(strQuery, sqlConnection, "CheckSQLDB");
                            }

                            if (!arrtblName.Contains(ResourceTableName + "tblAzureRMVirtualMachines"))
                            {
                                strQuery = "Create Table [" + SafeTableName + "tblAzureRMVirtualMachines] ([Subscription Name] nvarchar(max),[Subscription Id] nvarchar(max),[Resource Group Name] nvarchar(max),[VM Name] nvarchar(255), [Status] nvarchar(255), [Location] nvarchar(255), [VM Type] nvarchar(255),[Session Index] int, [Status Recorded as on] DateTime)";
                                ExecuteSQLQuery(strQuery, sqlConnection, "CheckSQLDB");
                            }
                            if (!arrtblName.Contains(ResourceTableName + "tblAzureRMHardWareProfileVM"))
                            {
                                strQuery = "Create Table [" + SafeTableName + "tblAzureRMHardWareProfileVM] ([Subscription Name] nvarchar(max),[Subscription Id] nvarchar(max),[Resource Group Name] nvarchar(max),[VM Name] nvarchar(255), [Status] nvarchar(255), [Size Name] nvarchar(255) , [Memory (MB)] nvarchar(max), [CPU Cores] nvarchar(255),[OS Size (MB)] nvarchar(255) , [Resources Size (MB)] nvarchar(max),[Data Disk Count] nvarchar(255),[Session Index] int, [Status Recorded as on] DateTime)";
                                ExecuteSQLQuery(strQuery, sqlConnection, "CheckSQLDB");
                            }
                            if (!arrtblName.Contains(ResourceTableName + "tblAzureRMNetworkProfileVM"))
                            {
                                strQuery = "Create Table [" + SafeTableName + "tblAzureRMNetworkProfileVM] ([Subscription Name] nvarchar(max),[Subscription Id] nvarchar(max),[Resource Group Name] nvarchar(max),[VM Name] nvarchar(255), [Status] nvarchar(255), [Network Interface Name] nvarchar(255),[Private IP Address] nvarchar(255), [Public IP Address] nvarchar(255),[Network Security Group] nvarchar(255),[Subnet Name] nvarchar(255),[IP Forwarding] nvarchar(255),[Mac Address] nvarchar(max),[Session Index] int, [Status Recorded as on] DateTime)";
                                ExecuteSQLQuery(strQuery, sqlConnection, "CheckSQLDB");
                            }
                            if (!arrtblName.Contains(ResourceTableName + "tblAzureRMStorageProfileVM"))
                            {
                                strQuery = "Create Table [" + SafeTableName + "tblAzureRMStorageProfileVM] ([Subscription Name] nvarchar(max), [Subscription Id] nvarchar(max),[Resource Group Name] nvarchar(max),[VM Name] nvarchar(255), [Status] nvarchar(255), [Publisher] nvarchar(max), [Offer] nvarchar(255), [sku] nvarchar(255), [Version] nvarchar(255), [OS Disk Name] nvarchar(255), [OS Creation Option] nvarchar(255),[Os Type] nvarchar(255), [OS Disk Size (GB)] nvarchar(255), [OS Caching] nvarchar(255), [OS Vhd URI] nvarchar(max), [Encryption Settings] nvarchar(max), [Disk Name] nvarchar(255) , [Creation Option] nvarchar(255) , [VHD Uri] nvarchar(max) ,[Caching] nvarchar(max), [Disk Size (GB)] nvarchar(255), [Session Index] int, [Status Recorded as on] DateTime)";
                                ExecuteSQLQuery(strQuery, sqlConnection, "CheckSQLDB");
                            }
                            if (!arrtblName.Contains(ResourceTableName + "tblAzureClassicVMDetails"))
                            {
                                strQuery = "Create Table [" + SafeTableName + "tblAzureClassicVMDetails] ([Subscription Name] nvarchar(max) , [Subscription Id] nvarchar(max), [Resource Group Name] nvarchar(max),[VM Name] nvarchar(255),[VM Type] nvarchar(255),[Status] nvarchar(255),[DNS Name] nvarchar(255),[Location] nvarchar(255),[Session Index] int, [Status Recorded as on] DateTime)";
                                ExecuteSQLQuery(strQuery, sqlConnection, "CheckSQLDB");
                            }
                            if (!arrtblName.Contains(ResourceTableName + "tblClassicVMSizeInfo"))
                            {
                                strQuery = "Create Table [" + SafeTableName + "tblClassicVMSizeInfo] ([Subscription Name] nvarchar(max), [Subscription Id] nvarchar(max), [Resource Group Name] nvarchar(max),[VM Name] nvarchar(255),[Status] nvarchar(255), [Size Name] nvarchar(255) , [Memory (MB)] nvarchar(max), [CPU Cores] nvarchar(255),[OS Size (MB)] nvarchar(255) , [Resources Size (MB)] nvarchar(max),[Data Disk Count] nvarchar(255),[Session Index] int, [Status Recorded as on] DateTime)";
                                ExecuteSQLQuery(strQuery, sqlConnection, "CheckSQLDB");
                            }
                            if (!arrtblName.Contains(ResourceTableName + "tblClassicVMNetworkInfo"))
                            {
                                strQuery = "Create Table [" + SafeTableName + "tblClassicVMNetworkInfo] ([Subscription Name] nvarchar(max), [Subscription Id] nvarchar(max), [Resource Group Name] nvarchar(max),[VM Name] nvarchar(255),[Status] nvarchar(255), [Virtual Network Name] nvarchar(255), [Virtual IP Address] nvarchar(255) , [Virtual IP Name] nvarchar(255),  [IP Address] nvarchar(max), [Subnet Name] nvarchar(255), [Network Security Group] nvarchar(255) , [EndPoint Name] nvarchar(255), [Port] nvarchar(255) , [Protocol] nvarchar(255),[Session Index] int, [Status Recorded as on] DateTime)";
                                ExecuteSQLQuery(strQuery, sqlConnection, "CheckSQLDB");
                            }
                            if (!arrtblName.Contains(ResourceTableName + "tblClassicVMStorageInfo"))
                            {
                                strQuery = "Create Table [" + SafeTableName + "tblClassicVMStorageInfo] ([Subscription Name] nvarchar(max),[Subscription Id] nvarchar(max),[Resource Group Name] nvarchar(max),[VM Name] nvarchar(255), [Status] nvarchar(255),[OS Name] nvarchar(255),[OS Host Caching] nvarchar(255),[OS IO Type] nvarchar(255),[Operating System] nvarchar(255),[Source Image Name] nvarchar(255),[Resized Size GB] nvarchar(255), [OS Storage Name] nvarchar(max),[Data Disk Name] nvarchar(255),[Data Host Caching] nvarchar(255),[Data IO Type] nvarchar(255),[LogicalDiskSizeInGB] nvarchar(255),[LogicalUnitNumber] nvarchar(255),[Data Disk Storage] nvarchar(max),[Session Index] int, [Status Recorded as on] DateTime)";
                                ExecuteSQLQuery(strQuery, sqlConnection, "CheckSQLDB");
                            }
                            break;
                        case "VirtualMachineUpTime":
                        case "VirtualMachineClassicUpTime":
                            // Both uptime names share this branch. The grouped and classic history
                            // tables get the same columns under different prefixed names.
                            if (!arrtblName.Contains(ResourceTableName + "tblAzureVMUptimeHistory"))
                            {
                                // Location is declared as nvarchar(max), so location values of any
                                // length are stored.
                                strQuery = "Create Table [" + SafeTableName + "tblAzureVMUptimeHistory] ([Subscription ID] nvarchar(max),[Subscription Name] nvarchar(max),[Resource Group Name] nvarchar(max),[VM Name] nvarchar(max),[Status] nvarchar(255),[Location] nvarchar(max),[Start Date Time] DateTime,[End Date Time] DateTime,[Duration] nvarchar(max),[Start Correlation ID] nvarchar(max),  [End Correlation ID] nvarchar(max),[Status Recorded as on] DateTime)";
                                ExecuteSQLQuery(strQuery, sqlConnection, "CheckSQLDB");
                            }
                            if (!arrtblName.Contains(ResourceTableName + "tblClassicVMUptimeHistory"))
                            {
                                strQuery = "Create Table [" + SafeTableName + "tblClassicVMUptimeHistory] ([Subscription ID] nvarchar(max),[Subscription Name] nvarchar(max),[Resource Group Name] nvarchar(max),[VM Name] nvarchar(max),[Status] nvarchar(255),[Location] nvarchar(max),[Start Date Time] DateTime,[End Date Time] DateTime,[Duration] nvarchar(max),[Start Correlation ID] nvarchar(max),  [End Correlation ID] nvarchar(max),[Status Recorded as on] DateTime)";
                                ExecuteSQLQuery(strQuery, sqlConnection, "CheckSQLDB");
                            }
                            break;
                        case "Subscriptions":
                            if (!arrtblName.Contains(ResourceTableName + "tblAzureSubscriptions"))
                            {
                                // Mirrors the SQLite schema, with nvarchar(max) for the unbounded
                                // identifier and e-mail columns and int for the two per-group
                                // limits.
                                strQuery = "Create Table [" + SafeTableName + "tblAzureSubscriptions] ([Subscription ID] nvarchar(max),[Subscription Name] nvarchar(max),[Subscription Status] nvarchar(255),[Tenant ID] nvarchar(max),[Created Time] nvarchar(255),[Account Admin Email ID] nvarchar(max),[Service Admin Email ID] nvarchar(max),[Core Count(Min/Max)] nvarchar(255),[Storage Accounts Count (Min/Max)] nvarchar(255),[Hosted Services Count (Min/Max)] nvarchar(255),[Virtual Network Sites Count (Min/Max)] nvarchar(255),[Local Network Sites Count (Min/Max)] nvarchar(255),[Network Security Group Count (Min/Max)] nvarchar(255),[Maximum Network Security Rules PerGroup Count] int,[Maximum Dns Servers] int ,[Session Index] int, [Status Recorded as on] DateTime)";
                                ExecuteSQLQuery(strQuery, sqlConnection, "CheckSQLDB");
                            }
                            break;
                        case "ResourceGroups":
                            if (!arrtblName.Contains(ResourceTableName + "tblResourcesList"))
                            {
                                // The three resource group tables take the tenant prefix like the
                                // rest. Their subscription and group columns are nvarchar(max),
                                // while names and types are capped at 255.
                                strQuery = "Create Table [" + SafeTableName + "tblResourcesList] ([Resource Name] nvarchar(255), [Type] nvarchar(255), [Resource URI] nvarchar(max), [Location] nvarchar(255), [Resource Group Name] nvarchar(max), [Subscription Name] nvarchar(max), [Subscription Id] nvarchar(max), [Session Index] int, [Status Recorded as on] DateTime)";
                                ExecuteSQLQuery(strQuery, sqlConnection, "CheckSQLDB");
                            }
                            if (!arrtblName.Contains(ResourceTableName + "tblDeploymentsList"))
                            {
                                strQuery = "Create Table [" + SafeTableName + "tblDeploymentsList] ([Deployment Name] nvarchar(255), [Deployment Date] nvarchar(255),[Status] nvarchar(255),[Duration] nvarchar(255), [Resource Group Name] nvarchar(max), [Subscription Name] nvarchar(max), [Subscription Id] nvarchar(max), [Session Index] int, [Status Recorded as on] DateTime)";
                                ExecuteSQLQuery(strQuery, sqlConnection, "CheckSQLDB");
                            }
                            if (!arrtblName.Contains(ResourceTableName + "tblAdminPrivilegesResources"))
                            {
                                strQuery = "Create Table [" + SafeTableName + "tblAdminPrivilegesResources] ([Account Name] nvarchar(255), [Account Type] nvarchar(255),[Directory Role] nvarchar(255),[Resource Name] nvarchar(max) , [Resource Group] nvarchar(max), [Subscription Name] nvarchar(max), [Subscription Id] nvarchar(max), [Session Index] int, [Status Recorded as on] DateTime)";
                                ExecuteSQLQuery(strQuery, sqlConnection, "CheckSQLDB");
                            }
                            break;
                        case "VirtualMachines":
                        case "VirtualMachinesClassic":
                            if (!arrtblName.Contains(ResourceTableName + "tblAzureRMVirtualMachines"))
                            {
                                strQuery = "Create Table [" + SafeTableName + "tblAzureRMVirtualMachines] ([Subscription Name] nvarchar(max),[Subscription Id] nvarchar(max),[Resource Group Name] nvarchar(max),[VM Name] nvarchar(255), [Status] nvarchar(255), [Location] nvarchar(255), [VM Type] nvarchar(255),[Session Index] int, [Status Recorded as on] DateTime)";
                                ExecuteSQLQuery(strQuery, sqlConnection, "CheckSQLDB");
                            }
                            if (!arrtblName.Contains(ResourceTableName + "tblAzureRMHardWareProfileVM"))
                            {
                                strQuery = "Create Table [" + SafeTableName + "tblAzureRMHardWareProfileVM] ([Subscription Name] nvarchar(max),[Subscription Id] nvarchar(max),[Resource Group Name] nvarchar(max),[VM Name] nvarchar(255), [Status] nvarchar(255), [Size Name] nvarchar(255) , [Memory (MB)] nvarchar(max), [CPU Cores] nvarchar(255),[OS Size (MB)] nvarchar(255) , [Resources Size (MB)] nvarchar(max),[Data Disk Count] nvarchar(255),[Session Index] int, [Status Recorded as on] DateTime)";
                                ExecuteSQLQuery(strQuery, sqlConnection, "CheckSQLDB");
                            }
                            if (!arrtblName.Contains(ResourceTableName + "tblAzureRMNetworkProfileVM"))
                            {
                                strQuery = "Create Table [" + SafeTableName + "tblAzureRMNetworkProfileVM] ([Subscription Name] nvarchar(max),[Subscription Id] nvarchar(max),[Resource Group Name] nvarchar(max),[VM Name] nvarchar(255), [Status] nvarchar(255), [Network Interface Name] nvarchar(255),[Private IP Address] nvarchar(255), [Public IP Address] nvarchar(255),[Network Security Group] nvarchar(255),[Subnet Name] nvarchar(255),[IP Forwarding] nvarchar(255),[Mac Address] nvarchar(max),[Session Index] int, [Status Recorded as on] DateTime)";
                                ExecuteSQLQuery(strQuery, sqlConnection, "CheckSQLDB");
                            }
                            if (!arrtblName.Contains(ResourceTableName + "tblAzureRMStorageProfileVM"))
                            {
                                strQuery = "Create Table [" + SafeTableName + "tblAzureRMStorageProfileVM] ([Subscription Name] nvarchar(max), [Subscription Id] nvarchar(max),[Resource Group Name] nvarchar(max),[VM Name] nvarchar(255), [Status] nvarchar(255), [Publisher] nvarchar(max), [Offer] nvarchar(255), [sku] nvarchar(255), [Version] nvarchar(255), [OS Disk Name] nvarchar(255), [OS Creation Option] nvarchar(255),[Os Type] nvarchar(255), [OS Disk Size (GB)] nvarchar(255), [OS Caching] nvarchar(255), [OS Vhd URI] nvarchar(max), [Encryption Settings] nvarchar(max), [Disk Name] nvarchar(255) , [Creation Option] nvarchar(255) , [VHD Uri] nvarchar(max) ,[Caching] nvarchar(max), [Disk Size (GB)] nvarchar(255), [Session Index] int, [Status Recorded as on] DateTime)";
                                ExecuteSQLQuery(strQuery, sqlConnection, "CheckSQLDB");
                            }
                            if (!arrtblName.Contains(ResourceTableName + "tblAzureClassicVMDetails"))
                            {
                                strQuery = "Create Table [" + SafeTableName + "tblAzureClassicVMDetails] ([Subscription Name] nvarchar(max) , [Subscription Id] nvarchar(max), [Resource Group Name] nvarchar(max),[VM Name] nvarchar(255),[VM Type] nvarchar(255),[Status] nvarchar(255),[DNS Name] nvarchar(255),[Location] nvarchar(255),[Session Index] int, [Status Recorded as on] DateTime)";
                                ExecuteSQLQuery(strQuery, sqlConnection, "CheckSQLDB");
                            }
                            if (!arrtblName.Contains(ResourceTableName + "tblClassicVMSizeInfo"))
                            {
                                strQuery = "Create Table [" + SafeTableName + "tblClassicVMSizeInfo] ([Subscription Name] nvarchar(max), [Subscription Id] nvarchar(max), [Resource Group Name] nvarchar(max),[VM Name] nvarchar(255),[Status] nvarchar(255), [Size Name] nvarchar(255) , [Memory (MB)] nvarchar(max), [CPU Cores] nvarchar(255),[OS Size (MB)] nvarchar(255) , [Resources Size (MB)] nvarchar(max),[Data Disk Count] nvarchar(255),[Session Index] int, [Status Recorded as on] DateTime)";
                                ExecuteSQLQuery(strQuery, sqlConnection, "CheckSQLDB");
                            }
                            if (!arrtblName.Contains(ResourceTableName + "tblClassicVMNetworkInfo"))
                            {
                                strQuery = "Create Table [" + SafeTableName + "tblClassicVMNetworkInfo] ([Subscription Name] nvarchar(max), [Subscription Id] nvarchar(max), [Resource Group Name] nvarchar(max),[VM Name] nvarchar(255),[Status] nvarchar(255), [Virtual Network Name] nvarchar(255), [Virtual IP Address] nvarchar(255) , [Virtual IP Name] nvarchar(255),  [IP Address] nvarchar(max), [Subnet Name] nvarchar(255), [Network Security Group] nvarchar(255) , [EndPoint Name] nvarchar(255), [Port] nvarchar(255) , [Protocol] nvarchar(255),[Session Index] int, [Status Recorded as on] DateTime)";
                                ExecuteSQLQuery(strQuery, sqlConnection, "CheckSQLDB");
                            }
                            if (!arrtblName.Contains(ResourceTableName + "tblClassicVMStorageInfo"))
                            {
                                strQuery = "Create Table [" + SafeTableName + "tblClassicVMStorageInfo] ([Subscription Name] nvarchar(max),[Subscription Id] nvarchar(max),[Resource Group Name] nvarchar(max),[VM Name] nvarchar(255), [Status] nvarchar(255),[OS Name] nvarchar(255),[OS Host Caching] nvarchar(255),[OS IO Type] nvarchar(255),[Operating System] nvarchar(255),[Source Image Name] nvarchar(255),[Resized Size GB] nvarchar(255), [OS Storage Name] nvarchar(max),[Data Disk Name] nvarchar(255),[Data Host Caching] nvarchar(255),[Data IO Type] nvarchar(255),[LogicalDiskSizeInGB] nvarchar(255),[LogicalUnitNumber] nvarchar(255),[Data Disk Storage] nvarchar(max),[Session Index] int, [Status Recorded as on] DateTime)";
                                ExecuteSQLQuery(strQuery, sqlConnection, "CheckSQLDB");
                            }
                            break;
                        case "Anamoly Reports":
                            // These statements skip both the list check and the prefix, so the
                            // three tables are shared by every tenant and user in the database.
                            // Once they exist, each later call fails the three CREATEs inside
                            // ExecuteSQLQuery, which logs the error and returns false.
                            strQuery = "Create Table [tblSignInsFromUnknownSources] ([Tenant Name] nvarchar(max), [User ID] nvarchar(255), [User Name] nvarchar(255), [User Display Name] nvarchar(255), [Number of Sign Ins] Integer,[IP Address] nvarchar(255) , [timeOfLastSuccessfulSignIn] DateTime)";
                            ExecuteSQLQuery(strQuery, sqlConnection, "CheckSQLDB");
                            strQuery = "Create Table [tblSignInsAfterMultipleFailures] ([Tenant Name] nvarchar(max), [User ID] nvarchar(255), [User Name] nvarchar(255), [User Display Name] nvarchar(255), [Failed Attempts To SignIn] Integer,[First Successful SignIn] DateTime)";
                            ExecuteSQLQuery(strQuery, sqlConnection, "CheckSQLDB");
                            strQuery = "Create Table [SignInsFromMultipleGeographies] ([Tenant Name] nvarchar(max), [User ID] nvarchar(255), [User Name] nvarchar(255), [User Display Name] nvarchar(255), [First Signin From] nvarchar(255),[Second Signin From] nvarchar(255),[TimeOf Second SignIn] Integer, [Time Between SignIns] nvarchar(max), [Estimated Travel Hours] Integer)";
                            ExecuteSQLQuery(strQuery, sqlConnection, "CheckSQLDB");
                            break;
                        case "StorageAccounts":
                            if (!arrtblName.Contains(ResourceTableName + "tblAzureStorageDetails"))
                            {
                                // Seven storage tables as in the SQLite file. [Subscription Name]
                                // in the permissions table is nvarchar(255), while its neighbours
                                // use nvarchar(max).
                                strQuery = "Create Table [" + SafeTableName + "tblAzureStorageDetails] ([Subscription Name] nvarchar(max) , [Subscription Id] nvarchar(max), [Resource Group Name] nvarchar(255) , [Storage Name] nvarchar(max) , [Location] nvarchar(255), [Container Name] nvarchar(max), [Container Url] nvarchar(max), [Blob Name] nvarchar(max), [Blob Type] nvarchar(255), [Size] nvarchar(255) , [Last Modified] nvarchar(255),[Session Index] int, [Status Recorded as on] DateTime)";
                                ExecuteSQLQuery(strQuery, sqlConnection, "CheckSQLDB");
                            }
                            if (!arrtblName.Contains(ResourceTableName + "tblStoragePermissionsDetails"))
                            {
                                strQuery = "Create Table [" + SafeTableName + "tblStoragePermissionsDetails] ([Storage Name] nvarchar(max) , [Container Name] nvarchar(max), [Public Access] nvarchar(255), [Policy Name] nvarchar(255) , [Permissions] nvarchar(max), [Access Start Time] DateTime , [Access End Time] DateTime, [Resource Group Name] nvarchar(max), [Subscription ID] nvarchar(max), [Subscription Name] nvarchar(255), [Session Index] int, [Status Recorded as on] DateTime)";
                                ExecuteSQLQuery(strQuery, sqlConnection, "CheckSQLDB");
                            }
                            if (!arrtblName.Contains(ResourceTableName + "tblQueueStorageDetails"))
                            {
                                strQuery = "Create Table [" + SafeTableName + "tblQueueStorageDetails] ([Queue Name] nvarchar(255), [Message Text] nvarchar(max), [Message Id] nvarchar(50), [Size] int, [Dequeue Count] int, [Start Time] DateTime , [Expiry Time] DateTime, [Duration] nvarchar(255) , [Storage Name] nvarchar(255), [Resource Group] nvarchar(max), [Subscription Name] nvarchar(max), [Subscription Id] nvarchar(max),[Session Index] int, [Status Recorded as on] DateTime)";
                                ExecuteSQLQuery(strQuery, sqlConnection, "CheckSQLDB");
                            }
                            if (!arrtblName.Contains(ResourceTableName + "tblQueueStoragelist"))
                            {
                                strQuery = "Create Table [" + SafeTableName + "tblQueueStoragelist] ([Queue Name] nvarchar(255),[Queue URL] nvarchar(max),[Messages Count] int ,[Storage Name] nvarchar(255),[Resource Group] nvarchar(max), [Subscription Name] nvarchar(max), [Subscription Id] nvarchar(max), [Session Index] int, [Status Recorded as on] DateTime)";
                                ExecuteSQLQuery(strQuery, sqlConnection, "CheckSQLDB");
                            }
                            if (!arrtblName.Contains(ResourceTableName + "tblFileSharelist"))
                            {
                                strQuery = "Create Table [" + SafeTableName + "tblFileSharelist] ([Share Name] nvarchar(255),[Share URL] nvarchar(max),[Size (GB)] int ,[Directory Count] int, [File Count] int, [Storage Name] nvarchar(255),[Resource Group] nvarchar(max), [Subscription Name] nvarchar(max), [Subscription Id] nvarchar(max),[Session Index] int, [Status Recorded as on] DateTime)";
                                ExecuteSQLQuery(strQuery, sqlConnection, "CheckSQLDB");
                            }
                            if (!arrtblName.Contains(ResourceTableName + "tblFileShareDirectoryDetails"))
                            {
                                strQuery = "Create Table [" + SafeTableName + "tblFileShareDirectoryDetails] ([File Share Name] nvarchar(255),[Directory Name] nvarchar(max),[Directory URL] nvarchar(max), [Last Modified Date] DateTime, [Storage Name] nvarchar(255),[Resource Group] nvarchar(max), [Subscription Name] nvarchar(max), [Subscription Id] nvarchar(max),[Session Index] int, [Status Recorded as on] DateTime)";
                                ExecuteSQLQuery(strQuery, sqlConnection, "CheckSQLDB");
                            }
                            if (!arrtblName.Contains(ResourceTableName + "tblFileShareFileDetails"))
                            {
                                strQuery = "Create Table [" + SafeTableName + "tblFileShareFileDetails] ([File Share Name] nvarchar(255),[File Name] nvarchar(max),[File URL] nvarchar(max), [Size (MB)] float, [Content Type] nvarchar(255), [Last Modified Date] DateTime, [Storage Name] nvarchar(255),[Resource Group] nvarchar(max), [Subscription Name] nvarchar(max), [Subscription Id] nvarchar(max),[Session Index] int, [Status Recorded as on] DateTime)";
                                ExecuteSQLQuery(strQuery, sqlConnection, "CheckSQLDB");
                            }

                            break;
                        case "CloudServices":
                            if (!arrtblName.Contains(ResourceTableName + "tblAzureCloudServiceDetails"))
                            {
                                // The three cloud service tables keep the same column order as the
                                // other backends, with nvarchar(max) wherever the .ark file uses
                                // Memo.
                                strQuery = "Create Table [" + SafeTableName + "tblAzureCloudServiceDetails] ([Subscription Name] nvarchar(max) , [Subscription Id] nvarchar(max), [Resource Group Name] nvarchar(max), [Deployment Name(Slot)] nvarchar(255), [Cloud Service Name] nvarchar(max) , [Location] nvarchar(255), [Status] nvarchar(255), [Public IP Address] nvarchar(255),[Site URL] nvarchar(max),[Resverse DNS FQDN] nvarchar(255) , [Date Created] nvarchar(255),[Session Index] int, [Status Recorded as on] DateTime)";
                                ExecuteSQLQuery(strQuery, sqlConnection, "CheckSQLDB");
                            }
                            if (!arrtblName.Contains(ResourceTableName + "tblCloudRoleInstances"))
                            {
                                strQuery = "Create Table [" + SafeTableName + "tblCloudRoleInstances] ([Subscription Name] nvarchar(255),[Cloud Service Name] nvarchar(255),[Deployment Name] nvarchar(255),[Role Name] nvarchar(255), [Role Instance Name] nvarchar(255),[Role Size] nvarchar(max), [Status] nvarchar(255),[Private IP Address] nvarchar(255), [Update Domain] nvarchar(255) , [Fault Domain] nvarchar(255),[Session Index] int, [Status Recorded as on] DateTime)";
                                ExecuteSQLQuery(strQuery, sqlConnection, "CheckSQLDB");
                            }
                            if (!arrtblName.Contains(ResourceTableName + "tblCloudServiceCertificates"))
                            {
                                strQuery = "Create Table [" + SafeTableName + "tblCloudServiceCertificates] ([Subscription Name] nvarchar(max), [Cloud Service Name] nvarchar(max), [Certificate Name] nvarchar(255), [Status] nvarchar(255) , [ThumbPrint] nvarchar(max) , [Expires On] DateTime,[Session Index] int, [Status Recorded as on] DateTime)";
                                ExecuteSQLQuery(strQuery, sqlConnection, "CheckSQLDB");
                            }
                            break;
                        case "ActivityLogs":
                            if (!arrtblName.Contains(ResourceTableName + "tblAzureActivityLogs"))
                            {
                                // [Event TimeStamp] is nvarchar(255) here as well. Date filtering
                                // on it therefore compares strings unless the reader converts the
                                // values.
                                strQuery = "Create Table [" + SafeTableName + "tblAzureActivityLogs] ([Subscription Name] nvarchar(max) , [Subscription Id] nvarchar(max), [Resource Group Name] nvarchar(255),[Operation Name] nvarchar(255),[Status] nvarchar(255),[User Id] nvarchar(255),[Event Name] nvarchar(max),[Event Level] nvarchar(255),[Event TimeStamp] nvarchar(255),[Resources Name] nvarchar(max), [Resources Provider Name] nvarchar(max),[Session Index] int, [Status Recorded as on] DateTime)";
                                ExecuteSQLQuery(strQuery, sqlConnection, "CheckSQLDB");
                            }
                            break;
                        case "Networking":
                            if (!arrtblName.Contains(ResourceTableName + "tblVirtualNetworks"))
                            {
                                // [DNS Server] is nvarchar(max) in the virtual network table but
                                // nvarchar(255) in the interface table, so a long list of servers
                                // fits only in the first.
                                strQuery = "Create Table [" + SafeTableName + "tblVirtualNetworks] ([Subscription Name] nvarchar(max), [Subscription Id] nvarchar(max), [Resource Group Name] nvarchar(max), [Resource Group Location] nvarchar(255), [Resource Group ID] nvarchar(255), [Virtual Network Name] nvarchar(255), [Virtual Network Location] nvarchar(255), [Address Space] nvarchar(255), [DNS Server] nvarchar(max),[Peer Name] nvarchar(255), [Peer status] nvarchar(35), [Gateway transit] nvarchar(25), [Subnet Name] nvarchar(255), [Address range] nvarchar(255), [Network Group] nvarchar(255), [Session Index] int, [Status Recorded as on] DateTime)";
                                ExecuteSQLQuery(strQuery, sqlConnection, "CheckSQLDB");
                            }
                            if (!arrtblName.Contains(ResourceTableName + "tblNetworkInterfaces"))
                            {
                                strQuery = "Create Table [" + SafeTableName + "tblNetworkInterfaces] ([Subscription Name] nvarchar(max), [Subscription Id] nvarchar(max), [Resource Group Name] nvarchar(max), [Resource Group Location] nvarchar(255), [Resource Group ID] nvarchar(255), [Network Interface Name] nvarchar(255), [Network Interface Location] nvarchar(255), [IP Configuration name] nvarchar(255), [Public IP Address] nvarchar(255), [Private IP Address] nvarchar(255), [Assignment] nvarchar(255), [Subnet Name] nvarchar(255), [DNS Server] nvarchar(255), [Network Security Group Name] nvarchar(255), [Session Index] int, [Status Recorded as on] DateTime)";
                                ExecuteSQLQuery(strQuery, sqlConnection, "CheckSQLDB");
                            }
                            if (!arrtblName.Contains(ResourceTableName + "tblNetworkSecurityGroups"))
                            {
                                strQuery = "Create Table [" + SafeTableName + "tblNetworkSecurityGroups] ([Subscription Name] nvarchar(max), [Subscription Id] nvarchar(max), [Resource Group Name] nvarchar(max), [Resource Group Location] nvarchar(255), [Resource Group ID] nvarchar(255), [Network Security Group Name] nvarchar(255), [Network Security Group Location] nvarchar(255), [Inbound security rule] nvarchar(255), [Inbound security rule priority] nvarchar(255), [Inbound security rule Source] nvarchar(255), [Inbound security rule Source port range] nvarchar(255), [Inbound security rule Destination] nvarchar(255),[Inbound security rule Destination port range] nvarchar(255), [Inbound security rule Protocol] nvarchar(255), [Inbound security rule action] nvarchar(25), [Outbound security rule] nvarchar(255), [Outbound security rule priority] nvarchar(255), [Outbound security rule Source] nvarchar(255), [Outbound security rule Source port range] nvarchar(255), [Outbound security rule Destination] nvarchar(255),[Outbound security rule Destination port range] nvarchar(255), [Outbound security rule Protocol] nvarchar(255),  [Outbound security rule action] nvarchar(255), [Network Interface Name] nvarchar(255), [Session Index] int, [Status Recorded as on] DateTime)";
                                ExecuteSQLQuery(strQuery, sqlConnection, "CheckSQLDB");
                            }
                            if (!arrtblName.Contains(ResourceTableName + "tblVirtualNetworksClassic"))
                            {
                                strQuery = "Create Table [" + SafeTableName + "tblVirtualNetworksClassic] ([Subscription Name] nvarchar(max), [Subscription Id] nvarchar(max), [Virtual Network Name] nvarchar(255), [Virtual Network Location] nvarchar(255), [Address Space] nvarchar(255), [DNS Server Name] nvarchar(255), [DNS Server Address] nvarchar(255), [Subnet Name] nvarchar(255), [Address range] nvarchar(255), [Network Group] nvarchar(255), [Session Index] int, [Status Recorded as on] DateTime)";
                                ExecuteSQLQuery(strQuery, sqlConnection, "CheckSQLDB");
                            }
                            if (!arrtblName.Contains(ResourceTableName + "tblNetworkSecurityGroupsClassic"))
                            {
                                // The classic inbound action is nvarchar(255) here, while the
                                // grouped security group table keeps nvarchar(25) for its inbound
                                // action.
                                strQuery = "Create Table [" + SafeTableName + "tblNetworkSecurityGroupsClassic] ([Subscription Name] nvarchar(max), [Subscription Id] nvarchar(max), [Network Security Group Name] nvarchar(255),[Network Security Group location] nvarchar(255), [Inbound security rule] nvarchar(255), [Inbound security rule priority] nvarchar(255), [Inbound security rule Source] nvarchar(255), [Inbound security rule Source port range] nvarchar(255), [Inbound security rule Destination] nvarchar(255),[Inbound security rule Destination port range] nvarchar(255), [Inbound security rule Protocol] nvarchar(255), [Inbound security rule action] nvarchar(255), [Outbound security rule] nvarchar(255), [Outbound security rule priority] nvarchar(255), [Outbound security rule Source] nvarchar(255), [Outbound security rule Source port range] nvarchar(255), [Outbound security rule Destination] nvarchar(255),[Outbound security rule Destination port range] nvarchar(255), [Outbound security rule Protocol] nvarchar(255),  [Outbound security rule action] nvarchar(255), [Session Index] int, [Status Recorded as on] DateTime)";
                                ExecuteSQLQuery(strQuery, sqlConnection, "CheckSQLDB");
                            }
                            break;
                        case "AccessControlList":
                            if (!arrtblName.Contains(ResourceTableName + "tblAccessControlListResources"))
                            {
                                // Like its SQLite twin, this table has no session columns, and
                                // [Actions] is nvarchar(max) to hold long permission lists.
                                strQuery = "Create Table [" + SafeTableName + "tblAccessControlListResources] ([Resource Name] nvarchar(max), [Resource ID] nvarchar(max), [Account Name] nvarchar(255), [Account Type] nvarchar(255), [Role Assignment Name] nvarchar(255), [Actions] nvarchar(max), [Created by] nvarchar(255), [Created on] nvarchar(255), [Scope] nvarchar(255))";
                                ExecuteSQLQuery(strQuery, sqlConnection, "CheckSQLDB");
                            }
                            break;
                    }
                }
                // Runs after the switch whether or not the open succeeded, passing the out value
                // from OpenSQLConnection to the close helper.
                Common.CloseSQLConnection(sqlConnection);

            }
            catch (Exception ex)
            {

                // Only the message is logged, under the "CheckSQLDB" tag, and the caller still
                // receives true.
                Pelvera.Enterprise.Services.Logging.LogService.WriteToLog(MODULE_NAME, "CheckSQLDB", ex.Message);
            }
            return functionReturnValue;
        }


        /// <summary>
        /// Asks master whether a database with the given name exists by counting matching rows in
        /// sys.databases. It returns true only when the backend option is SQL, the master
        /// connection opens and the count is above zero; every other case, including errors,
        /// returns false. The name travels as a parameter, so it needs no quoting. A null name
        /// becomes DBNull, the comparison with NULL matches nothing, and the count is 0.
        /// </summary>
        public bool CheckSQLExistence(string SQLDBName)
        {
            SqlConnection objSQLConnection = null;
            string strQuery;
            SqlCommand cmd = null;
            int cnt = 0;
            bool functionReturnValue = false;



            try
            {
                if (Common.BackEndDatabase == Common.DatabaseOption.SQL)
                {
                    strQuery = "Select count(*) from sys.databases where name= @DBName";
                    if (Common.OpenSQLConnection("Master", out objSQLConnection, "CheckSQLExistense"))
                    {
                        cmd = new SqlCommand(strQuery, objSQLConnection);
                        cmd.Parameters.AddWithValue("@DBName", (object)SQLDBName ?? DBNull.Value);
                        // count(*) comes back from ExecuteScalar as an int, so the cast holds. The
                        // name comparison runs on the server under that column's collation, so
                        // case sensitivity is decided by SQL Server rather than by C#.
                        cnt = (int)cmd.ExecuteScalar();

                        if (cnt > 0)
                        {
                            functionReturnValue = true;
                        }
                        else
                        {
                            functionReturnValue = false;
                        }
                    }
                    // Closed inside the SQL branch on the normal path. The catch closes it again
                    // when an exception was thrown, and the finally only disposes the command.
                    Common.CloseSQLConnection(objSQLConnection);


                }
            }
            catch (Exception ex)
            {
                Pelvera.Enterprise.Services.Logging.LogService.WriteToLog(MODULE_NAME, "CheckSQLExistence", ex.Message);
                Common.CloseSQLConnection(objSQLConnection);
            }
            finally
            {
                if (cmd != null)
                {
                    cmd.Dispose();
                }
            }
            return functionReturnValue;
        }

        /// <summary>
        /// Builds the tenant-and-user table prefix used by CheckSQLDB. It removes "onmicrosoft.com"
        /// from the tenant name, removes every dot, then appends the user name unchanged. For
        /// tenant "sample.onmicrosoft.com" and user "user1", the steps give "sample.", then
        /// "sample", then "sampleuser1". It returns an empty string when the backend option is not
        /// SQL, or when an exception, such as one from a null tenant name, is caught and logged.
        /// </summary>
        public static string GetTableResName()
        {


            string strTbleName = "";
            string TbleName = "";
            try
            {
                if (Common.BackEndDatabase == Common.DatabaseOption.SQL)
                {
                    strTbleName = Common.TenantName;
                    // String.Replace is ordinal and case-sensitive, and it removes every
                    // occurrence, not just a suffix. "Sample.OnMicrosoft.com" keeps its domain
                    // text and, after the dot removal, becomes "SampleOnMicrosoftcom".
                    strTbleName = strTbleName.Replace("onmicrosoft.com", "");
                    strTbleName = strTbleName.Replace(".", "");
                    // Dots and brackets in the user name are kept. That is why CheckSQLDB doubles
                    // ']' before placing the prefix inside brackets.
                    TbleName = strTbleName + Common.TenantUserName;
                }
            }
            catch (Exception ex)
            {

                Pelvera.Enterprise.Services.Logging.LogService.WriteToLog(MODULE_NAME, "GetTableResName", ex.Message);

            }
            return TbleName;
        }

        /// <summary>
        /// Issues CREATE DATABASE on a master connection, quoting the name in brackets with every
        /// ']' doubled; a null name is treated as empty. True means the statement ran. If the
        /// master connection does not open, it returns false with Error untouched and nothing
        /// logged. An exception fills Error, is logged under "CreateDatabase" and gives false.
        /// </summary>
        public static bool CreateDatabase(string DatabaseName, ref string Error)
        {
            bool functionReturnValue = false;
            SqlConnection objSQLConnection = null;
            try
            {

                if (Common.OpenSQLConnection("Master", out objSQLConnection, "CheckSQLExistense"))
                {
                    // Guards against Common reporting success while handing back a connection that
                    // is null or not open; in that case no statement is sent and the result stays
                    // false.
                    if (objSQLConnection != null && objSQLConnection.State == ConnectionState.Open)
                    {
                        // For a name "a]b", the statement is "Create Database [a]]b]", which
                        // creates a database named "a]b". This is the same name CheckSQLExistence
                        // looks up through its parameter.
                        SqlCommand Command = new SqlCommand("Create Database [" + (DatabaseName ?? "").Replace("]", "]]") + "]", objSQLConnection);
                        Command.ExecuteNonQuery();
                        Command.Dispose();
                        functionReturnValue = true;
                    }
                }
                Common.CloseSQLConnection(objSQLConnection);
            }
            catch (Exception ex)
            {
                Error = ex.Message;
                Pelvera.Enterprise.Services.Logging.LogService.WriteToLog(MODULE_NAME, "CreateDatabase", ex.Message);
            }
            return functionReturnValue;
        }

        /// <summary>
        /// Instance twin of GetSQLDBName with the same result. The resource name does not affect
        /// it, so CheckSQLDB prepares the one shared database for every resource.
        /// </summary>
        private string SingleSQLDbName(string resourcename)
        {
            string SQLDBName = "";
            try
            {
                SQLDBName = AZURE_SQLDBNAME;

                // In MultipleDB (per-machine) mode the machine name is appended to the base database name. For
                // example, on machine PC01 the name is the base name followed by -PC01. In any
                // other mode every machine shares the base name.
                if (Common.SQLDatabaseCreated == Common.SQLDatabaseCreation.MultipleDB)
                {
                    SQLDBName = SQLDBName + "-" + System.Environment.MachineName;
                }
            }
            catch (Exception ex)
            {

                Pelvera.Enterprise.Services.Logging.LogService.WriteToLog(MODULE_NAME, "SingleSQLDbName", ex.Message);

            }
            return SQLDBName;
        }

        /// <summary>
        /// Static version for callers without an instance. It must return the same name as
        /// SingleSQLDbName, or data would be read from a different database than the one CheckSQLDB
        /// prepared. Its exceptions are logged under the "SingleSQLDbName" tag.
        /// </summary>
        public static string GetSQLDBName(string ResourceName)
        {
            string SQLDBName = "";
            try
            {
                SQLDBName = AZURE_SQLDBNAME;

                if (Common.SQLDatabaseCreated == Common.SQLDatabaseCreation.MultipleDB)
                {
                    SQLDBName = SQLDBName + "-" + System.Environment.MachineName;
                }
            }
            catch (Exception ex)
            {

                Pelvera.Enterprise.Services.Logging.LogService.WriteToLog(MODULE_NAME, "SingleSQLDbName", ex.Message);

            }
            return SQLDBName;
        }

        /// <summary>
        /// SQL Server form of the single-statement helper. It needs an open connection owned by the
        /// caller and never opens or closes one. It returns true once the statement completes, and
        /// false for a connection that is not open or for any exception, which is logged under
        /// "ExecuteSQLQuery" with the message only, not the query text.
        /// </summary>
        public static bool ExecuteSQLQuery(string query, SqlConnection objSQLConnection, string callingFunction = "")
        {
            bool functionReturnValue = false;
            try
            {
                SqlCommand cmd = new SqlCommand();
                if (objSQLConnection.State == ConnectionState.Open)
                {
                    cmd.CommandText = query;
                    cmd.Connection = objSQLConnection;
                    // With a CommandTimeout of 0, SqlCommand waits without limit instead of the
                    // default 30 seconds, so a CREATE blocked by a lock holds the caller until it
                    // clears.
                    cmd.CommandTimeout = 0;
                    cmd.ExecuteNonQuery();
                    functionReturnValue = true;
                    cmd.CommandText = "";
                }
                if (cmd != null)
                {
                    cmd.Dispose();
                }
            }
            catch (Exception ex)
            {

                Pelvera.Enterprise.Services.Logging.LogService.WriteToLog(MODULE_NAME, "ExecuteSQLQuery", ex.Message);

            }
            return functionReturnValue;
        }
        #region SQLite DataBase

        /// <summary>
        /// GetSQliteDBName
        /// </summary>
        public static string GetSQliteDBName()
        {
            // Returns the full SQLite path like GetSQLiteDB, but leaves Gstr_Path as it is. Both
            // read the same current path, tenant and user, so they agree as long as those settings
            // do not change between the two calls.
            return Product.CurrentPath("", true) + Common.TenantName + Common.TenantUserName + ".sqlite";
        }

        #endregion SQlite DataBase
        #endregion SQL Creation



    }
}
