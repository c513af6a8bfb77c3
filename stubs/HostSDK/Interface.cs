// Stand-in of the access-control host program's plug-in API (not the real one): the contract between
// the host and a plug-in, written from the plug-in's calls only.
using System;
using System.Collections.Generic;
using System.IO;
using System.Xml.Linq;
using System.Xml.Serialization;
using IXLAVO.Integration.Util;
using IXLAVO.Integriti.Integration.Interface.InterfaceTypes;

namespace IXLAVO.Integriti.Integration.Interface
{
    /// <summary>The host as a plug-in sees it; the plug-in only hands it on to the host's helpers.</summary>
    public interface IHostInterface { }

    public enum Transitions
    {
        Unknown,
        DEVICE_STATUS,
        APPLICATION_STATUS,
        INTEGRATION_EVENT_TYPES,
        CCTV_EVENT_TYPES,
        RECORDING_EVENT_TYPES,
        SECURITY_EVENT_TYPES,
        ALARM_EVENT_TYPES,
        ExportComplete
    }

    public interface IPluginDescription
    {
        Guid PluginId { get; }
        string PluginName { get; }
        void Initialize(IHostInterface hostInterface);
        void Unload();
    }

    public interface IIntegrationSummary
    {
        string IntegrationName { get; }
        string IntegrationType { get; }
        string IntegrationVersion { get; }
        object CompanyLogo { get; }
        object GetProductLogo(DeviceInfo deviceInfo);
    }

    public interface ISpecifyTargetProcessorType { ProcessorType GetTargetProcessorType(); }

    public interface ISpecifyLicenseRequirements
    {
        int RequiredVersionLicense { get; }
        List<int> RequiredFeatureLicenses { get; }
    }

    public interface ISpecifySupportedTransitions
    {
        List<Transitions> GetSupportedTransitions();
        List<Transitions> GetEnabledTransitions(DeviceInfo device);
    }

    public interface IUseDefaultConfigurationEditor
    {
        object RetrieveAttributesForDefaultEditor(DeviceInfo context);
        string SerializeDeviceAttributes(DeviceInfo context, object attributes);
        object RetrieveCustomRepositoryEditorForField(DeviceInfo context, string fieldName);
        Type RetrieveEditorType(DeviceInfo context);
    }

    public interface IVideoIntegration
    {
        List<DeviceType> GetCreatableDeviceTypes();
        DeviceType RetrieveNewDeviceType();
        AudioCommand GetSupportedAudioCommands(DeviceType deviceType);
        PlaybackCommand GetSupportedPlaybackCommands(DeviceType deviceType);
        PtzCommand GetSupportedPtzCommands(DeviceType deviceType);
        ExportCommand GetSupportedExportCommands(DeviceType deviceType);
        IDeviceConnection CreateDeviceConnection(DeviceInfo deviceInfo);
        Type RetrieveDeviceConnectionType(DeviceInfo deviceInfo);
    }

    public interface IHasChildDevices
    {
        List<DeviceType> GetPossibleChildTypes(DeviceType parentType);
        List<DeviceInfo> RefreshChildDevices(DeviceInfo parentInfo);
    }

    public interface IPersistedConnection
    {
        bool CanHavePersistedConnection(DeviceType deviceType);
        void BeginPersistedConnection(DeviceInfo device);
        void StopPersistedConnection(Guid deviceId);
    }

    public interface ICommandProvider
    {
        Type RetrieveCommandEditorType(long commandId);
        List<PluginCommand> GetCommands(DeviceInfo device);
        object GetCommand(long commandId, string serializedCommandData);
        bool InvokeCommand(DeviceInfo deviceInfo, long commandId, string serializedCommandData);
        string SerializePluginObject(object data);
    }

    public interface IRefreshDevice
    {
        bool CanRefreshDevice(DeviceType deviceType);
        void RefreshDevice(DeviceInfo deviceInfo);
    }

    public interface IDeviceConnection
    {
        bool Connect(bool wait);
        bool IsConnected();
        void DestroyConnection();
    }

    /// <summary>Base of every command's data.</summary>
    public class BaseCommand { }

    /// <summary>One entry of a plug-in's command catalogue.</summary>
    public class PluginCommand
    {
        public long Id { get; set; }
        public string Name { get; set; }
        public Type DataType { get; set; }
        public Type EditorType { get; set; }
    }

    /// <summary>
    /// Stores plug-in objects as XML (XmlSerializer). The root carries the object's type, so an item read
    /// back as a base type (e.g. BaseCommand) comes back as the type it was written as.
    /// </summary>
    public static class IntegrationSerializeHelper
    {
        const string TypeAttribute = "storedType";

        public static string SerializeItem(object item)
        {
            if (item == null) return null;
            var type = item.GetType();
            var doc = new XDocument();
            using (var writer = doc.CreateWriter())
                new XmlSerializer(type).Serialize(writer, item);
            doc.Root.SetAttributeValue(TypeAttribute, type.FullName + ", " + type.Assembly.GetName().Name);
            return doc.ToString();
        }

        /// <summary>Default for an empty string.</summary>
        public static T DeserializeItem<T>(string xml)
        {
            if (string.IsNullOrWhiteSpace(xml)) return default(T);
            var root = XElement.Parse(xml);
            var stored = (string)root.Attribute(TypeAttribute);
            var type = stored == null ? typeof(T) : Type.GetType(stored, true);
            using (var reader = root.CreateReader())
                return (T)new XmlSerializer(type).Deserialize(reader);
        }
    }

    public static class InterfaceFactory
    {
        /// <summary>The transition an event value's [AssociatedTransition] names, else the fallback.</summary>
        public static Transitions GetEventType(Enum eventValue, Transitions fallback, DeviceInfo device)
        {
            return EnumAttributes.Get<AssociatedTransitionAttribute>(eventValue)?.Transition ?? fallback;
        }
    }
}
