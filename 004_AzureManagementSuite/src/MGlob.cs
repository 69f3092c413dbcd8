/*
 * Saves database connection choices and tenant sign-in details to XML files by loading and
 * rewriting a DataSet. Each public entry point first writes an empty dataset when the file is
 * missing, then a private writer reads the file back. If the file yields no tables, the writer
 * builds a five-column table with one row; otherwise it edits the file's first table. The database
 * file keeps a single row that is replaced on every call, while the tenant file keeps one row per
 * user name, used as the key for insert, update and delete. Every exception is caught and logged
 * by message only, so callers get no failure signal.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Data;
using System.IO;
using Pelvera.Enterprise.Services.Logging;

namespace Azure_Management_Suite
{
    public static class mGlob
    {
        /// <summary>
        /// Passed as the first argument of every log entry written by this class.
        /// </summary>
        private const string ModuleName = "Main_mglob";

        #region Database Related Entities
        /// <summary>
        /// Function to Check and Create the Database XML with specific columns
        /// </summary>
        public static void CheckandCreateDatabaseSettings(String SettingsFileName, string Database, bool IsWindows = false, string SQLServerName = "", string SQLServerUserName = "", bool DatabaseOption = true)
        {
            // Used only to create the file; an empty dataset reads back with no tables, which
            // sends the writer into its build branch.
            DataSet dsProfile = new DataSet("DATABASEPROFILE");
            try
            {
                // An existing file is left alone here and updated in place by the writer.
                if (!File.Exists(SettingsFileName))
                {
                    dsProfile.WriteXml(SettingsFileName);
                }
                // DatabaseOption is stored as its ToString text, "True" or "False".
                CreateDatabaseXMLFile(SettingsFileName, Database, DatabaseOption.ToString(), IsWindows, SQLServerName, SQLServerUserName);

            }
            catch (Exception ex)
            {
                LogService.WriteToLog(ModuleName, "CheckandCreateDatabaseSettings", ex.Message);
            }
        }

        /// <summary>
        /// To create a Database XML file
        /// </summary>
        private static void CreateDatabaseXMLFile(string FilePath, string Database, string IsCommonDatabaseSupported, bool IsWindows = false, string SQLServerName = "", string SQLServerUsername = "")
        {
            DataSet dsProfile = new DataSet("DATABASEPROFILE");
            try
            {
                // Reading a file that cannot be found or parsed throws, which is logged and leaves
                // the file unwritten.
                dsProfile.ReadXml(FilePath);
                if (dsProfile.Tables.Count <= 0)
                {
                    // Columns added without a type default to string.
                    DataTable dtDetails = new DataTable("Database Details");
                    dtDetails.Columns.Add("DATABASE");
                    dtDetails.Columns.Add("Iswindows");
                    dtDetails.Columns.Add("SQLServerName");
                    dtDetails.Columns.Add("SQLServerUserName");
                    dtDetails.Columns.Add("IsSingleDatabaseSupported");
                    DataRow drDetails = dtDetails.NewRow();
                    drDetails[0] = Database;
                    drDetails[1] = IsWindows;
                    drDetails[2] = SQLServerName;
                    drDetails[3] = SQLServerUsername;
                    drDetails[4] = IsCommonDatabaseSupported;
                    dtDetails.Rows.Add(drDetails);
                    // The dataset has no tables on this branch, so this check always passes.
                    if (!dsProfile.Tables.Contains(dtDetails.TableName))
                    {
                        dsProfile.Tables.Add(dtDetails);
                    }
                }
                else
                {
                    // Clearing first keeps exactly one database row in the file; values are
                    // written by position, so the first table must have at least five columns in
                    // this order or the indexer throws.
                    dsProfile.Tables[0].Rows.Clear();
                    DataRow drDetails = dsProfile.Tables[0].NewRow();
                    drDetails[0] = Database;
                    drDetails[1] = IsWindows;
                    drDetails[2] = SQLServerName;
                    drDetails[3] = SQLServerUsername;
                    drDetails[4] = IsCommonDatabaseSupported;
                    dsProfile.Tables[0].Rows.Add(drDetails);
                }
                dsProfile.AcceptChanges();
                // Overwrites the whole file with the rebuilt dataset.
                dsProfile.WriteXml(FilePath);
            }
            catch (Exception ex)
            {

                LogService.WriteToLog(ModuleName, "CreateDatabaseXMLFILE", ex.Message);
            }
        }
        #endregion

        #region Tenant Settings

        /// <summary>
        /// Function to Check and Create the Tenant XML with specific columns
        /// </summary>
        public static void CheckandCreateTenantSettings(String SettingsFileName, string TenantName, string strUserName, string strClientID, string strredirectURL, string strClientSecret = "")
        {
            // As with the database file, this empty dataset only gives the writer a file to read.
            DataSet dsProfile = new DataSet("TENANTPROFILE");
            try
            {
                if (!File.Exists(SettingsFileName))
                {
                    dsProfile.WriteXml(SettingsFileName);
                }
                // strClientSecret defaults to empty, so a call without it replaces any stored
                // secret for that user with empty text.
                CreateTenantXMLFile(SettingsFileName, TenantName, strUserName, strClientID, strredirectURL, strClientSecret);
            }
            catch (Exception ex)
            {
                LogService.WriteToLog(ModuleName, "CheckandCreateTenantSettings", ex.Message);
            }
        }

        /// <summary>
        /// To create or update the Tenant XML file
        /// </summary>
        private static void CreateTenantXMLFile(string FilePath, string TenantName, string strUserName, string strClientID, string strredirectURL, string strClientSecret)
        {
            DataSet dsProfile = new DataSet("TENANTPROFILE");
            try
            {
                dsProfile.ReadXml(FilePath);
                // With no tables the file is new, so a fresh table is built with the five columns
                // in a fixed order.
                if (dsProfile.Tables.Count <= 0)
                {
                    DataTable dtDetails = new DataTable("Tenant Details");
                    dtDetails.Columns.Add("TenantName");
                    dtDetails.Columns.Add("UserName");
                    dtDetails.Columns.Add("ClientID");
                    dtDetails.Columns.Add("ReDirectURL");
                    dtDetails.Columns.Add("ClientSecret");
                    DataRow drDetails = dtDetails.NewRow();
                    drDetails[0] = TenantName;
                    drDetails[1] = strUserName;
                    drDetails[2] = strClientID;
                    drDetails[3] = strredirectURL;
                    drDetails[4] = strClientSecret;
                    dtDetails.Rows.Add(drDetails);
                    if (!dsProfile.Tables.Contains(dtDetails.TableName))
                    {
                        dsProfile.Tables.Add(dtDetails);
                    }
                }
                else
                {
                    // Keying on UserName lets Rows.Find look a row up by user; if the file holds
                    // duplicate or missing user names, setting the key throws and nothing is
                    // written.
                    dsProfile.Tables[0].PrimaryKey = new DataColumn[] { dsProfile.Tables[0].Columns["UserName"] };
                    // Adds the secret column to files that lack it, so the named assignments below
                    // do not fail.
                    if (!dsProfile.Tables[0].Columns.Contains("ClientSecret")) dsProfile.Tables[0].Columns.Add("ClientSecret");
                    // Find returns null when no row has this user name.
                    DataRow drDetails = dsProfile.Tables[0].Rows.Find(strUserName);
                    if (drDetails == null)
                    {
                        drDetails = dsProfile.Tables[0].NewRow();
                        // Positions 0 to 3 assume the file's columns are TenantName, UserName,
                        // ClientID and ReDirectURL in that order; for example, calling twice for
                        // user "a" leaves one row holding the second call's values, while user "b"
                        // adds a second row.
                        drDetails[0] = TenantName;
                        drDetails[1] = strUserName;
                        drDetails[2] = strClientID;
                        drDetails[3] = strredirectURL;
                        drDetails["ClientSecret"] = strClientSecret;
                        dsProfile.Tables[0].Rows.Add(drDetails);
                    }
                    else
                    {
                        drDetails[0] = TenantName;
                        // The key column is rewritten with the same value it was found by, so the
                        // key does not change.
                        drDetails[1] = strUserName;
                        drDetails[2] = strClientID;
                        drDetails[3] = strredirectURL;
                        drDetails["ClientSecret"] = strClientSecret;
                    }
                }
                dsProfile.AcceptChanges();
                dsProfile.WriteXml(FilePath);
            }
            catch (Exception ex)
            {

                LogService.WriteToLog(ModuleName, "CreateTenantXMLFile", ex.Message);
            }
        }

        /// <summary>
        /// Function to delete the user's entry from the Tenant XML
        /// </summary>
        public static void DeleteTenantSettingsXMLFile(String FilePath, string TenantName, string strUserName, string strClientID, string strredirectURL)
        {
            DataSet dsProfile = new DataSet("TENANTPROFILE");
            try
            {
                // A missing file throws here and is only logged.
                dsProfile.ReadXml(FilePath);
                // With no tables nothing is removed and the file is not rewritten.
                if (dsProfile.Tables.Count > 0)
                {
                    // Same UserName key as the writer uses, so deletion matches the row that
                    // writer inserted.
                    dsProfile.Tables[0].PrimaryKey = new DataColumn[] { dsProfile.Tables[0].Columns["UserName"] };

                    DataRow drDetails = dsProfile.Tables[0].Rows.Find(strUserName);
                    // An unknown user leaves the rows unchanged, but the file is still rewritten
                    // below.
                    if (drDetails != null)   
                    {

                        dsProfile.Tables[0].Rows.Remove(drDetails);
                    }
                    dsProfile.AcceptChanges();
                    dsProfile.WriteXml(FilePath);

                }

            }
            catch (Exception ex)
            {
                LogService.WriteToLog(ModuleName, "DeleteTenantSettingsXMLFile", ex.Message);
            }
        }

        #endregion
    }
}
