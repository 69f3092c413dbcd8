/*
 * Walks every classic storage account in one subscription, lists each account's file shares, and
 * writes one SQL insert per directory or per file into the report table, depending on ReportName.
 * Credentials come from the access token and subscription ID. Account keys come from the
 * management API. The file client comes from a connection string built from the account name and
 * key. All rows go through the connection opened at the start, which the finally block disposes
 * even after cancellation or a logged exception.
 */
using System;
using System.Collections.Generic;
using System.Text;
using Microsoft.Azure;
using System.IO;
using System.Threading.Tasks;

using Microsoft.WindowsAzure.Management.Storage;
using Microsoft.WindowsAzure.Management.Storage.Models;
using Microsoft.WindowsAzure.Storage;
using Microsoft.WindowsAzure.Storage.File;
using Azure_Management_Suite_Common;

using Pelvera.Enterprise.Services.Logging;
using Microsoft.WindowsAzure.Storage.Auth;
namespace Azure_Management_Suite_Collection
{
    public partial class StorageDetails : CommonClass
    {
        /// <summary>
        /// The pair's Key is the subscription ID, used for the token credentials and as the last
        /// inserted value; its Value is the subscription name shown in progress text. Exceptions
        /// are logged, not rethrown, so the task completes normally.
        /// </summary>
        public async Task GetClassicFileShares(string accessToken, KeyValuePair<string, string> kvpSubscriptionId)
        {
            // Declared outside the try so the finally block can dispose whatever was obtained; it
            // stays null if GetObjectofDatabase throws.
            dynamic BackEndDatabaseConn = null;
            try
            {
                await DisplayStatus.AppendProgressStatus("", "Checking the database connection");
                BackEndDatabaseConn = GetObjectofDatabase(DatabaseName, "GetClassicDirectoryDetails");
                await DisplayStatus.AppendProgressStatus("", "Collecting Storage Accounts for the " + kvpSubscriptionId.Value + " Subscription");

                    try
                    {
                        SubscriptionCloudCredentials creds = new TokenCloudCredentials(kvpSubscriptionId.Key, accessToken);

                        // Create a Storage Client from the credentials.
                        StorageManagementClient storageClient = new StorageManagementClient(creds);
                        // The listing, key, share and attribute calls are all synchronous, so the
                        // method only yields at the two status awaits above.
                        StorageAccountListResponse storages = storageClient.StorageAccounts.List();
                        StorageAccountGetKeysResponse res;
                        // One builder is reused for every insert and cleared before each row.
                        StringBuilder sb = new StringBuilder();
                        string StorageName = "";
                        string primaryKey = "";

                        foreach (StorageAccount storage in storages)
                        {
                            // Cancellation is checked once per account, not per share or row;
                            // returning still runs the outer finally, which disposes the
                            // connection.
                            if (DisplayStatus.IsCanceled)
                                return;

                            // If this or any later storage call throws, the inner catch logs it
                            // and the remaining accounts are skipped.
                            res = storageClient.StorageAccounts.GetKeys(storage.Name);
                            StorageName = storage.Name;
                            string storageKey = res.PrimaryKey;



                            // The file client's endpoints come from the storage setting.
                            CloudStorageAccount csa = CloudStorageAccount.Parse(AzureSdkStandIn.Endpoints.StorageConnectionString(StorageName, storageKey));
                            CloudFileClient fileClient = csa.CreateCloudFileClient();


                            string strAppend = string.Empty;
                            // Session index and timestamp become the last two values, matching the
                            // two column names appended after Fields. SQL Server gets the
                            // timestamp re-parsed and printed as invariant ISO 8601 text, while other
                            // back ends get fixed "yyyy-MM-dd HH:mm:ss" text.
                            if (Common.BackEndDatabase == Common.DatabaseOption.SQL)
                            {
                                string generatedon = Generatedon.ToString("yyyy-MM-dd HH:mm:ss");
                                // Formatting to whole seconds and parsing back drops any
                                // fractional seconds before the ISO text is built.
                                DateTime dtGeneratedDt = Convert.ToDateTime(generatedon, System.Globalization.CultureInfo.CurrentCulture.DateTimeFormat);

                                // With SessionIndex 7 this gives ,7,'dateTtime', quotes included.
                                strAppend = "," + SessionIndex + ",'" + dtGeneratedDt.ToString("yyyy-MM-dd'T'HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture) + "'";
                            }
                            else
                            {
                                strAppend = "," + SessionIndex + ",'" + Generatedon.ToString("yyyy-MM-dd HH:mm:ss") + "'";
                            }


                            // FetchAttributes loads each share's properties, costing one extra
                            // request per share.
                            foreach (CloudFileShare fileShare in fileClient.ListShares())
                            {
                                fileShare.FetchAttributes();
                                var rootDir = fileShare.GetRootDirectoryReference();



                              // Only these two report names produce rows; any other name still
                              // lists and fetches every share but inserts nothing.
                              if (ReportName == "File Shares and Directories")
                              {
                                  List<FileShareDirectory> fileShareDirectories = new List<FileShareDirectory>();
                                  // The helper fills the list through ref, starting from the
                                  // share's root directory.
                                  ProcessDirectoryDetails(rootDir, ref fileShareDirectories);
                                  foreach (FileShareDirectory fs in fileShareDirectories)
                                  {
                                      sb.Clear();
                                      // Fields must name the columns in the order the values
                                      // follow: share, directory name, URL, last modified, storage
                                      // account, key, subscription name, subscription ID.
                                      sb.Append("Insert Into " + TableName + "(" + Fields + ",[Session Index],[Status Recorded as on]) Values (");
                                      sb.Append(ReplaceQuoteSqlite(fileShare.Name) + ",");
                                      sb.Append(ReplaceQuoteSqlite(fs.strDirectoryName) + ",");
                                      sb.Append(ReplaceQuoteSqlite(fs.strDirectoryURL) + ",");
                                      sb.Append(ReplaceQuoteSqlite(fs.LastModifiedDate.ToString("yyyy-MM-dd HH:mm:ss")) + ",");
                                      sb.Append(ReplaceQuoteSqlite(StorageName) + ",");
                                      sb.Append(ReplaceQuoteSqlite(primaryKey) + ",");
                                      sb.Append(ReplaceQuoteSqlite(kvpSubscriptionId.Value) + ",");
                                      sb.Append(ReplaceQuoteSqlite(kvpSubscriptionId.Key));
                                      string strSQL = sb.ToString();
                                      // Trimming the end lets the session index and timestamp go
                                      // in before a single closing parenthesis.
                                      strSQL = strSQL.TrimEnd(')');
                                      strSQL = strSQL + strAppend + ")";
                                      ExecuteQuery(strSQL, BackEndDatabaseConn, "GetClassicDirectoryDetails");
                                  }
                                  fileShareDirectories.Clear();
                              }
                              else if (ReportName == "File Shares and Files")
                              {
                                  List<FileDetails> fileDetails = new List<FileDetails>();
                                  ProcessFileDetails(rootDir, ref fileDetails);
                                  foreach (FileDetails fs in fileDetails)
                                  {
                                      sb.Clear();
                                      // Same layout as the directory insert, with size and content
                                      // type after the URL; the size is appended unquoted as a
                                      // number.
                                      sb.Append("Insert Into " + TableName + "(" + Fields + ",[Session Index],[Status Recorded as on]) Values (");
                                      sb.Append(ReplaceQuoteSqlite(fileShare.Name) + ",");
                                      sb.Append(ReplaceQuoteSqlite(fs.strFileName) + ",");
                                      sb.Append(ReplaceQuoteSqlite(fs.strFileURL) + ",");
                                      sb.Append(fs.iSize + ",");
                                      sb.Append(ReplaceQuoteSqlite(fs.strContentType) + ",");
                                      sb.Append(ReplaceQuoteSqlite(fs.LastModifiedDate.ToString("yyyy-MM-dd HH:mm:ss")) + ",");
                                      sb.Append(ReplaceQuoteSqlite(StorageName) + ",");
                                      sb.Append(ReplaceQuoteSqlite(primaryKey) + ",");
                                      sb.Append(ReplaceQuoteSqlite(kvpSubscriptionId.Value) + ",");
                                      sb.Append(ReplaceQuoteSqlite(kvpSubscriptionId.Key));
                                      string strSQL = sb.ToString();
                                      strSQL = strSQL.TrimEnd(')');
                                      strSQL = strSQL + strAppend + ")";
                                      ExecuteQuery(strSQL, BackEndDatabaseConn, "GetClassicDirectoryDetails");
                                  }
                                  fileDetails.Clear();

                              }
                            }

                        }
                        // Reached only when every account was processed without an exception.
                        ExecuteDisposeQuery(BackEndDatabaseConn, "GetClassicDirectoryDetails");

                    }

                    catch (Exception ex)
                    {
                        // Logs only the message, then control falls through to the outer finally.
                        LogService.WriteToLog(MODULE_NAME, "GetClassicDirectoryDetails", new string[] { ex.Message });
                    }
                }
            
            catch (Exception ex)
            {
                // Catches failures from the status calls and GetObjectofDatabase, which run before
                // the inner try.
                LogService.WriteToLog(MODULE_NAME, "GetClassicDirectoryDetails - Main", new string[] { ex.Message });
            }
            finally
            {
                // Runs on success, cancellation and failure alike.
                ExecuteDisposeQuery(BackEndDatabaseConn, "GetClassicFileShares");
            }
        }        
  }
}
