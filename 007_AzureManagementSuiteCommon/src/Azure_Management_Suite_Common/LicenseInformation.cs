/*
 * Plain holder for licence state, shared through Product.objLicenseInformation. License.CheckEval
 * fills the type, names, customer, limit dictionary and expiry flag, and parses the two integer
 * limits from the subscriptions and records entries of LicenseLimit.
 */
using System.Collections.Generic;

namespace Azure_Management_Suite_Common
{
    public class LicenseInformation
    {
        public bool isFullVersion = false;
        public EvalTypeEnum EvalType;
        public bool isEvalPeriodStarted = false;
        public bool isEvalPeriodExpired = false;
        public string LicenseType;
        public string LicenseDescription;
        public string LicenseDisplayName;
        public string LicenseEdition;
        public string CustomerName;
        public string ValidFromDisplayName;
        public string ValidFromDate;
        public string ValidUntilDate;
        public string ValidUntilDisplayName;
        public string EvalNthDay;
        public string EvalTotalPeriod;
        public string EvalMessage;
        public string EvalDayOnMessage;
        public string EvalUrl;
        public string DecryptedEvalUrl;
        public string ModuleName;
        public string ModuelVersion;
        public Dictionary<string, string> LicenseLimit;
        public int intSubscriptionLimit;
        public int intEvalRecords;

        /// <summary>
        /// Its numeric values run from 0 for Expired to 6 for FreeLicense, so any code that stores
        /// or compares these numbers depends on this order.
        /// </summary>
        public enum EvalTypeEnum
        {
            Expired = 0,
            Eval = 1,
            Full = 2,
            NFRLicense = 3,
            MultiServer = 4,
            Consulting = 5,
            FreeLicense = 6
        }
    }
}
