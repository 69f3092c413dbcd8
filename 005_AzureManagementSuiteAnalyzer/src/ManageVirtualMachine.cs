/*
 * Wraps a virtual machine collector. Each public method builds a fresh ManageVM, copies the client
 * id, redirect URI and tenant name onto it, and awaits one of its operations. Collect and
 * CollectVM then take the collector's observableVMProperties as this object's result, while
 * CommandAction only forwards a command for one VM. No collector is kept between calls, so the
 * three settings must be assigned before any method runs. Exceptions are logged rather than
 * thrown, so a caller sees a failure only as a collection that did not change.
 */
using Azure_Management_Suite_Collection;
using Azure_Management_Suite_Common;
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Threading.Tasks;
using Pelvera.Enterprise.Services.Logging;

namespace Azure_Management_Suite_Analyzer
{
    public class ManageVirtualMachine
    {
        public string ClientId { get; set; }
        public Uri redirectClientUri { get; set; }
        public string strTenantName { get; set; }

        /// <summary>
        /// Null until Collect or CollectVM completes without an exception. Each success replaces
        /// the reference with the collector's collection rather than merging into it.
        /// </summary>
        ObservableCollection<VMProperties> _observableVMProperties;

        public ObservableCollection<VMProperties> observableVMProperties
        {
            get
            {
                return _observableVMProperties;
            }
        }

        public async Task Collect()
        {
            try
            {
                ManageVM objManageVMCollection = new ManageVM();

                objManageVMCollection.clientId = ClientId;
                objManageVMCollection.redirectClientUri = redirectClientUri;
                objManageVMCollection.strTenantName = strTenantName;

                await objManageVMCollection.CollectReport();

                // Assigned only after the await returns, so a report that throws leaves the
                // previous collection in place.
                _observableVMProperties = objManageVMCollection.observableVMProperties;
            }
            catch (Exception ex)
            {
                LogService.WriteToLog("ManageVirtualMAchine", "Collect", new string[] { ex.Message });
            }
        }
        
        public async Task CommandAction(string command, VMProperties objVmProperties)
        {
            try
            {
                ManageVM objManageVMCollection = new ManageVM();

                objManageVMCollection.clientId = ClientId;
                objManageVMCollection.redirectClientUri = redirectClientUri;
                objManageVMCollection.strTenantName = strTenantName;
                // The argument order is the reverse of this method's own parameters: the VM comes
                // first, then the command.
                await objManageVMCollection.CommandActions(objVmProperties,command);
            }
            catch (Exception ex)
            {
                LogService.WriteToLog("ManageVirtualMAchine", "CommandAction", new string[] { ex.Message });
            }
        }

        /// <summary>
        /// Same flow as Collect, but scoped to the subscription in the key/value pair. Its result
        /// overwrites whatever Collect stored before.
        /// </summary>
        public async Task CollectVM(KeyValuePair<string, string> kvpSubscription)
        {
            try
            {
                ManageVM objManageVMCollection = new ManageVM();

                objManageVMCollection.clientId = ClientId;
                objManageVMCollection.redirectClientUri = redirectClientUri;
                objManageVMCollection.strTenantName = strTenantName;

                await objManageVMCollection.GetVMForSpecificSubscr(kvpSubscription);

                _observableVMProperties = objManageVMCollection.observableVMProperties;
            }
            catch (Exception ex)
            {
                LogService.WriteToLog("ManageVirtualMAchine", "CollectVM", new string[] { ex.Message });
            }
        }
    }
}
