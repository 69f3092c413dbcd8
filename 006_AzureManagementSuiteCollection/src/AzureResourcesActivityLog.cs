using System;
using System.Net.Http;
using Microsoft.IdentityModel.Clients.ActiveDirectory;
using Microsoft.Rest.Azure;
using Microsoft.Azure.Management.Insights;
using Microsoft.Azure.Management.Insights.Models;
using ActivityModels = Microsoft.Azure.Management.Insights.Models;
using System.Diagnostics;


/// <summary>
/// Activity log entry
/// </summary>
public class AzureResourcesActivityLog
{
    #region properties
    /// <summary>
    /// Operation name
    /// </summary>
    public String strOperationName { get; set; }

    /// <summary>
    /// Resource group name
    /// </summary>
    public String strResourceGroupName { get; set; }

    /// <summary>
    /// Resource provider name
    /// </summary>
    public String strResourceProviderName { get; set; }

    /// <summary>
    /// ResourceType
    /// </summary>
    public String strResourceType { get; set; }
    /// <summary>
    /// ResourceID
    /// </summary>

    public String strResourceId { get; set; }

    /// <summary>
    /// Status
    /// </summary>
    public String strStatus { get; set; }

    /// <summary>
    /// UserID
    /// </summary>
    public String strUserId { get; set; }

    /// <summary>
    /// EventName
    /// </summary>
    public String strEventName { get; set; }

    /// <summary>
    /// EventLevel
    /// </summary>
    public String strEventLevel { get; set; }

    /// <summary>
    /// event TimeStamp
    /// </summary>
    public String strEventTimeStamp { get; set; }

    #endregion
}
