using System.Runtime.CompilerServices;

[assembly: InternalsVisibleTo("AzureManagementSuite.Tests")]
