/*
 * Builds the camera list beneath a recorder. After a license check, the recorder's stored
 * attributes are deserialized and used both to key a logger by the recorder's address and to open
 * a request manager. The cameras that manager returns become child devices tied to the recorder's
 * short name, and the manager is disposed whether or not the request succeeds.
 */
using System;
using System.Collections.Generic;
using IXLAVO.Integration.Util;
using IXLAVO.Integriti.Integration.Interface;
using IXLAVO.Integriti.Integration.Interface.InterfaceTypes;

namespace PanasonicVideoInsightCCTVPlugin.PluginDescription
{
    public static class PanasonicVideoInsightRefreshChildDevices
    {
        /// <summary>
        /// Reads the static host interface, so the plugin description's Initialize must have run
        /// before this is called.
        /// </summary>
        public static List<DeviceInfo> RefreshChildDevices(DeviceInfo parentInfo)
        {
            LicenseHelper.ValidateLicense(PanasonicVideoInsightPluginDescription.HostInterface,
                PanasonicVideoInsightPluginDescription.REQUIRED_VERSION_NUMBER, false);
            return RefreshChildDevicesLicensed(parentInfo);
        }

        /// <summary>The refresh once the licence check has passed; the host reaches it only through that check.</summary>
        internal static List<DeviceInfo> RefreshChildDevicesLicensed(DeviceInfo parentInfo)
        {
            var childDevices = new List<DeviceInfo>();
            // The result is used without a null check on the next statement, so the parent must
            // carry serialized recorder attributes.
            var recorderData = IntegrationSerializeHelper.DeserializeItem<PanasonicVideoInsightRecorderData>(parentInfo.Attributes);
            var logger = LoggingOracle.GetLoggingOracle("PanasonicVideoInsightCCTVPlugin", PanasonicVideoInsightPluginDescription.HostInterface,
                recorderData.ToConnectDetailsObject().Address);


            logger.LogParentDevice(parentInfo);

            var requestManager = new PanasonicVideoInsightRequestManager(logger, recorderData);

            try
            {
                logger.LogChildDeviceRefresh(parentInfo);
                var cameraObjects = requestManager.GetCameraList();

                // The count is logged as soon as the camera list arrives, before any child devices
                // are built.
                logger.LogChildDevicesObtained(parentInfo, cameraObjects.Count);

                foreach (var camera in cameraObjects)
                {
                    // Each child takes the recorder's short name together with the camera's ID and
                    // name, and its device type is always Camera.
                    childDevices.Add(UtilHelpers.CreateChildDevice(parentInfo.ShortName, camera.ID, camera.Name,
                        DeviceType.Camera));
                }

                logger.LogChildDeviceRefreshCompleted(parentInfo, parentInfo.ShortName, childDevices);

                return childDevices;
            }
            finally
            {
                // Disposed in finally so the connection closes even when GetCameraList throws; no
                // partial list is returned then.
                requestManager.Dispose();
            }
        }
    }
}
