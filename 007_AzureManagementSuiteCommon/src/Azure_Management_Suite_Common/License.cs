/*
 * Refreshes the shared licence details in Product.objLicenseInformation. CheckEval replaces that
 * object with a new one before anything can fail. It then drives _LicenseManager through a fixed
 * sequence of calls that take the error-log path, product strings and
 * Product.CommonApplicationDataFolder, and copies the licence type, names, customer, limits and
 * expiry flag back. Any exception is logged, and every field not yet copied keeps its default
 * value.
 */
using System;
using Pelvera.Enterprise.Services.Logging;
using _LicenseManager = __nd516e8a2a468459ad2126239.__n7f6da546940e236f99d92d95;

namespace Azure_Management_Suite_Common
{
    public static class License
    {
        public static void CheckEval()
        {
            Product.objLicenseInformation = new LicenseInformation();
            _LicenseManager objLicenseManager = null;
            bool blnEntDetails = false;
            try
            {
                objLicenseManager = new _LicenseManager();
                objLicenseManager.__nedae0eed7dcbe41a548ef461(Product.CurrentPath("ARKWEAzureErrorLog", true));
                objLicenseManager.__n0286482454c0813bfd5263ee("ARKWE\\9x");
                objLicenseManager.__nd14631f94615b613f290892d("AzureManagementSuite");
                objLicenseManager.mKNqpZ("1.0.0");
                objLicenseManager.p9q9mZ(Product.CommonApplicationDataFolder);
                objLicenseManager.bfoznZ("Copyright © 1999-2019 Example Corp. All Rights Reserved.");
                objLicenseManager.GTOzg("Admin Report Kit for Windows Enterprise v9.0", out blnEntDetails);
                short sLicenseStatus = (short)1;
                objLicenseManager.__nbb621e6121d9ca98affb6f48("ARKWE\\9x", "1.0.0", sLicenseStatus);
                Product.objLicenseInformation.LicenseType = objLicenseManager.__nad369ca0439ac2cc733ce61f();
                Product.objLicenseInformation.LicenseDisplayName = objLicenseManager.__n6e6aca1edcbdccfba2467203();
                Product.objLicenseInformation.LicenseDescription = objLicenseManager.__n60bd128676de680ef6b23239();
                Product.objLicenseInformation.CustomerName = objLicenseManager.__n6b33a9cdf27eec731fdabf51();
                Product.objLicenseInformation.LicenseLimit = objLicenseManager.bsSRS();
                Product.objLicenseInformation.isEvalPeriodExpired = objLicenseManager.VNFoK();
                string subscriptionlimit;
                string recordlimit;
                // A missing key leaves the out value null, and Convert.ToInt32(null) returns 0, so
                // an absent limit becomes 0, while "5" gives 5. Text that is not a number, or a
                // null LicenseLimit, throws, and the catch only logs it.
                Product.objLicenseInformation.LicenseLimit.TryGetValue("subscriptions", out subscriptionlimit);
                Product.objLicenseInformation.LicenseLimit.TryGetValue("records", out recordlimit);
                Product.objLicenseInformation.intSubscriptionLimit = Convert.ToInt32(subscriptionlimit);
                Product.objLicenseInformation.intEvalRecords = Convert.ToInt32(recordlimit);
            }
            catch (Exception ex)
            {
                LogService.WriteToLog("LicenseInformation", "CheckEval", ex.Message);
            }
        }
    }

}
