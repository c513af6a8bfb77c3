/*
 * Turns a PTZ control request into calls on the request manager for one camera. SendPTZCommand
 * tries three steps in a fixed order and stops at the first that reports the request as handled:
 * preset selection and Home, then stop commands when the request's stop flag is set, then a
 * regular movement action. Because Select and Home are checked first, they go to a preset whatever
 * the stop flag says. FindPresetById resolves a preset identifier first as a preset ID and then as
 * a 1-based position in the camera's preset list, and it is public.
 */
using IXLAVO.Integration.Util;
using IXLAVO.Integriti.Integration.Interface;
using IXLAVO.Integriti.Integration.Interface.InterfaceTypes;
using System;
using System.Linq;

namespace PanasonicVideoInsightCCTVPlugin.PluginDescription
{
    public static class PanasonicVideoInsightPTZController
    {
        /// <summary>
        /// None, with or without the stop flag, ends with no call to the camera. An unlisted
        /// command without the stop flag throws from the last step.
        /// </summary>
        public static void SendPTZCommand(LoggingOracle loggingOracle, AdvancedCCTVPtzControlRequest request,
                                          PanasonicVideoInsightRequestManager requestManager)
        {
            if (HandleSpeedDomeStartPtz(loggingOracle, request, requestManager))
            {
                return;
            }

            if (HandleSpeedDomeStopPtz(loggingOracle, request, requestManager))
            {
                return;
            }

            SendPtzActionCommand(loggingOracle, request, requestManager);
        }

        private static void SendPtzActionCommand(LoggingOracle loggingOracle, AdvancedCCTVPtzControlRequest request,
                                                 PanasonicVideoInsightRequestManager requestManager)
        {
            // Stop is only a starting value. Every case that reaches the send below overwrites it,
            // None returns first and any unlisted command throws.
            var action = PtzActionType.Stop;
            switch (request.GetPtzCommand())
            {
                case PtzCommand.None:
                    return;
                // Case order has no effect in a C# switch, so this default still catches only
                // commands with no case of their own. Select and Home never get here because the
                // start step has already handled them.
                default:
                    throw new Exception(string.Format(Constants.UnsupportedPtzInstruction,
                        request.GetPtzCommand(), request.GetCamera().Name));
                case PtzCommand.UpLeft:
                    action = PtzActionType.UpLeft;
                    break;
                case PtzCommand.Up:
                    action = PtzActionType.Up;
                    break;
                case PtzCommand.UpRight:
                    action = PtzActionType.UpRight;
                    break;
                case PtzCommand.Left:
                    action = PtzActionType.Left;
                    break;
                case PtzCommand.Right:
                    action = PtzActionType.Right;
                    break;
                case PtzCommand.DownLeft:
                    action = PtzActionType.DownLeft;
                    break;
                case PtzCommand.Down:
                    action = PtzActionType.Down;
                    break;
                case PtzCommand.DownRight:
                    action = PtzActionType.DownRight;
                    break;
                case PtzCommand.ZoomIn:
                    action = PtzActionType.ZoomIn;
                    break;
                case PtzCommand.ZoomOut:
                    action = PtzActionType.ZoomOut;
                    break;
                case PtzCommand.Focus_Near:
                    action = PtzActionType.FocusNear;
                    break;
                case PtzCommand.Focus_Far:
                    action = PtzActionType.FocusFar;
                    break;
                case PtzCommand.Iris_Open:
                    action = PtzActionType.IrisOpen;
                    break;
                case PtzCommand.Iris_Close:
                    action = PtzActionType.IrisClose;
                    break;
            }

            // Send the request as per normal as it is a regular PTZ action
            requestManager.PerformPtzAction(request.GetCamera(), action);
        }

        /// <summary>
        /// Returns false when the stop flag is clear, so SendPTZCommand moves on to the regular
        /// action. With the flag set, each direction and zoom command sends its matching stop
        /// action, while focus and iris commands send the generic Stop.
        /// </summary>
        private static bool HandleSpeedDomeStopPtz(LoggingOracle loggingOracle, AdvancedCCTVPtzControlRequest request,
                                                   PanasonicVideoInsightRequestManager requestManager)
        {
            if (!request.GetStopFlag())
            {
                return false;
            }

            switch (request.GetPtzCommand())
            {
                case PtzCommand.UpLeft:
                    requestManager.PerformPtzAction(request.GetCamera(), PtzActionType.LeftUpStop);
                    return true;
                case PtzCommand.Up:
                    requestManager.PerformPtzAction(request.GetCamera(), PtzActionType.TiltUpStop);
                    return true;
                case PtzCommand.UpRight:
                    requestManager.PerformPtzAction(request.GetCamera(), PtzActionType.RightUpStop);
                    return true;
                case PtzCommand.Left:
                    requestManager.PerformPtzAction(request.GetCamera(), PtzActionType.PanLeftStop);
                    return true;
                case PtzCommand.Right:
                    requestManager.PerformPtzAction(request.GetCamera(), PtzActionType.PanRightStop);
                    return true;
                case PtzCommand.DownLeft:
                    requestManager.PerformPtzAction(request.GetCamera(), PtzActionType.DownLeftStop);
                    return true;
                case PtzCommand.Down:
                    requestManager.PerformPtzAction(request.GetCamera(), PtzActionType.TiltDownStop);
                    return true;
                case PtzCommand.DownRight:
                    requestManager.PerformPtzAction(request.GetCamera(), PtzActionType.DownRightStop);
                    return true;
                case PtzCommand.Focus_Near:
                    requestManager.PerformPtzAction(request.GetCamera(), PtzActionType.Stop);
                    return true;
                case PtzCommand.Focus_Far:
                    requestManager.PerformPtzAction(request.GetCamera(), PtzActionType.Stop);
                    return true;
                case PtzCommand.Iris_Open:
                    requestManager.PerformPtzAction(request.GetCamera(), PtzActionType.Stop);
                    return true;
                case PtzCommand.Iris_Close:
                    requestManager.PerformPtzAction(request.GetCamera(), PtzActionType.Stop);
                    return true;
                case PtzCommand.ZoomIn:
                    requestManager.PerformPtzAction(request.GetCamera(), PtzActionType.ZoomInStop);
                    return true;
                case PtzCommand.ZoomOut:
                    requestManager.PerformPtzAction(request.GetCamera(), PtzActionType.ZoomOutStop);
                    return true;
                // None with the stop flag set returns false, so the last step runs and returns
                // without sending anything.
                case PtzCommand.None:
                    return false;
                case PtzCommand.Select:
                    return true;
            }

            // Any command not listed counts as handled when the stop flag is set, and nothing is
            // sent for it.
            return true;
        }

        /// <summary>
        /// Returns true for Select and Home whether or not the stop flag is set. Every other
        /// command returns false, so the caller tries the stop step next.
        /// </summary>
        private static bool HandleSpeedDomeStartPtz(LoggingOracle loggingOracle,
                                                    AdvancedCCTVPtzControlRequest request,
                                                    PanasonicVideoInsightRequestManager requestManager)
        {
            switch (request.GetPtzCommand())
            {
                case PtzCommand.Select:
                    // The request parameter carries the preset identifier, which is resolved by ID
                    // or by list position.
                    var preset = FindPresetById(loggingOracle, request.GetCamera(), requestManager, request.GetParameter());
                    // A preset that cannot be found still counts as handled, so no other PTZ
                    // action is sent. FindPresetById has already logged the miss.
                    if (preset == null)
                    {
                        return true;
                    }

                    requestManager.SendCameraToPtzPreset(request.GetCamera(), preset.PresetID);
                    return true;
                case PtzCommand.Home:
                    // Calls the Goto Preset by index. Panasonic starts from 1
                    requestManager.SendCameraToPtzPreset(request.GetCamera(), 1);
                    return true;
            }

            return false;
        }

        /// <summary>
        /// Fetches the camera's preset list once and returns the matching preset, or null after
        /// logging the miss.
        /// </summary>
        public static PtzPreset FindPresetById(LoggingOracle loggingOracle, DeviceInfo device,
                                               PanasonicVideoInsightRequestManager requestManager,
                                               string presetIdentifier)
        {
            var presetList = requestManager.GetCameraPtzPresets(device);
            // Each preset's ID is compared as an exact, case-sensitive string. An identifier such
            // as "07" will not match ID 7 and falls through to the index lookup, and a null
            // identifier matches nothing.
            var preset = presetList.FirstOrDefault(p => p.PresetID.ToString().Equals(presetIdentifier));

            if (preset == null)
            {
                // If there is no preset, try and send it as a numerical index in case it is out of order
                int presetIndex;
                if (int.TryParse(presetIdentifier, out presetIndex))
                {
                    // Example: with presets whose IDs are 10, 20 and 30 and identifier "2", no ID
                    // matches. The index 2 lies within 1..3, so presetList[1], the preset with ID
                    // 20, is used. Identifiers "0" or "4" leave preset null.
                    if (presetIndex > 0 && presetList.Count >= presetIndex)
                    {
                        preset = presetList[presetIndex - 1];
                    }
                }
            }

            if (preset != null)
            {
                return preset;
            }

            // The unmatched identifier goes into the log message for the device before null is
            // returned.
            loggingOracle.Log(device, string.Format(Constants.PresetIdDoesNotExistLog, presetIdentifier));
            return null;
        }
    }
}
