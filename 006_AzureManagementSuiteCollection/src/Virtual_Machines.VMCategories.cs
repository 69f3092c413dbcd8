/*
 * Collects the virtual machines of one subscription and writes one row per machine into a database
 * table. GetCategoriesVM is the entry point: it posts a progress message, then runs the Resource
 * Manager pass (GetResourceGroupCategories) and after it the classic pass
 * (GetclassicResourceGroupCategories). Each pass gets a database object, builds one Insert per
 * machine into TableName with Fields plus the session index and timestamp columns, and disposes
 * the object in a finally block. GetClassicVMlist walks the same classic hosted services but
 * returns their roles instead of storing them. Errors inside the try blocks are logged through
 * LogService and not passed to the caller.
 */
using System;
using System.Threading.Tasks;
using System.Linq;
using System.Security.Cryptography;
using System.Collections.Generic;
///<summary>
///This Model handles the functionalities for Virtual Machines
///</summary>

//namespaces that needs to be imported
using Azure_Management_Suite_Common;
using Microsoft.WindowsAzure.Management.Compute;
using System.Threading;
using Microsoft.WindowsAzure.Management.Compute.Models;
using System.Text;
using System.Collections;
using Microsoft.Azure;
using Pelvera.Enterprise.Services;
using Pelvera.Enterprise.Services.Logging;
namespace Azure_Management_Suite_Collection
{
    public partial class Virtual_Machines : CommonClass
    {
        /**
         * GetClassicVMlist
         * This method lists the Classic Virtual Machines

         * Input 
         * kvpSubscriptionId - Subscription id and Subscription Name
         * accessToken - Access Token
    
         * Output 
         * List<Role> roleList
       */
        public async Task<List<Role>> GetClassicVMlist(KeyValuePair<string,string> kvpSubscriptionId,String accessToken)
        {
           // The list is returned even when an exception stops the walk, so the caller gets
           // whatever roles were gathered before the failure, possibly none.
           List<Role> roleList = new List<Role>();
           var objDesc = new CloudServices();
            try
            {
                List<Tuple<String, string>> hostedServiceNames = await objDesc.GetHostedServices(kvpSubscriptionId.Key, accessToken);
                foreach (Tuple<String, string> serviceName in hostedServiceNames)
                {
                    HostedServiceGetDetailedResponse hostedServiceDetail = objDesc.GetDetailedHostedServices(kvpSubscriptionId, accessToken, serviceName.Item1);
                    foreach (HostedServiceGetDetailedResponse.Deployment deployment in hostedServiceDetail.Deployments)
                    {

                        // Roles with a null RoleType are dropped; roles from every deployment of
                        // every hosted service end up in the one list.
                        IEnumerable<Role> roleList2 = from Role objRole in deployment.Roles where objRole.RoleType != null select objRole;
                        roleList.AddRange(roleList2);

                    }

                }
            }
            catch (Exception err)
            {

                // A single failure ends the whole walk, so services after the failing one are not
                // visited.
                LogService.WriteToLog(MODULE_NAME, "GetClassicVMlist", new string[] { err.Message });
            }

            return roleList;



        }

        /**
      * GetCategoriesVM
      * This method lists the Virtual Machines and store in the database

      * Input 
      * kvpSubscription - Subscription id and Subscription Name
      * accessToken - Access Token
      * Output 
      * Does not has any output
    */
        public async Task GetCategoriesVM(String accessToken, KeyValuePair<string,string> kvpSubscription)
        {
            try
            {

                try
                {
                    await DisplayStatus.AppendProgressStatus("", "Collecting Virtual Machines for the " + kvpSubscription.Value + " Subscription");

                    // The Resource Manager pass runs to completion before the classic pass starts;
                    // both share this try, so if the first call throws, the classic pass does not
                    // run.
                    await GetResourceGroupCategories(accessToken, kvpSubscription);
                    await GetclassicResourceGroupCategories(accessToken, kvpSubscription);
                }
                catch (Exception err)
                {
                    LogService.WriteToLog(MODULE_NAME, "GetCategoriesVM", new string[] { err.Message });
                }


            }
            finally
            {

            }

        }

        async Task GetResourceGroupCategories(String accessToken, KeyValuePair<string,string> strSubscriptionId)
        {
            Microsoft.Rest.Azure.IPage<Microsoft.Azure.Management.Compute.Models.VirtualMachine> objVMs = null;
            StringBuilder sbInsertQueryBuilder = new StringBuilder();

            dynamic sender = null;

            try
            {
               
                // Starts with a comma so it can be appended straight after the nine values; it
                // fills the Session Index and Status Recorded as on columns and is the same for
                // every row of this pass.
                string strGeneratedon = ",'" + SessionIndex + "'," + ReplaceQuoteSqlite(Generatedon.ToString("yyyy-MM-dd HH:mm:ss")) + "";
                sender = GetObjectofDatabase(DatabaseName, "GetResourceGroupCategories");
                objVMs = await GetVMs(accessToken, strSubscriptionId.Key);
                foreach (var item in objVMs)
                {

                    // Cancellation is checked once per machine before any work; rows already
                    // inserted stay in the table.
                    if (DisplayStatus.IsCanceled == true)
                    {
                        break;
                    }
                    sbInsertQueryBuilder.Clear();
                    string strResourceID = "";
                    string strResourceGroup = GetDetailsFromID("resourceGroups", item.Id);
                    
                       // strResourceID holds the value from GetVMstatus and goes into the second
                       // column, where the classic pass puts the deployment status.
                       strResourceID = GetVMstatus(strSubscriptionId.Key, strResourceGroup, item.Name, accessToken);
                    

                    string Publisher = "", Offer = "", Sku = "";
                   Microsoft.Azure.Management.Compute.Models.StorageProfile objStorageprof = item.StorageProfile;
                    var objImgReference = objStorageprof.ImageReference;

                    // Machines without an image reference get no row.
                    if (objImgReference!= null)
                   
                    {

                        sbInsertQueryBuilder.Append("Insert Into "+ TableName + "("+ Fields+",[Session Index],[Status Recorded as on]) Values (");


                        Publisher = objImgReference.Publisher;
                        Offer = objImgReference.Offer;
                        Sku = objImgReference.Sku;



                        // The column order is name, status, location, publisher, offer, sku,
                        // resource group, subscription name (Value), subscription id (Key), and it
                        // must match the order of Fields.
                        String strQueryValues = string.Format("{0},{1},{2},{3},{4},{5},{6},{7},{8}", ReplaceQuoteSqlite(item.Name), ReplaceQuoteSqlite(strResourceID), ReplaceQuoteSqlite(item.Location), ReplaceQuoteSqlite(Publisher), ReplaceQuoteSqlite(Offer), ReplaceQuoteSqlite(Sku), ReplaceQuoteSqlite(strResourceGroup), ReplaceQuoteSqlite(strSubscriptionId.Value), ReplaceQuoteSqlite(strSubscriptionId.Key));


                        sbInsertQueryBuilder.Append(strQueryValues + strGeneratedon + ")");


                        // One statement runs per machine; an exception here or earlier ends the
                        // loop and is logged below, leaving the remaining machines unrecorded.
                        ExecuteQuery(sbInsertQueryBuilder.ToString(), sender, "GetResourceGroupCategories");
                    }
                }
            }
            catch (Exception err)
            {

                LogService.WriteToLog(MODULE_NAME, "GetResourceGroupCategories", new string[] { err.Message });
            }
            finally
            {
                // Runs after success, failure or cancellation alike; sender is still null if the
                // exception came before GetObjectofDatabase.
                ExecuteDisposeQuery(sender, "GetResourceGroupCategories");
                sbInsertQueryBuilder.Clear();
            }
        }

        async Task GetclassicResourceGroupCategories(String accessToken, KeyValuePair<string, string> strSubscriptionId)
        {
            var objDesc = new CloudServices();
            StringBuilder sbQueryBuilder = new StringBuilder();

            dynamic sender = null;

            try
            {
                // A default token, which is never cancelled; this pass also does not check
                // DisplayStatus.IsCanceled.
                System.Threading.CancellationToken cToken = new System.Threading.CancellationToken();
                // The outer try has only a finally, so a failure here or in GetObjectofDatabase
                // reaches GetCategoriesVM's catch after the database object is disposed.
                List<Tuple<String, string>> hostedServiceNames = await objDesc.GetHostedServices(strSubscriptionId.Key,  accessToken);
              

                string strGeneratedon = ",'" + SessionIndex + "'," + ReplaceQuoteSqlite(Generatedon.ToString("yyyy-MM-dd HH:mm:ss")) + "";
                sender = GetObjectofDatabase(DatabaseName, "GetclassicResourceGroupCategories");
                foreach (Tuple<String, string> serviceName in hostedServiceNames)
                {


                    string strVMCollectionResult = "";
                    // Each hosted service has its own try, so a failing service loses only its own
                    // rows and the loop moves on.
                    try
                    {
                        var cloudCredential = new Microsoft.Azure.TokenCloudCredentials(strSubscriptionId.Key, accessToken);


                        // A new client is built for each hosted service and disposed at the end of
                        // that iteration.
                        using (var serviceManagementClient = new ComputeManagementClient(cloudCredential))
                        {
                            HostedServiceGetDetailedResponse serviceDetailsResult = objDesc.GetDetailedHostedServices(strSubscriptionId, accessToken, serviceName.Item1);
                            foreach (HostedServiceGetDetailedResponse.Deployment deployment in serviceDetailsResult.Deployments)
                            {
                                // Reset for each deployment, so each deployment yields at most one
                                // row.
                                strVMCollectionResult = "";

                                // Deployments without role instances produce no row.
                                if ((deployment != null) && (deployment.RoleInstances.Count > 0))
                                {
                                    var objRoleList = from Role objRole in deployment.Roles where objRole.RoleType != null select objRole;
                                    foreach (Role objRole in objRoleList)
                                    {
                                        // A role counts only if it has a RoleType and a role
                                        // instance with the same RoleName.
                                        if ((objRole != null) && (deployment.RoleInstances.Any(P => P.RoleName == objRole.RoleName)))
                                        {
                                            string imageName = "", Offer = "", Publisher = "", strOfferImage = "";

                                            var objPublic = objRole.OSVirtualHardDisk;
                                            imageName = objPublic.SourceImageName ?? "";
                                            if (string.IsNullOrEmpty(imageName) == false)
                                            {
                                                // The full image list is fetched again for every
                                                // matching role; Single throws when no image or
                                                // several images have the source image name, and the
                                                // catch below then skips the rest of this service.
                                                VirtualMachineVMImageListResponse imageResult = await serviceManagementClient.VirtualMachineVMImages.ListAsync(cToken);

                                                VirtualMachineVMImageListResponse.VirtualMachineVMImage virtualMachineVMImage = imageResult.Images.Single(P => P.Name == objRole.OSVirtualHardDisk.SourceImageName);

                                                Publisher = virtualMachineVMImage.PublisherName ?? "";
                                                Offer = virtualMachineVMImage.OSDiskConfiguration.OperatingSystem ?? "";
                                                strVMCollectionResult = strVMCollectionResult + Offer + ",";
                                                strVMCollectionResult = strVMCollectionResult + Publisher + ",";
                                                strVMCollectionResult = strVMCollectionResult + Offer + ",";


                                                if (string.IsNullOrEmpty(imageName) == false)
                                                {
                                                    // Single throws unless exactly one OS image has the
                                                    // source image name, which also abandons this
                                                    // service through the catch below.
                                                    VirtualMachineOSImageListResponse objResult = await serviceManagementClient.VirtualMachineOSImages.ListAsync(cToken);
                                                    VirtualMachineOSImageListResponse.VirtualMachineOSImage objVMImage = objResult.Images.Single(P => P.Name == objRole.OSVirtualHardDisk.SourceImageName);

                                                    strVMCollectionResult = strVMCollectionResult + Offer + ",";

                                                }

                                            }

                                        }


                                    }

                                }



                                // A row is written only when at least one role in the deployment
                                // had a source image name.
                                if (string.IsNullOrEmpty(strVMCollectionResult) == false)
                                {

                                    sbQueryBuilder.Clear();
                                    sbQueryBuilder.Append("Insert Into "+ TableName + "("+ Fields+ " ,[Session Index],[Status Recorded as on]) Values (");

                                    // Example: Offer "Windows" and Publisher "P" give
                                    // "Windows,P,Windows,Windows,", so [0] is Windows, [1] is P,
                                    // and the sku column gets "Windows-Windows". With several
                                    // roles only the first role's four fields are used.
                                    String[] strArrCollectedValues = strVMCollectionResult.Split(',');
                                    // The nine values follow the order of Fields, as in the
                                    // current-model insert.
                                    String strCatVMValues = string.Format("{0},{1},{2},{3},{4},{5},{6},{7},{8}", ReplaceQuoteSqlite(deployment.Name ?? ""), ReplaceQuoteSqlite(deployment.Status.ToString()), ReplaceQuoteSqlite(serviceDetailsResult.Properties.Location), ReplaceQuoteSqlite(strArrCollectedValues[1] ?? ""), ReplaceQuoteSqlite(strArrCollectedValues[0] ?? ""), ReplaceQuoteSqlite((strArrCollectedValues[2] + '-' + strArrCollectedValues[3]) ?? ""), ReplaceQuoteSqlite(serviceName.Item2), ReplaceQuoteSqlite(strSubscriptionId.Value), ReplaceQuoteSqlite(strSubscriptionId.Key));
                                    sbQueryBuilder.Append(strCatVMValues + strGeneratedon + ")");
                                    ExecuteQuery(sbQueryBuilder.ToString(), sender, "GetclassicResourceGroupCategories");

                                }
                            }
                        }
                    }

                    catch (Exception err)
                    {
                        LogService.WriteToLog(MODULE_NAME, "GetclassicResourceGroupCategories", new string[] { err.Message });
                    }



                }


            }
            finally
            {

                // Disposes the database object whether the loop finished or an exception from the
                // service list is propagating.
                ExecuteDisposeQuery(sender, "GetclassicResourceGroupCategories");
                sbQueryBuilder.Clear();

            }
        }
    }
}
