/*
 * Holds tenant and application settings in static fields, each exposed through a get/set property
 * with no validation. Because the class is static, a value set by one window is seen by every
 * other part of the process. SubscriptionSelection reads ClientId, TenantName and
 * NativeRedirectUri when it loads, so those must be assigned before it opens. Every value is null
 * until it is set.
 */
using System;
using System.Windows;
using System.Windows.Controls;
using Microsoft.Azure.Common.Authentication;
using Microsoft.Azure.Common.Authentication.Models;
using Microsoft.Azure;
using Microsoft.Azure.Insights;
using Microsoft.Azure.Insights.Models;
using Microsoft.IdentityModel.Clients.ActiveDirectory;
using Microsoft.Azure.Management.Compute;
using System.Windows.Xps.Packaging;
using System.Windows.Xps;
using System.Printing;
using System.Windows.Markup;

namespace Azure_Management_Suite
{
    public static class TenantReport
    {
        #region "CRR UI Properties"

        private static string tstrTenantName;
        private static string tstrClientId;
        private static string tstrClientSecret;
        private static string tstrUserName;
        private static string tstrSubscriptionId;
        /// <summary>
        /// Held as a Uri rather than a string, and passed as-is to
        /// SubscriptionDetails.strReDirectURI.
        /// </summary>
        private static Uri tNativeRedirectUri;

        public static Uri NativeRedirectUri
        {
            get
            {
                return tNativeRedirectUri;
            }
            set
            {
                tNativeRedirectUri = value;
            }
        }
        public static string TenantName
        {
            get
            {
                return tstrTenantName;
            }
            set
            {
                tstrTenantName = value;
            }
        }
        public static string ClientId
        {
            get
            {
                return tstrClientId;
            }
            set
            {
                tstrClientId = value;
            }
        }
        public static string ClientSecret
        {
            get
            {
                return tstrClientSecret;
            }
            set
            {
                tstrClientSecret = value;
            }
        }
        public static string UserName
        {
            get
            {
                return tstrUserName;
            }
            set
            {
                tstrUserName = value;
            }
        }

        public static string SubscriptionId
        {
            get
            {
                return tstrSubscriptionId;
            }
            set
            {
                tstrSubscriptionId = value;
            }
        }

        #endregion

    }
}
