/*
 * Declares the plugin's enumerations for event categories, pan-tilt-zoom movements and operator
 * commands. Attributes on each member carry the metadata: display labels, associated transitions,
 * command data types, edit controls and supported device types. The enums hold no logic, and
 * explicit numbers fix every member's integer value, so renumbering changes what any stored or
 * compared integer maps to.
 */
using IXLAVO.Integration.Util;
using System.ComponentModel;
using System.Drawing.Design;
using Adapters;
using IXLAVO.Integriti.DbObjects;
using IXLAVO.Integriti.Integration.Interface.InterfaceTypes;
using PanasonicVideoInsightCCTVPlugin.PluginDescription;
using Transitions = IXLAVO.Integriti.Integration.Interface.Transitions;

namespace PanasonicVideoInsightCCTVPlugin
{
    #region Enumerations

    [TypeConverter(typeof(EnumDisplayConverter))]
    public enum EventType
    {
        /// <summary>
        /// Unknown is -1, below every other member.
        /// </summary>
        [AssociatedTransition(Transitions.INTEGRATION_EVENT_TYPES)]
        [DisplayLabel("Unknown")]
        Unknown = -1,

        [AssociatedTransition(Transitions.INTEGRATION_EVENT_TYPES)]
        [DisplayLabel("General Error")]
        GeneralError = 2,

        [AssociatedTransition(Transitions.INTEGRATION_EVENT_TYPES)]
        [DisplayLabel("Event Info")]
        EventInfo = 3,

        [AssociatedTransition(Transitions.APPLICATION_STATUS)]
        [DisplayLabel("Application Status")]
        ApplicationStatus = 4,

        /// <summary>
        /// Stream and VideoCore both use CCTV_EVENT_TYPES, so one transition covers two members.
        /// </summary>
        [AssociatedTransition(Transitions.CCTV_EVENT_TYPES)]
        [DisplayLabel("Stream")]
        Stream = 5,

        [AssociatedTransition(Transitions.RECORDING_EVENT_TYPES)]
        [DisplayLabel("Recording")]
        Recording = 10,

        [AssociatedTransition(Transitions.SECURITY_EVENT_TYPES)]
        [DisplayLabel("Security")]
        Security = 12,

        [AssociatedTransition(Transitions.ALARM_EVENT_TYPES)]
        [DisplayLabel("Alarms")]
        Alarms = 30,

        [AssociatedTransition(Transitions.CCTV_EVENT_TYPES)]
        [DisplayLabel("Video Core")]
        VideoCore = 31
    }

    #endregion

    public enum PtzActionType
    {
        /// <summary>
        /// Values 1 to 9 follow a numeric keypad: the top row (UpLeft, Up, UpRight) is 1 to 3, so
        /// Stop takes 5, the centre key.
        /// </summary>
        Stop = 5,

        UpLeft = 1,
        Up = 2,
        UpRight = 3,
        Left = 4,
        Right = 6,
        DownLeft = 7,
        Down = 8,
        DownRight = 9,

        ZoomIn = 10,
        ZoomOut = 11,

        FocusNear = 20,
        FocusFar = 21,

        IrisOpen = 30,
        IrisClose = 31,

        /// <summary>
        /// Stop actions use codes from 200 upward, and 204 is left unassigned between PanRightStop
        /// and LeftUpStop.
        /// </summary>
        TiltUpStop = 200,
        TiltDownStop = 201,

        PanLeftStop = 202,
        PanRightStop = 203,

        LeftUpStop = 205,
        RightUpStop = 206,

        DownLeftStop = 207,
        DownRightStop = 208,

        ZoomInStop = 220,
        ZoomOutStop = 221
    }
}

namespace PanasonicVideoInsightCCTVPlugin.PluginDescription
{
    #region Command Types
    [TypeConverter(typeof(EnumDisplayConverter))]
    public enum PanasonicVideoInsightCommandType
    {
        /// <summary>
        /// PtzPreset targets CCTV devices and names no edit control, unlike TriggerRule.
        /// </summary>
        [DisplayLabel("Send Camera to PTZ Preset")]
        [CommandDataType(typeof(PanasonicVideoInsightPtzCommandData))]
        [CommandSupportedDeviceTypes(DeviceType.CCTV)]
        PtzPreset = 1,

        /// <summary>
        /// TriggerRule targets the HOST device type, and value 2 is left unassigned.
        /// </summary>
        [DisplayLabel("Trigger a Rule")]
        [CommandEditControlType(typeof(ctlEditEventCommand))]
        [CommandSupportedDeviceTypes(DeviceType.HOST)]
        [CommandDataType(typeof(PanasonicVITriggerRuleCommandData))]
        TriggerRule = 3,

    }
    #endregion
}
