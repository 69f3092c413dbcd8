/*
 * Loads the stored schedule settings for a named task and returns the description text of one of
 * its triggers. The result is an empty string when there are no triggers. On failure, the message
 * is logged and whatever text was set before the error is returned.
 */
namespace Azure_Management_Suite
{
    internal class TaskDescriptionHelper
    {
        /// <summary>
        /// Gets the trigger description of the given scheduled task
        /// </summary>
        internal static string GetTaskDescription(string sTaskName)
        {
            PelveraTaskScheduler.ScheduleTaskSettings STS = null;
            string smodifiedDesc = "";
            PelveraTaskScheduler.ScheduleTaskSettings ScheduleTaskSettings1;
            try
            {
                ScheduleTaskSettings1 = new PelveraTaskScheduler.ScheduleTaskSettings();              
                STS = ScheduleTaskSettings1.LoadScheduleSettings(sTaskName);   
                // Each pass overwrites the result, so with two triggers the second trigger's
                // description is returned.
                foreach (PelveraTaskScheduler.ScheduleTrigger scheduleTrigger in STS.Triggers)
                {
                    smodifiedDesc = scheduleTrigger.TriggerDescription;
                }
            }
            catch (System.Exception exgetschedule)
            {
                // The exception is not rethrown, so the caller cannot tell a failure from a task
                // with no triggers.
                Pelvera.Enterprise.Services.Logging.LogService.WriteToLog("CommonFunctions", "GetTaskDescription", exgetschedule.Message);
            }
            finally
            {
                ScheduleTaskSettings1 = null;
                STS = null;
            }
            return smodifiedDesc;

        }
    }
}
