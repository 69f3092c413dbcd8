/*
 * Carries one report's delivery settings into the Deliveryoptions methods. Those methods read
 * ReportName, ReportGenerateDate, ApplicationDirectoryPath and SQLQueryListExpEmail, and the
 * interactive export writes IsEval back into the object.
 */
using System.Collections.Generic;

namespace Azure_Management_Suite_Common
{
    public class ExportSettingsInfo
    {
        public int EvalRecordInfo { get; set; }
        public string ReportName { get; set; }
        public string ApplicationDirectoryPath { get; set; }
        public bool IsEval { get; set; }
        public int MaxEvalRecordCount { get; set; }
        public string ExportFormat { get; set; }
        public string ReportGenerateDate { get; set; }
        public string DomainName { get; set; }
        public string ServerName { get; set; }
        public string XLSVersion { get; set; }


        public List<string> SQLQueryList { get; set; }
        public bool IsSQLExportSupported { get; set; }
        public List<string> SQLQueryListExpEmail { get; set; }

        public string SourceName { get; set; }
    }
}
