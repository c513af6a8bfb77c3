/*
 * Describes a video integration to the host: recorders are the only creatable device, cameras
 * appear beneath them as children, and each device type reports its supported commands and
 * transitions. Initialize must run first, because it stores the host interface in a static
 * property that the license checks and the static refresh helpers read, and it registers this
 * instance; Unload removes that same registration. Recorder attributes round-trip through a
 * serialized recorder data object: the default editor is given connection details built from it,
 * and edited details are applied back onto the stored object before it is reserialized. Persisted
 * connections, refreshes and command calls are forwarded to static helpers and singleton managers.
 */
using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.Linq;
using System.Reflection;
using System.Runtime.InteropServices;
using System.Windows.Forms;
using IXLAVO.Integration.Util;
using IXLAVO.Integriti.Integration.Interface;
using IXLAVO.Integriti.Integration.Interface.InterfaceTypes;

namespace PanasonicVideoInsightCCTVPlugin.PluginDescription
{
    public class PanasonicVideoInsightPluginDescription :
        IVideoIntegration, IIntegrationSummary, IPluginDescription, ISpecifyTargetProcessorType,
        ISpecifyLicenseRequirements, ISpecifySupportedTransitions, IUseDefaultConfigurationEditor, IHasChildDevices,
        IPersistedConnection, ICommandProvider, IRefreshDevice
    {
        /// <summary>
        /// Static so the static refresh classes can reach the host without an instance; it is set
        /// only in Initialize and stays null until then.
        /// </summary>
        static IHostInterface _hostInterface;

        public const string INTEGRATION_NAME = "Panasonic Video Insight";
        public const int REQUIRED_VERSION_NUMBER = 22;

        public PanasonicVideoInsightPluginDescription() { }

        public static IHostInterface HostInterface
        {
            get { return _hostInterface; }
            private set { _hostInterface = value; }
        }

        /// <summary>
        /// A new Guid is parsed from the same literal on every read, so the identifier stays the
        /// same across loads.
        /// </summary>
        public Guid PluginId => new Guid("e41c7af9-1aa5-4a1b-881a-0c9a2056737f");
        public string IntegrationName => "PanasonicVideoInsight";
        public string IntegrationType => "CCTVPlugin";
        /// <summary>
        /// Read from the file version of the executing assembly's file on every access, not cached.
        /// </summary>
        public string IntegrationVersion => FileVersionInfo.GetVersionInfo(Assembly.GetExecutingAssembly().Location).FileVersion;
        public string PluginName => ToString() + "CCTVPlugin" + FileVersionInfo.GetVersionInfo(Assembly.GetExecutingAssembly().Location).FileVersion;
        public object CompanyLogo => null;

        public object GetProductLogo(DeviceInfo deviceInfo)
        {
            return null;
        }

        public ProcessorType GetTargetProcessorType() { return ProcessorType.VideoIntegration; }

        /// <summary>
        /// The host is stored before the license check because that check is handed the same host;
        /// unlike the later checks in this class, this call passes true as its third argument.
        /// </summary>
        public void Initialize(IHostInterface hostInterface)
        {
            HostInterface = hostInterface;

            LicenseHelper.ValidateLicense(HostInterface, RequiredVersionLicense, true);

            // Registered under the class name; Unload passes the same key and instance so the pair
            // can be removed.
            RegistrationDataBag.Instance.Register(nameof(PanasonicVideoInsightPluginDescription), this);
        }
        public void Unload()
        {
            RegistrationDataBag.Instance.Unregister(nameof(PanasonicVideoInsightPluginDescription), this);
        }

        public int RequiredVersionLicense => REQUIRED_VERSION_NUMBER;
        public List<int> RequiredFeatureLicenses => new List<int>() { 5 };

        /// <summary>
        /// Only recorders can be created by hand; cameras enter the tree through
        /// RefreshChildDevices.
        /// </summary>
        public List<DeviceType> GetCreatableDeviceTypes()
        {
            return new List<DeviceType>() { DeviceType.Recorder };
        }

        public DeviceType RetrieveNewDeviceType()
        {
            return DeviceType.Recorder;
        }
        /// <summary>
        /// Only a recorder parent yields children, and only cameras; a camera or any other parent
        /// gets an empty list, so the tree is at most two levels deep.
        /// </summary>
        public List<DeviceType> GetPossibleChildTypes(DeviceType parentType)
        {
            if (parentType != DeviceType.Recorder)
            {
                return new List<DeviceType>();
            }

            return new List<DeviceType> { DeviceType.Camera };
        }

        /// <summary>
        /// Only recorders keep a persisted connection and can be refreshed; cameras are reached
        /// through viewer connections from CreateDeviceConnection instead.
        /// </summary>
        public bool CanHavePersistedConnection(DeviceType deviceType)
        {
            return deviceType == DeviceType.Recorder;
        }


        public bool CanRefreshDevice(DeviceType deviceType)
        {
            return deviceType == DeviceType.Recorder;
        }
        public AudioCommand GetSupportedAudioCommands(DeviceType deviceType)
        {
            return AudioCommand.None;
        }

        /// <summary>
        /// The flags are combined bitwise into one value, and the same set is returned for every
        /// device type.
        /// </summary>
        public PlaybackCommand GetSupportedPlaybackCommands(DeviceType deviceType)
        {
            return PlaybackCommand.PlayTo | PlaybackCommand.Skip | PlaybackCommand.Play |
                     PlaybackCommand.Rewind | PlaybackCommand.Reverse | PlaybackCommand.Forward |
                     PlaybackCommand.PausePlayback | PlaybackCommand.SkipToPrevious | PlaybackCommand.SkipToNext;
        }

        public PtzCommand GetSupportedPtzCommands(DeviceType deviceType)
        {
            return PtzCommand.PtzMoveAbsolute | PtzCommand.PtzMoveContinuous | PtzCommand.PtzMoveRelative |
                PtzCommand.PtzStop | PtzCommand.PtzToPreset |
                PtzCommand.PtzZoomIn | PtzCommand.PtzZoomOut | PtzCommand.PtzZoomStop;
        }
        public ExportCommand GetSupportedExportCommands(DeviceType deviceType)
        {
            return ExportCommand.None;
        }

        /// <summary>
        /// Non-recorders get null, so they have no default editor fields. If the stored attributes
        /// deserialize to null, a new recorder data object is used, so a freshly created recorder
        /// is shown that object's default connection details.
        /// </summary>
        public object RetrieveAttributesForDefaultEditor(DeviceInfo context)
        {
            if (context.DeviceType != DeviceType.Recorder)
            {
                return null;
            }

            var recorder = IntegrationSerializeHelper.DeserializeItem<PanasonicVideoInsightRecorderData>(context.Attributes) ?? new PanasonicVideoInsightRecorderData();
            return recorder.ToConnectDetailsObject();
        }

        /// <summary>
        /// Both conditions must hold: a recorder device and a RecorderConnectionDetails object;
        /// anything else returns null. The edited details are applied onto the stored data rather
        /// than a new object, so the serialized result starts from what refreshes last saved.
        /// </summary>
        public string SerializeDeviceAttributes(DeviceInfo context, object attributes)
        {
            if (context.DeviceType != DeviceType.Recorder || !(attributes is RecorderConnectionDetails))
            {
                return null;
            }

            var recorder = IntegrationSerializeHelper.DeserializeItem<PanasonicVideoInsightRecorderData>(context.Attributes) ?? new PanasonicVideoInsightRecorderData();
            recorder.FromConnectDetails(attributes as RecorderConnectionDetails);
            return IntegrationSerializeHelper.SerializeItem(recorder);
        }

        public object RetrieveCustomRepositoryEditorForField(DeviceInfo context, string fieldName)
        {
            return null;
        }

        public Type RetrieveEditorType(DeviceInfo context)
        {
            return null;
        }

        /// <summary>
        /// Only BaseCommand instances, including derived types, are serialized; any other object,
        /// or null, gives null.
        /// </summary>
        public string SerializePluginObject(object data)
        {
            if (data is BaseCommand)
            {
                return IntegrationSerializeHelper.SerializeItem(data as BaseCommand);
            }

            return null;
        }

        /// <summary>
        /// Joins the generic device transitions, the recorder transitions derived from EventType,
        /// and ExportComplete; Distinct then drops repeats, so if ExportComplete is already in one
        /// of the lists it still appears once.
        /// </summary>
        public List<Transitions> GetSupportedTransitions()
        {
            List<Transitions> validTransitions = TransitionConverter.GetDeviceTransitions();
            validTransitions.AddRange(TransitionConverter.GetValidTransitions(typeof(EventType), DeviceType.Recorder));
            validTransitions.Add(Transitions.ExportComplete);
            return validTransitions.Distinct().ToList();
        }

        public List<Transitions> GetEnabledTransitions(DeviceInfo device)
        {
            return null;
        }

        /// <summary>
        /// Only cameras get a connection object here, a viewer built from the device info; a
        /// recorder gets null because its link is the persisted connection.
        /// </summary>
        public IDeviceConnection CreateDeviceConnection(DeviceInfo deviceInfo)
        {
            if (deviceInfo.DeviceType == DeviceType.Camera)
            {
                return new PanasonicVideoInsightVideoViewer(deviceInfo);
            }

            return null;
        }
        /// <summary>
        /// Kept in step with CreateDeviceConnection: the same camera-only rule and the same viewer
        /// type.
        /// </summary>
        public Type RetrieveDeviceConnectionType(DeviceInfo deviceInfo)
        {
            if (deviceInfo.DeviceType == DeviceType.Camera)
            {
                return typeof(PanasonicVideoInsightVideoViewer);
            }

            return null;
        }
        public List<DeviceInfo> RefreshChildDevices(DeviceInfo parentInfo)
        {
            return PanasonicVideoInsightRefreshChildDevices.RefreshChildDevices(parentInfo);
        }


        /// <summary>
        /// Non-recorders are ignored. The license is checked, the recorder is then registered with
        /// the shared connection manager, and an immediate refresh follows so the stored rules and
        /// servers are current as the connection begins.
        /// </summary>
        public void BeginPersistedConnection(DeviceInfo device)
        {
            if (device.DeviceType != DeviceType.Recorder)
            {
                return;
            }

            LicenseHelper.ValidateLicense(HostInterface, RequiredVersionLicense, false);

            PanasonicVideoInsightRecorderDataConnectionManager.Instance.RegisterRecorder(HostInterface, device);

            PanasonicVideoInsightRefreshDevice.RefreshDevice(device);
        }

        /// <summary>
        /// Forwarded by id alone with no device-type filter, so the connection manager receives
        /// every stop request.
        /// </summary>
        public void StopPersistedConnection(Guid deviceId)
        {
            PanasonicVideoInsightRecorderDataConnectionManager.Instance.StopRecorderConnection(deviceId);
        }

        /// <summary>
        /// The long id is cast straight to the command enum; C# does not validate enum casts, so an
        /// id with no matching member still reaches CommandManager.
        /// </summary>
        public Type RetrieveCommandEditorType(long commandId)
        {
            return CommandManager.RetrieveCommandEditorType((PanasonicVideoInsightCommandType)commandId);
        }

        public List<PluginCommand> GetCommands(DeviceInfo device)
        {
            return CommandManager.GetPluginCommands(typeof(PanasonicVideoInsightCommandType), device.DeviceType);
        }

        /// <summary>
        /// The serialized data is read as a BaseCommand and paired with the typed command id to
        /// build the concrete command.
        /// </summary>
        public object GetCommand(long commandId, string serializedCommandData)
        {
            return CommandManager.CreateCommandUsingCommandId((PanasonicVideoInsightCommandType)commandId,
                IntegrationSerializeHelper.DeserializeItem<BaseCommand>(serializedCommandData));
        }

        /// <summary>
        /// Uses the same deserialization as GetCommand, then hands the device, typed id and command
        /// to the invoker, whose result is returned.
        /// </summary>
        public bool InvokeCommand(DeviceInfo deviceInfo, long commandId, string serializedCommandData)
        {
            return PanasonicVideoInsightCommandInvoker.InvokeCommand(deviceInfo, (PanasonicVideoInsightCommandType)commandId,
                IntegrationSerializeHelper.DeserializeItem<BaseCommand>(serializedCommandData));
        }

        public void RefreshDevice(DeviceInfo deviceInfo)
        {
            PanasonicVideoInsightRefreshDevice.RefreshDevice(deviceInfo);
        }

    }
}
