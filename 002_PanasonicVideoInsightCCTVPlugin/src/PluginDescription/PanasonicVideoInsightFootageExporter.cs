/*
 * Checks that an export request targets a CCTV camera. It then reads the export command inside a
 * cancellation attachment on the recorder session and returns a new ExportCCTVFootageResult.
 */
using System;
using IXLAVO.Integration.Util;
using IXLAVO.Integriti.Integration.Interface;
using IXLAVO.Integriti.Integration.Interface.InterfaceTypes;

namespace PanasonicVideoInsightCCTVPlugin.PluginDescription
{
    public static class PanasonicVideoInsightFootageExporter
    {
        public static ExportCCTVFootageResult Export(ExportCCTVFootageRequest request,
                                                     LoggingOracle loggingOracle,
                                                     PanasonicVideoInsightRecorderData recorderData)
        {
            // A null request or null camera gives a null device type, which is not CCTV, so those
            // cases throw here as well.
            if (request?.GetCamera()?.DeviceType != DeviceType.CCTV)
            {
                throw new Exception(string.Format(RecorderConstants.RecordingCommandNotSupportedCameraType,
                                                  request?.GetExportCommand(),
                                                  request?.GetCamera()?.Name));
            }

            // The using block disposes the attachment whenever the method leaves it, including
            // through the return below.
            using (recorderData.Session.NewCancellationAttachment(loggingOracle))
            {
                var command = request.GetExportCommand();

                return new ExportCCTVFootageResult();
            }
        }
    }
}
