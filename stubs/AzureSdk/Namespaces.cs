// Namespaces of the stood-in SDK assemblies that hold no called type of their own.
namespace Microsoft.Azure.Common { internal static class NamespaceMarker { } }
namespace Microsoft.Azure.Common.Authentication { internal static class NamespaceMarker { } }
namespace Microsoft.Azure.Common.Authentication.Models { internal static class NamespaceMarker { } }
namespace Microsoft.Azure.Management.Insights { internal static class NamespaceMarker { } }
namespace Microsoft.Azure.Management.Insights.Models { internal static class NamespaceMarker { } }
namespace Microsoft.Azure.ActiveDirectory.GraphClient.Extensions { internal static class NamespaceMarker { } }
namespace Hyak.Common { internal static class NamespaceMarker { } }
namespace Microsoft.WindowsAzure.Management { internal static class NamespaceMarker { } }
namespace Microsoft.WindowsAzure.Management.Models { internal static class NamespaceMarker { } }
