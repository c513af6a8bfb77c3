// Stand-in of the access-control host program's plug-in API (not the real one): the host's helper
// library as the plug-in calls it, written from the plug-in's calls only.
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Globalization;
using System.Linq;
using System.Reflection;
using System.Threading;
using IXLAVO.Integriti.DbObjects;
using IXLAVO.Integriti.Integration.Interface;
using IXLAVO.Integriti.Integration.Interface.InterfaceTypes;

namespace IXLAVO.Integration.Util
{
    /// <summary>The event transition (host event category) an enum value raises.</summary>
    [AttributeUsage(AttributeTargets.Field)]
    public class AssociatedTransitionAttribute : Attribute
    {
        public AssociatedTransitionAttribute(Transitions transition) { Transition = transition; }
        public Transitions Transition { get; }
    }

    /// <summary>The text the host shows for an enum value.</summary>
    [AttributeUsage(AttributeTargets.Field)]
    public class DisplayLabelAttribute : Attribute
    {
        public DisplayLabelAttribute(string label) { Label = label; }
        public string Label { get; }
    }

    static class EnumAttributes
    {
        public static T Get<T>(Enum value) where T : Attribute
        {
            return value.GetType().GetField(value.ToString())?.GetCustomAttribute<T>();
        }

        public static string Label(Enum value) => Get<DisplayLabelAttribute>(value)?.Label ?? value.ToString();
    }

    /// <summary>Shows enum values by their [DisplayLabel].</summary>
    public class EnumDisplayConverter : EnumConverter
    {
        public EnumDisplayConverter(Type type) : base(type) { }

        public override object ConvertTo(ITypeDescriptorContext context, CultureInfo culture, object value, Type destinationType)
        {
            if (destinationType == typeof(string) && value is Enum e) return EnumAttributes.Label(e);
            return base.ConvertTo(context, culture, value, destinationType);
        }
    }

    public static class TransitionConverter
    {
        /// <summary>The transitions every device has.</summary>
        public static List<Transitions> GetDeviceTransitions()
        {
            return new List<Transitions> { Transitions.DEVICE_STATUS, Transitions.APPLICATION_STATUS };
        }

        /// <summary>The [AssociatedTransition] of each value of an event enum, in declaration order.</summary>
        public static List<Transitions> GetValidTransitions(Type eventEnum, DeviceType deviceType)
        {
            return eventEnum.GetFields(BindingFlags.Public | BindingFlags.Static)
                .Select(f => f.GetCustomAttribute<AssociatedTransitionAttribute>())
                .Where(a => a != null)
                .Select(a => a.Transition)
                .ToList();
        }
    }

    /// <summary>A plug-in's command catalogue, read from its command enum's attributes.</summary>
    public static class CommandManager
    {
        public static List<PluginCommand> GetPluginCommands(Type commandEnum, DeviceType deviceType)
        {
            return Enum.GetValues(commandEnum).Cast<Enum>()
                .Where(c => EnumAttributes.Get<CommandSupportedDeviceTypesAttribute>(c)?.DeviceTypes.Contains(deviceType) == true)
                .Select(c => new PluginCommand
                {
                    Id = Convert.ToInt64(c),
                    Name = EnumAttributes.Label(c),
                    DataType = EnumAttributes.Get<CommandDataTypeAttribute>(c)?.DataType,
                    EditorType = RetrieveCommandEditorType(c)
                })
                .ToList();
        }

        /// <summary>The command's own edit control, or null for the host's default editor.</summary>
        public static Type RetrieveCommandEditorType(Enum command)
        {
            return EnumAttributes.Get<CommandEditControlTypeAttribute>(command)?.ControlType;
        }

        /// <summary>The command's data: the given data when it is of the command's data type, else a new one.</summary>
        public static object CreateCommandUsingCommandId(Enum command, BaseCommand data)
        {
            var dataType = EnumAttributes.Get<CommandDataTypeAttribute>(command)?.DataType;
            if (dataType == null) throw new ArgumentException("Unknown command " + command);
            return dataType.IsInstanceOfType(data) ? data : Activator.CreateInstance(dataType);
        }
    }

    /// <summary>Objects a plug-in registers with the host, by key.</summary>
    public class RegistrationDataBag
    {
        public static RegistrationDataBag Instance { get; } = new RegistrationDataBag();

        readonly Dictionary<string, object> _items = new Dictionary<string, object>();

        public void Register(string key, object item)
        {
            lock (_items) _items[key] = item;
        }

        public void Unregister(string key, object item)
        {
            lock (_items)
                if (_items.TryGetValue(key, out var registered) && registered == item) _items.Remove(key);
        }

        public bool IsRegistered(string key)
        {
            lock (_items) return _items.ContainsKey(key);
        }
    }

    /// <summary>Base of the state a plug-in keeps for a persisted connection.</summary>
    public class ConnectionDetails
    {
        public Guid Id { get; set; }
        public DeviceInfo DeviceInfo { get; set; }
        public LoggingOracle Logger { get; set; }
    }

    /// <summary>A device's session with the host, to which long operations attach their cancellation.</summary>
    public class IntegrationSession
    {
        readonly CancellationTokenSource _cancellation = new CancellationTokenSource();

        /// <summary>A cancellation linked to the session's, for one operation.</summary>
        public IDisposable NewCancellationAttachment(LoggingOracle loggingOracle)
        {
            return CancellationTokenSource.CreateLinkedTokenSource(_cancellation.Token);
        }
    }

    public static class UtilHelpers
    {
        /// <summary>A new child device; its ShortName keys it under its parent, ExternalId holds its id.</summary>
        public static DeviceInfo CreateChildDevice(string parentShortName, long externalId, string name, DeviceType deviceType)
        {
            return new DeviceInfo
            {
                ShortName = parentShortName + "." + externalId,
                ExternalId = externalId.ToString(CultureInfo.InvariantCulture),
                Name = name,
                DeviceType = deviceType
            };
        }
    }

    public static class DeviceHelper
    {
        public static DeviceCapabilities GetDefaultCameraCapabilities() => new DeviceCapabilities();
    }

    /// <summary>Turns the host's plain PTZ calls into PTZ requests.</summary>
    public static class PtzCommandTokeniser
    {
        public static AdvancedCCTVPtzControlRequest Convert(DeviceInfo camera, PtzCommand command, bool stop)
        {
            return new AdvancedCCTVPtzControlRequest(camera, command, stop, null);
        }

        public static AdvancedCCTVPtzControlRequest Convert(DeviceInfo camera, string preset)
        {
            return new AdvancedCCTVPtzControlRequest(camera, PtzCommand.Select, false, preset);
        }
    }

    public static class Constants
    {
        public const string UnsupportedPtzInstruction = "PTZ instruction {0} is not supported by camera {1}";
        public const string PresetIdDoesNotExistLog = "PTZ preset {0} does not exist";
    }

    public static class RecorderConstants
    {
        public const string RecordingCommandNotSupportedCameraType = "Recording command {0} is not supported for camera {1}";
    }
}
