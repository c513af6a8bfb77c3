/*
 * Refreshes a recorder's stored configuration from the recorder itself. After a license check, the
 * configured tasks are turned into trigger-rule command data, and the trigger rules and available
 * servers are then fetched. Everything is serialized back into the attributes of the DeviceInfo
 * passed in, so callers such as BeginPersistedConnection and the plugin's RefreshDevice see the
 * updated attributes on the same object.
 */
using IXLAVO.Integration.Util;
using IXLAVO.Integriti.Integration.Interface;
using IXLAVO.Integriti.Integration.Interface.InterfaceTypes;
using System.Collections.Generic;

namespace PanasonicVideoInsightCCTVPlugin.PluginDescription
{
    public static class PanasonicVideoInsightRefreshDevice
    {
        /// <summary>
        /// Uses the static host interface, so the plugin description's Initialize must have run
        /// before this is called.
        /// </summary>
        public static void RefreshDevice(DeviceInfo deviceInfo)
        {
            LicenseHelper.ValidateLicense(PanasonicVideoInsightPluginDescription.HostInterface,
                PanasonicVideoInsightPluginDescription.REQUIRED_VERSION_NUMBER, false);
            RefreshDeviceLicensed(deviceInfo);
        }

        /// <summary>The refresh once the licence check has passed; the host reaches it only through that check.</summary>
        internal static void RefreshDeviceLicensed(DeviceInfo deviceInfo)
        {
            // Dereferenced without a null check when the logger is built, so the device must
            // already carry serialized recorder attributes.
            var recorderData = IntegrationSerializeHelper.DeserializeItem<PanasonicVideoInsightRecorderData>(deviceInfo.Attributes);
            var logger = LoggingOracle.GetLoggingOracle("PanasonicVideoInsightCCTVPlugin", PanasonicVideoInsightPluginDescription.HostInterface,
                recorderData.ToConnectDetailsObject().Address);


            logger.LogIntegrationDevice(deviceInfo);

            // The using block disposes the request manager even if one of the requests throws.
            using (var requestManager = new PanasonicVideoInsightRequestManager(logger, recorderData))
            {
                logger.LogDeviceRefresh(deviceInfo);

                // Both lists are cleared first so items removed on the recorder do not linger; if
                // GetConfiguredTasks throws, nothing is written back.
                recorderData.TriggerRuleCommands.Clear();
                recorderData.TriggerRules.Clear();

                var tasks = requestManager.GetConfiguredTasks();
                foreach (var task in tasks)
                {
                    // The command's Id is set to the task's TaskID before FromTask fills in the
                    // rest from the task.
                    var newRuleCommand = new PanasonicVITriggerRuleCommandData();
                    newRuleCommand.Id = task.TaskID;
                    newRuleCommand.FromTask(task);
                    recorderData.TriggerRuleCommands.Add(newRuleCommand);
                }

                recorderData.TriggerRules = requestManager.GetTriggerRules();
                recorderData.Servers = requestManager.GetAvailableServers();
                // The attributes are written only after all three requests succeed, so a failure
                // in any of them leaves the device's stored attributes unchanged.
                deviceInfo.Attributes = IntegrationSerializeHelper.SerializeItem(recorderData);

                logger.LogDeviceRefreshCompleted(deviceInfo, new Dictionary<string, int>
                {
                    ["Number of refreshed cameras"] = tasks.Count,
                    ["Number of refreshed trigger rules"] = recorderData.TriggerRules.Count
                });
            }
        }
    }
}
