/*
 * Hands a report's rows to the report-service and mailer libraries by four routes: interactive
 * export, an e-mail dialog, scheduled export and scheduled e-mail. Each public method first runs
 * the licence check and turns Valuestore.AzureEvalLimit into a record limit. It then builds the
 * Report Name and Generated on header from ExportSettingsInfo and uses Common.BackEndDatabase to
 * choose between the SQLite call and the SQL Server call. The two export routes use one viewer
 * object in a fixed order: the constructor receives it by ref, the export call gets it next, and
 * EndCustomExportprocess gets it last. Every public method catches any exception and logs it under
 * DeliveryOptions, so callers never get an error back.
 */
using System;
using System.Collections.Generic;
using System.Windows;
using System.Data;
using Pelvera.ReportServices;
using Pelvera.DirectoryServices;
using System.Data.SQLite;
using Pelvera.Enterprise.Services.Logging;
using CommonProject;

namespace Azure_Management_Suite_Common
{
    /// <summary>
    /// Each method creates its own report-service or mailer object and passes everything it needs
    /// as arguments, so one instance can serve any number of reports.
    /// </summary>
    public class Deliveryoptions
    {
        // To specify Module Name used in Log Files
        private const string MODULE_NAME = "DeliveryOptions";
        private SQLiteConnection _sqlConn;
        /// <summary>
        /// This function is used to export the Report using Report Services.
        /// </summary>
        /// <param name="objExportSettingsInfo"></param>
        /// <param name="strQuery"></param>
        /// <param name="strDatabaseName"></param>
        public void ExportReportUsingReportServices(ExportSettingsInfo objExportSettingsInfo, string strQuery, string strDatabaseName)
        {
            Main objReportServicesMain = null;
            Dictionary<string, string> dctReportHeaderInfo = null;
            // Starts as null and is filled through the ref argument of the Main constructor below.
            // The same reference then goes to the export call and to EndCustomExportprocess, so
            // all three steps must use this one variable.
            object _objViewer = null;
            DataTable dtViewerInfo = new DataTable();
            string strErrorMessage = "";
            LicenseInfo objLicenseCheck = new LicenseInfo();
            long lEvalMaxSubscriptionCount;
            string strEvalMaxRecordCount = "";
            string ExportSettingsFilePath = "";


            // Any failure from here on, including a limit string that does not parse, is logged in
            // the catch below and ends the method with no export.
            try
            {
                //check for eval
                objLicenseCheck.CheckEval(false, "Azure", "1.0");

                // IsEval is set from the licence state that CheckEval leaves in gVssEvalType, so it
                // must follow that call. An evaluation copy, running or expired, is limited.
                if (Valuestore.gVssEvalType == Valuestore.VSSEvalType.VssEvalTypeEval || Valuestore.gVssEvalType == Valuestore.VSSEvalType.VSSEvalTypeExpired)
                {
                    // This writes into the caller's object, so the caller still sees the flag
                    // after this method returns, and the Main constructor below reads it.
                    objExportSettingsInfo.IsEval = true;
                }
                else
                {
                    objExportSettingsInfo.IsEval = false;
                }

                //To Show the default Header Settings
                dctReportHeaderInfo = new Dictionary<string, string>();
                // Dictionary.Add throws on a duplicate key, so each label is added only once. A
                // null ReportName is stored as a null value and raises no error.
                dctReportHeaderInfo.Add("Report Name", objExportSettingsInfo.ReportName);
                dctReportHeaderInfo.Add("Generated on", objExportSettingsInfo.ReportGenerateDate);

                // The limit string maps to a count: "Unlimited" gives -1, no value (null or "", as
                // before the licence engine reports a limit) gives 10, and any other text must
                // parse as a whole number, for example "25" gives 25.
                strEvalMaxRecordCount = Valuestore.AzureEvalLimit;
                if (strEvalMaxRecordCount == "Unlimited")
                {
                    lEvalMaxSubscriptionCount = -1;
                }
                else if (!string.IsNullOrEmpty(strEvalMaxRecordCount))
                {
                    // Text that is not a whole number, such as "ten", or that lies outside the
                    // long range throws here and goes to the catch, so nothing is exported.
                    lEvalMaxSubscriptionCount = Convert.ToInt64(strEvalMaxRecordCount);
                }
                else
                {
                    lEvalMaxSubscriptionCount = 10;
                }

                // Builds the report-service object. It receives _objViewer by ref together with
                // IsEval, the header dictionary and the limit worked out above, so all of these
                // must be set before this line.
                objReportServicesMain = new Pelvera.ReportServices.Main("Admin Report Kit for Windows Enterprise", "ARKWE", "9.0", objExportSettingsInfo.ApplicationDirectoryPath, Product.CurrentPath(Common.ERROR_LOG_FILE_NAME, true), objExportSettingsInfo.IsEval, objExportSettingsInfo.ReportName, objExportSettingsInfo.ReportGenerateDate, ref _objViewer, dctReportHeaderInfo, lEvalMaxSubscriptionCount, ref strErrorMessage, false, 10, Valuestore.gstrLicenseType, false);


                // Only the two database options are handled. For any other BackEndDatabase value
                // no data call runs, but EndCustomExportprocess is still called on the viewer.
                if (Common.BackEndDatabase == Common.DatabaseOption.SQLite)
                {
                    objReportServicesMain.ExportReportsInteractivewithSQLite(_objViewer, strDatabaseName, strQuery, false, null, "", null, null, null, false, null, "", null, false);
                }
                else if (Common.BackEndDatabase == Common.DatabaseOption.SQL)
                {
                    // Windows authentication is passed as the mode here, and the SQL user name and
                    // password from Common are passed alongside it.
                    objReportServicesMain.ExportReportsInteractivewithSQL(_objViewer, strQuery, strDatabaseName, Common.SQLServerName, mGlob.AuthenticationMode.WindowsAuthentication, Common.SQLServerUserName, Common.SQLServerUserPassword, false, null, "", null, null, null, false, null, "", null, false);
                }

                // Finishes the export on the same viewer that the constructor and the data call
                // used, so it must come after both.
                objReportServicesMain.EndCustomExportprocess(_objViewer, ExportSettingsFilePath);

            }
            catch (Exception ex)
            {
                // Only the exception message is logged, with no stack trace, and the exception is
                // not rethrown.
                LogService.WriteToLog(MODULE_NAME, "ExportReportUsingReportServices", ex.Message);
            }
        }

        /// <summary>
        /// Runs a query against a SQLite file and returns its rows in a DataTable. On any error it
        /// logs the message and still returns the table as it stands, so a caller must treat an
        /// empty table as a possible failure.
        /// </summary>
        private DataTable GetDatafromSQliteDB(String database, string query)
        {
            DataTable dt = new DataTable();
            // Example: a database of C:\data\azure.db gives Data Source
            // ='C:\data\azure.db';datetimeformat=CurrentCulture. The datetimeformat setting makes
            // the provider format and parse dates with the current culture.
            string datasource = "Data Source ='" + database + "';datetimeformat=CurrentCulture";
            try
            {
                // The using block disposes the connection even if Open or Fill throws. The query
                // text is run exactly as given, with no parameters bound, so it must be complete
                // SQL.
                using (SQLiteConnection sqlConn = new SQLiteConnection(datasource))
                {
                    sqlConn.Open();
                    SQLiteCommand cmd = new SQLiteCommand(sqlConn);
                    cmd.CommandText = query;

                    using (SQLiteDataAdapter sda = new SQLiteDataAdapter(cmd))
                    {
                        // Fill adds the result rows and their columns to the table created above,
                        // which is the object this method returns.
                        sda.Fill(dt);
                    }

                    // Leaving the using block would also close the connection, so this explicit
                    // Close only makes it happen a little sooner.
                    sqlConn.Close();
                }
            }
            catch (Exception ex)
            {
                LogService.WriteToLog(MODULE_NAME, "GetDatafromSQliteDB", ex.Message);
            }

            return dt;
        }


        // For E-mail Report Viewer.
        public void EmailReportViewerDataExport(ExportSettingsInfo objExportSettingsInfo, String strDBFullPath)
        {
            Mailer objMailer = null;
            string SmtpServerName = "";
            string sFromAddress = "";
            int MaximumRecord;
            string strMaximumRecord = "";
            LicenseInfo objLicenseCheck = new LicenseInfo();

            try
            {
                objLicenseCheck.CheckEval(false, "Azure", "1.0");

                // Fills SmtpServerName and sFromAddress from the stored settings by ref. Both
                // start as empty strings, and the mailer constructor then receives these same
                // variables by ref.
                Common.GetPreviousSettings(ref SmtpServerName, ref sFromAddress);
                strMaximumRecord = Valuestore.AzureEvalLimit;

                if (strMaximumRecord == "Unlimited")
                {
                    MaximumRecord = -1;
                }
                else if (!string.IsNullOrEmpty(strMaximumRecord))
                {
                    // Unlike the export routes, the mailer takes an int. A limit above
                    // Int32.MaxValue, for example "3000000000", throws OverflowException here, and
                    // the method only logs it.
                    MaximumRecord = Convert.ToInt32(strMaximumRecord);
                }
                else
                {
                    MaximumRecord = 10;
                }

                // Files for this route go under the Azure\Export path given by
                // Product.CurrentPath, whereas the scheduled e-mail route uses Export. The headers
                // are added after the mailer is built, in the same order as the export routes use.
                objMailer = new Pelvera.DirectoryServices.Mailer("Admin Report Kit for Windows Enterprise", "ARKWE", "9.0", objExportSettingsInfo.ReportName, CommonProject.Product.CurrentPath("Azure\\Export", true), CommonProject.Product.CurrentPath(Common.ERROR_LOG_FILE_NAME, true), true, MaximumRecord, ref SmtpServerName, ref sFromAddress);
                objMailer.AddReportHeader("Report Name", objExportSettingsInfo.ReportName);
                objMailer.AddReportHeader("Generated on", objExportSettingsInfo.ReportGenerateDate);

                if (Common.BackEndDatabase == Common.DatabaseOption.SQLite)
                {
                    // The query list in SQLQueryListExpEmail goes through MakeQueryForMultiple
                    // before it is passed on, and strDBFullPath is passed as the SQLite database
                    // file.
                    objMailer.ShowEmailDialogForSQLite(objMailer.MakeQueryForMultiple(objExportSettingsInfo.SQLQueryListExpEmail), strDBFullPath, false, null, "", null, null, null, false, null, "", "", Valuestore.gstrLicenseType);
                }
                else if (Common.BackEndDatabase == Common.DatabaseOption.SQL)
                {
                    // On SQL Server the same combined query is used with Windows authentication,
                    // and strDBFullPath is passed together with the server name and credentials
                    // from Common. For any other BackEndDatabase value no dialog is shown.
                    objMailer.ShowEmailDialog(objMailer.MakeQueryForMultiple(objExportSettingsInfo.SQLQueryListExpEmail), mGlob.AuthenticationMode.WindowsAuthentication, strDBFullPath, Common.SQLServerName, Common.SQLServerUserName, Common.SQLServerUserPassword, false, null, "", null, null, null, false, null, "", "", Valuestore.gstrLicenseType);
                }
            }
            catch (Exception ex)
            {
                LogService.WriteToLog(MODULE_NAME, "EmailReportViewerDataExport", ex.Message);
            }

        }

        /// <summary>
        /// This function is used to export the Report in schedule.
        /// </summary>
        /// <param name="objExportSettingsInfo"></param>
        /// <param name="strQuery"></param>
        /// <param name="strDatabaseName"></param>
        /// <param name="strReportformat"></param>
        public void ExportReportinScheduleUsingReportServices(ExportSettingsInfo objExportSettingsInfo, string strQuery, string strDatabaseName, string strReportformat)
        {
            DataTable dtViewerInfo = new DataTable();
            ScheduleExporter objScheduleExporter = null;
            Dictionary<string, string> dctReportHeaderInfo = null;
            object _objViewer = null;
            long lMaximumEvalRecordCount;
            string strMaximumRecord = "";
            string ExportSettingsFilePath = "";

            LicenseInfo objLicenseCheck = new LicenseInfo();

            try
            {
                //check for eval
                objLicenseCheck.CheckEval(false, "Azure", "1.0");

                //To Show the default Header Settings
                dctReportHeaderInfo = new Dictionary<string, string>();
                dctReportHeaderInfo.Add("Report Name", objExportSettingsInfo.ReportName);
                dctReportHeaderInfo.Add("Generated on", objExportSettingsInfo.ReportGenerateDate);

                // The same limit mapping applies: "Unlimited" gives -1, null or "" gives 10,
                // otherwise the parsed number.
                strMaximumRecord = Valuestore.AzureEvalLimit;
                if (strMaximumRecord == "Unlimited")
                {
                    lMaximumEvalRecordCount = -1;
                }
                else if (!string.IsNullOrEmpty(strMaximumRecord))
                {
                    lMaximumEvalRecordCount = Convert.ToInt64(strMaximumRecord);
                }
                else
                {
                    lMaximumEvalRecordCount = 10;
                }

                // The report format comes from the caller's strReportformat. On this route IsEval
                // is neither set nor read.
                objScheduleExporter = new ScheduleExporter("Admin Report Kit for Windows Enterprise", "ARKWE", "9.0", objExportSettingsInfo.ApplicationDirectoryPath, CommonProject.Product.CurrentPath(Common.ERROR_LOG_FILE_NAME, true), true, objExportSettingsInfo.ReportName, objExportSettingsInfo.ReportGenerateDate, strReportformat, ref _objViewer, dctReportHeaderInfo, lMaximumEvalRecordCount, 0, Valuestore.gstrLicenseType);

                // As in the interactive export, any other BackEndDatabase value skips the data
                // call but still reaches EndCustomExportprocess.
                if (Common.BackEndDatabase == Common.DatabaseOption.SQLite)
                {
                    objScheduleExporter.ScheduleReportExportSQLite(_objViewer, strDatabaseName, strQuery, false, null, "", null, null, null, false, null, "", false);
                }
                else if (Common.BackEndDatabase == Common.DatabaseOption.SQL)
                {
                    objScheduleExporter.ScheduleReportExportSQL(_objViewer, strQuery, strDatabaseName, Common.SQLServerName, mGlob.AuthenticationMode.WindowsAuthentication, Common.SQLServerUserName, Common.SQLServerUserPassword, false, null, "", null, null, null, false, null, "", false);
                }

                objScheduleExporter.EndCustomExportprocess(_objViewer, ExportSettingsFilePath);

            }
            catch (Exception ex)
            {
                // Entries from this method are logged as
                // ExportReportInScheduleUsingReportServices, with a capital I, which differs in
                // case from the method's own name.
                LogService.WriteToLog(MODULE_NAME, "ExportReportInScheduleUsingReportServices", ex.Message);
            }
        }

        /// <summary>
        /// This function is used to email the report scheduler.
        /// </summary>
        /// <param name="objExportSettingsInfo"></param>
        /// <param name="strDBFullPath"></param>
        /// <param name="ToAddress"></param>
        /// <param name="mailSubject"></param>
        /// <param name="mailBody"></param>
        /// <param name="SMTPServerName"></param>
        /// <param name="FromAddress"></param>
        /// <param name="strExportformat"></param>
        /// <param name="blnIsZip"></param>
        public void EmailReportScheduleViewerDataExport(ExportSettingsInfo objExportSettingsInfo, String strDBFullPath, string ToAddress, string mailSubject, string mailBody, string SMTPServerName, string FromAddress, string strExportformat, bool blnIsZip)
        {
            Mailer objMailer = null;
            string strError = "";
            int intMaximumRecord;
            string strMaximumRecord = "";
            LicenseInfo objLicenseCheck = new LicenseInfo();

            try
            {
                //check for eval.
                objLicenseCheck.CheckEval(false, "Azure", "1.0");

                // A null or empty limit gives 10 records, and "Unlimited" gives -1.
                strMaximumRecord = Valuestore.AzureEvalLimit;

                if (strMaximumRecord == "Unlimited")
                {
                    intMaximumRecord = -1;
                }
                else if (!string.IsNullOrEmpty(strMaximumRecord))
                {
                    intMaximumRecord = Convert.ToInt32(strMaximumRecord);
                }
                else
                {
                    intMaximumRecord = 10;
                }

                // SMTPServerName and FromAddress are passed by ref, but they are this method's own
                // value parameters, so any change the mailer makes never reaches the caller.
                objMailer = new Pelvera.DirectoryServices.Mailer("Admin Report Kit for Windows Enterprise", "ARKWE", "9.0", objExportSettingsInfo.ReportName, CommonProject.Product.CurrentPath("Export", true), CommonProject.Product.CurrentPath(Common.ERROR_LOG_FILE_NAME, true), true, intMaximumRecord, ref SMTPServerName, ref FromAddress);
                objMailer.AddReportHeader("Report Name", objExportSettingsInfo.ReportName);
                objMailer.AddReportHeader("Generated on", objExportSettingsInfo.ReportGenerateDate);

                if (Common.BackEndDatabase == Common.DatabaseOption.SQLite)
                {
                    // Sends the mail without a dialog, using the caller's recipient, subject,
                    // body, format and zip flag. strError is passed by ref to this call.
                    objMailer.SendMailInScheduleModeUsingSQLite(ToAddress, mailSubject, mailBody, strExportformat, blnIsZip, objMailer.MakeQueryForMultiple(objExportSettingsInfo.SQLQueryListExpEmail), strDBFullPath, ref strError, false, null, "", null, null, null, false, null, "", "", null, Valuestore.gstrLicenseType);
                }
                else if (Common.BackEndDatabase == Common.DatabaseOption.SQL)
                {
                    // Same send as the SQLite branch, but against SQL Server with Windows
                    // authentication and the server details from Common. For any other
                    // BackEndDatabase value nothing is sent.
                    objMailer.SendMailInScheduleMode(ToAddress, mailSubject, mailBody, strExportformat, blnIsZip, objMailer.MakeQueryForMultiple(objExportSettingsInfo.SQLQueryListExpEmail), mGlob.AuthenticationMode.WindowsAuthentication, strDBFullPath, Common.SQLServerName, Common.SQLServerUserName, Common.SQLServerUserPassword, ref strError, false, null, "", null, null, null, false, null, "", "", Valuestore.gstrLicenseType);
                }
            }
            catch (Exception ex)
            {
                // Log entries from this method carry the label EmailReportScheduleViewer rather
                // than the full method name.
                LogService.WriteToLog(MODULE_NAME, "EmailReportScheduleViewer", ex.Message);
            }

        }
    }
}
