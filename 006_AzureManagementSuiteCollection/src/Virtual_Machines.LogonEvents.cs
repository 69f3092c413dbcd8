/*
 * Reads Azure virtual machine state and turns stored event-log table rows into per-account logon
 * and logoff lists for this partial class. GetVMstatus builds an instance-view URL,
 * AzureRestApiCall fetches and parses the JSON with a bearer token, and ConvertJsonToString picks
 * a displayStatus out of it. The two GetStartAndEnd methods walk table entities, send event id
 * 4624 rows through IsUserLogon and 4634 rows through IsUserLogoff to read the raw XML, then pass
 * both lists to GetLatestStartEndTime. Most methods log exceptions through LogService and return
 * an empty string, null or false-free default instead of throwing.
 */
using Microsoft.Azure.Management.Compute;
using Microsoft.Azure.Management.Compute.Models;
using Microsoft.Azure.Management.Network;
using Microsoft.Azure.Management.Network.Models;
using Microsoft.Azure.Management.Resources.Models;
using Microsoft.Azure.Management.Storage;
using Microsoft.Azure.Management.Storage.Models;
using Microsoft.WindowsAzure.Storage;
using Microsoft.WindowsAzure.Storage.Auth;
using Microsoft.WindowsAzure.Storage.Table;
using Microsoft.WindowsAzure.Storage.Table.Protocol;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;
using System;
using System.Collections.Generic;
using System.Data;
using System.Data.SQLite;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Net;
using System.Net.Http;
using System.Net.Http.Headers;
using System.Xml;
using Pelvera.Enterprise.Services.Logging;
using Azure_Management_Suite_Common;
using static Azure_Management_Suite_Common.Common;

namespace Azure_Management_Suite_Collection
{
    public partial class Virtual_Machines : CommonClass
    {
        /// <summary>
        /// Returns the display status taken from the VM's instance view, or an empty string when
        /// the call, the parse or the lookup fails at any step.
        /// </summary>
        internal string GetVMstatus(string subscriptionId, string resourcegroup, string vmname, string accessToken)
        {
            string vmState = "";
            JObject resultJson = null;
            string url = "";
            try
            {
                // Only the resource group is lowercased; the subscription id and VM name go into
                // the path exactly as passed in.
                url = string.Format("https://management.azure.com//subscriptions/{0}/resourceGroups/{1}/providers/Microsoft.Compute/virtualMachines/{2}/InstanceView?api-version=2016-03-30", subscriptionId, resourcegroup.ToLower(), vmname);
                resultJson = AzureRestApiCall(url, accessToken);
                // AzureRestApiCall returns null on failure, and ConvertJsonToString then logs its
                // own error and yields an empty string, so vmState stays empty.
                vmState = ConvertJsonToString(resultJson, "statuses");
            }
            catch (Exception ex)
            {
                // Reached only by exceptions thrown while building the URL, since both helpers
                // catch and log their own errors.
                LogService.WriteToLog(MODULE_NAME, nameof(GetVMstatus), ex.Message);
            }
            finally
            {
                resultJson = null;
            }
            return vmState;
        }

        /// <summary>
        /// Sends a GET with the bearer token and parses the whole response body as a JSON object;
        /// it returns null when the request, the read or the parse fails.
        /// </summary>
        private JObject AzureRestApiCall(string url, string accessToken)
        {
            string jsonString = null;
            jsonString = "";
            JObject jsonobject = null;
            try
            {
                //// Create the request     
                Uri uri = AzureSdkStandIn.Endpoints.Resolve(string.Format(url));
                WebRequest request = WebRequest.Create(uri) as HttpWebRequest;
                // The token is sent with a "Bearer " prefix, so accessToken must be the raw token
                // without that prefix.
                request.Headers.Add(HttpRequestHeader.Authorization, "Bearer " + accessToken);
                request.Headers.Add("x-ms-version", "2013-08-01");

                request.ContentType = "application/xml";
                request.Method = "GET";

                //// Gets the response
                HttpWebResponse response = null;

                // The request failure is logged here with the resolved URI, separately from the
                // outer catch, which logs the original url string.
                try
                {
                    response = request.GetResponse() as HttpWebResponse;
                }
                catch (Exception ex)
                {
                    LogService.WriteToLog(MODULE_NAME, "AzureRestApiCall-HttpWebResponse", "Error from : " + uri + ": " + ex.Message);
                }

                // The reader owns the response stream and disposing it in the finally block also
                // closes that stream.
                StreamReader reader = new StreamReader(response.GetResponseStream());
                try
                {
                    jsonString = reader.ReadToEnd();

                    // JObject.Parse throws when the body is not a JSON object (for example a
                    // top-level array), and that error falls to the outer catch, leaving
                    // jsonobject null.
                    jsonobject = JObject.Parse(jsonString);
                }
                finally
                {
                    if (reader != null)
                    {
                        reader.Dispose();
                    }
                }
            }
            catch (Exception ex)
            {
                LogService.WriteToLog(MODULE_NAME, nameof(AzureRestApiCall), "Error from : " + url + ": " + ex.Message);
            }

            return jsonobject;
        }

        /// <summary>
        /// Reads the displayStatus of the second element of the array stored under root; a null
        /// object, a missing key, a non-array value or an array with fewer than two entries is
        /// logged and gives an empty string.
        /// </summary>
        private string ConvertJsonToString(JObject jsonobject, string root)
        {
            string vmStatus = "";
            try
            {
                var container = (JArray)jsonobject[root];
                var subElement = container[1]; //displayStatus is at position 1
                vmStatus = subElement["displayStatus"].ToString();
            }
            catch (Exception ex)
            {
                LogService.WriteToLog(MODULE_NAME, nameof(ConvertJsonToString), ex.Message);
            }
            return vmStatus;
        }

        /// <summary>
        /// Splits the entities into logon and logoff ResultInfo lists, keeping logon times in the
        /// stored timestamp's own form (no local-time conversion), and passes both lists on
        /// together.
        /// </summary>
        private void GetStartAndEndLogonEvents(List<DynamicTableEntity> strGEN_EVENTID_TableList, string clientId)
        {
            List<ResultInfo> lstLogonEvents = new List<ResultInfo>();
            List<ResultInfo> lstLogoffEvents = new List<ResultInfo>();
            string strAccountName;
            KeyValuePair<string, EntityProperty> eventTimeStamp;
            try
            {
                // Any exception inside this loop ends the whole method in the catch below, so the
                // remaining entities are skipped and GetLatestStartEndTime is not called.
                foreach (DynamicTableEntity entity in strGEN_EVENTID_TableList)
                {
                    IDictionary<string, EntityProperty> properties = entity.Properties;
                    KeyValuePair<string, EntityProperty> pair = properties.FirstOrDefault<KeyValuePair<string, EntityProperty>>(s => s.Key == "EventId");
                    // A present EventId property without an Int32 value converts to 0, which
                    // matches neither branch, so that row is skipped.
                    int intEventId = Convert.ToInt32(pair.Value.Int32Value);
                    if (intEventId == 4624)
                    {
                        pair = properties.FirstOrDefault<KeyValuePair<string, EntityProperty>>(s => s.Key == "RawXml");
                        string strRawEvent = pair.Value.StringValue;
                        // Only rows that IsUserLogon accepts reach the duplicate check; rows it
                        // rejects are dropped without a log entry.
                        if (IsUserLogon(strRawEvent, clientId, out strAccountName))
                        {
                            eventTimeStamp = properties.FirstOrDefault<KeyValuePair<string, EntityProperty>>(s => s.Key == "TIMESTAMP");
                            // Duplicate check: a logon is skipped when the same account already
                            // has an entry at the same second. The candidate time is compared in
                            // the same form as the stored dtTime, without local-time conversion.
                            bool blnExists = lstLogonEvents.Exists(s => s.Accountname == strAccountName && DateTime.Parse(s.dtTime) == DateTime.Parse(eventTimeStamp.Value.DateTime.Value.ToString("yyyy-MM-dd HH:mm:ss")));
                            if (!blnExists)
                            {
                                // For SQLite the time string is parsed back with the current
                                // culture and formatted again in the same pattern, so both
                                // branches store dtTime as "yyyy-MM-dd HH:mm:ss".
                                if (BackEndDatabase == DatabaseOption.SQLite)
                                {
                                    string strdt = eventTimeStamp.Value.DateTime.Value.ToString("yyyy-MM-dd HH:mm:ss");
                                    DateTime tmpTimeStamp = DateTime.Parse(strdt, CultureInfo.CurrentCulture);
                                    lstLogonEvents.Add(new ResultInfo
                                    {
                                        PartitionKey = entity.PartitionKey,
                                        RowKey = entity.RowKey,
                                        timeStamp = entity.Timestamp,
                                        Accountname = strAccountName,
                                        dtTime = tmpTimeStamp.ToString("yyyy-MM-dd HH:mm:ss")
                                    });
                                }
                                else
                                {
                                    // Other back ends store the timestamp formatted directly, with
                                    // no parse round trip.
                                    lstLogonEvents.Add(new ResultInfo
                                    {
                                        PartitionKey = entity.PartitionKey,
                                        RowKey = entity.RowKey,
                                        timeStamp = entity.Timestamp,
                                        Accountname = strAccountName,
                                        dtTime = eventTimeStamp.Value.DateTime.Value.ToString("yyyy-MM-dd HH:mm:ss")
                                    });
                                }
                            }
                        }
                    }
                    else if (intEventId == 4634)
                    {
                        // Logoff rows have no account filter and no duplicate check, so every 4634
                        // row adds an entry, even when the account name comes back empty.
                        pair = properties.FirstOrDefault<KeyValuePair<string, EntityProperty>>(s => s.Key == "RawXml");
                        string strRawEvent = pair.Value.StringValue;
                        IsUserLogoff(strRawEvent, clientId, out strAccountName);
                        eventTimeStamp = properties.FirstOrDefault<KeyValuePair<string, EntityProperty>>(s => s.Key == "TIMESTAMP");
                        if (BackEndDatabase == DatabaseOption.SQLite)
                        {
                            string strdt = eventTimeStamp.Value.DateTime.Value.ToString("yyyy-MM-dd HH:mm:ss");
                            DateTime tmpTimeStamp = DateTime.Parse(strdt, CultureInfo.CurrentCulture);
                            lstLogoffEvents.Add(new ResultInfo
                            {
                                PartitionKey = entity.PartitionKey,
                                RowKey = entity.RowKey,
                                timeStamp = entity.Timestamp,
                                Accountname = strAccountName,
                                dtTime = tmpTimeStamp.ToString("yyyy-MM-dd HH:mm:ss")
                            });
                        }
                        else
                        {
                            lstLogoffEvents.Add(new ResultInfo
                            {
                                PartitionKey = entity.PartitionKey,
                                RowKey = entity.RowKey,
                                timeStamp = entity.Timestamp,
                                Accountname = strAccountName,
                                dtTime = eventTimeStamp.Value.DateTime.Value.ToString("yyyy-MM-dd HH:mm:ss")
                            });
                        }
                    }
                }
                // Logons and logoffs are handed over as two separate lists, each in the order the
                // entities were read.
                GetLatestStartEndTime(lstLogonEvents, lstLogoffEvents);
            }
            catch (Exception ex)
            {
                LogService.WriteToLog(MODULE_NAME, "GetStartandEndLoggonEvents", ex.Message);
            }
        }

        /// <summary>
        /// Same split as GetStartAndEndLogonEvents, but every timestamp is converted with
        /// ToLocalTime before formatting, and the SQLite/other back-end distinction is not made.
        /// </summary>
        private void GetStartAndEndLogonForEvents(List<DynamicTableEntity> strGEN_EVENTID_TableList, string clientId)
        {
            List<ResultInfo> lstLogonEvents = new List<ResultInfo>();
            List<ResultInfo> lstLogoffEvents = new List<ResultInfo>();
            string strAccountName;
            KeyValuePair<string, EntityProperty> eventTimeStamp;
            try
            {
                foreach (DynamicTableEntity entity in strGEN_EVENTID_TableList)
                {
                    IDictionary<string, EntityProperty> properties = entity.Properties;
                    KeyValuePair<string, EntityProperty> pair = properties.FirstOrDefault<KeyValuePair<string, EntityProperty>>(s => s.Key == "EventId");
                    int intEventId = Convert.ToInt32(pair.Value.Int32Value);
                    if (intEventId == 4624)
                    {
                        pair = properties.FirstOrDefault<KeyValuePair<string, EntityProperty>>(s => s.Key == "RawXml");
                        string strRawEvent = pair.Value.StringValue;
                        if (IsUserLogon(strRawEvent, clientId, out strAccountName))
                        {
                            eventTimeStamp = properties.FirstOrDefault<KeyValuePair<string, EntityProperty>>(s => s.Key == "TIMESTAMP");
                            // Both sides of this comparison use the local-time string, so the
                            // duplicate check matches the dtTime values written below.
                            bool blnExists = lstLogonEvents.Exists(s => s.Accountname == strAccountName && DateTime.Parse(s.dtTime) == DateTime.Parse(eventTimeStamp.Value.DateTime.Value.ToLocalTime().ToString("yyyy-MM-dd HH:mm:ss")));
                            if (!blnExists)
                            {
                                lstLogonEvents.Add(new ResultInfo
                                {
                                    PartitionKey = entity.PartitionKey,
                                    RowKey = entity.RowKey,
                                    timeStamp = entity.Timestamp,
                                    Accountname = strAccountName,
                                    dtTime = eventTimeStamp.Value.DateTime.Value.ToLocalTime().ToString("yyyy-MM-dd HH:mm:ss")
                                });
                            }
                        }
                    }
                    else if (intEventId == 4634)
                    {
                        pair = properties.FirstOrDefault<KeyValuePair<string, EntityProperty>>(s => s.Key == "RawXml");
                        string strRawEvent = pair.Value.StringValue;
                        IsUserLogoff(strRawEvent, clientId, out strAccountName);
                        eventTimeStamp = properties.FirstOrDefault<KeyValuePair<string, EntityProperty>>(s => s.Key == "TIMESTAMP");
                        // As in the other method, each logoff row is added unfiltered, here with
                        // its local-time timestamp.
                        lstLogoffEvents.Add(new ResultInfo
                        {
                            PartitionKey = entity.PartitionKey,
                            RowKey = entity.RowKey,
                            timeStamp = entity.Timestamp,
                            Accountname = strAccountName,
                            dtTime = eventTimeStamp.Value.DateTime.Value.ToLocalTime().ToString("yyyy-MM-dd HH:mm:ss")
                        });
                    }
                }
                GetLatestStartEndTime(lstLogonEvents, lstLogoffEvents);
            }
            catch (Exception ex)
            {
                LogService.WriteToLog(MODULE_NAME, "GetStarandEndLogonForEvents", ex.Message);
            }
        }

        /// <summary>
        /// Returns false when any EventData block's second child contains '$'; otherwise the
        /// account name is taken from the sixth child. clientId is not read here.
        /// </summary>
        private bool IsUserLogon(string BootRawEvent, string clientId, out string strAccountName)
        {
            // Starting at true means a document with no EventData element, or one that fails to
            // load, still counts as a logon with an empty account name.
            bool retVal = true;
            XmlDataDocument xmldata = new XmlDataDocument();
            strAccountName = "";
            XmlReader xmlR = null;
            try
            {
                StringReader stringRead = new StringReader(BootRawEvent);
                xmlR = XmlReader.Create(stringRead);
                xmldata.Load(xmlR);

                XmlNodeList xmlnode = xmldata.GetElementsByTagName("EventData");
                // With several EventData elements, one '$' value makes the result false for good,
                // while strAccountName keeps the value from the last block that had no '$'.
                for (int i = 0; i <= xmlnode.Count - 1; i++)
                {
                    string strUserName = xmlnode[i].ChildNodes.Item(1).InnerText.Trim();
                    if (strUserName.Contains('$'))
                    {
                        retVal = false;
                    }
                    else
                    {
                        strAccountName = xmlnode[i].ChildNodes.Item(5).InnerText.Trim();
                    }
                }
            }
            catch (Exception ex)
            {
                LogService.WriteToLog(MODULE_NAME, nameof(IsUserLogon), ex.Message);
            }
            finally
            {
                xmlR.Close();
                xmlR.Dispose();
            }
            return retVal;
        }

        /// <summary>
        /// Extracts the account name from the second child of each EventData element; clientId is
        /// not read, and a load or parse failure leaves the name empty.
        /// </summary>
        private void IsUserLogoff(string BootRawEvent, string clientId, out string strAccountName)
        {
            XmlDataDocument xmldata = new XmlDataDocument();
            strAccountName = "";
            XmlReader xmlR = null;
            try
            {
                StringReader stringRead = new StringReader(BootRawEvent);
                xmlR = XmlReader.Create(stringRead);
                xmldata.Load(xmlR);

                XmlNodeList xmlnode = xmldata.GetElementsByTagName("EventData");
                for (int i = 0; i <= xmlnode.Count - 1; i++)
                {
                    // Each pass overwrites the name, so the last EventData element decides the
                    // result.
                    strAccountName = xmlnode[i].ChildNodes.Item(1).InnerText.Trim();
                }
            }
            catch (Exception ex)
            {
                LogService.WriteToLog(MODULE_NAME, nameof(IsUserLogoff), ex.Message);
            }
            finally
            {
                xmlR.Close();
                xmlR.Dispose();
            }
        }

        /// <summary>
        /// Returns the boot diagnostics storage URI of the VM, or an empty string when boot
        /// diagnostics are not set.
        /// </summary>
        private string GetStorageName(VirtualMachine vm)
        {
            string strStorageName = "";
            try
            {
                // A VM without a DiagnosticsProfile throws here; the exception is logged and the
                // empty string is returned.
                BootDiagnostics bootDiagnostics = vm.DiagnosticsProfile.BootDiagnostics;
                if (bootDiagnostics != null)
                {
                    strStorageName = bootDiagnostics.StorageUri;
                }
            }
            catch (Exception ex)
            {
                LogService.WriteToLog(MODULE_NAME, nameof(GetStorageName), ex.Message);
            }
            return strStorageName;
        }

        /// <summary>
        /// Defines the eight report columns, all strings except "Time Stamp", which holds a
        /// DateTimeOffset; calling this twice on the same table throws, since DataTable refuses
        /// duplicate column names.
        /// </summary>
        private void AddMachineAccountColumns(DataTable dtMachineAccount)
        {
            dtMachineAccount.Columns.Add("Account Name", typeof(string));
            dtMachineAccount.Columns.Add("Account Type", typeof(string));
            dtMachineAccount.Columns.Add("Log on Time", typeof(string));
            dtMachineAccount.Columns.Add("Log off Time", typeof(string));
            dtMachineAccount.Columns.Add("Duration", typeof(string));
            dtMachineAccount.Columns.Add("Partition Key", typeof(string));
            dtMachineAccount.Columns.Add("Row Key", typeof(string));
            dtMachineAccount.Columns.Add("Time Stamp", typeof(DateTimeOffset));
        }
    }
}
