// Stand-in of the access-control host program's plug-in API (not the real one): the attributes that
// describe a plug-in's commands as the host stores them.
using System;
using IXLAVO.Integriti.Integration.Interface.InterfaceTypes;

namespace IXLAVO.Integriti.DbObjects
{
    /// <summary>The command's data type (derived from BaseCommand).</summary>
    [AttributeUsage(AttributeTargets.Field)]
    public class CommandDataTypeAttribute : Attribute
    {
        public CommandDataTypeAttribute(Type dataType) { DataType = dataType; }
        public Type DataType { get; }
    }

    /// <summary>The device types the command is offered for.</summary>
    [AttributeUsage(AttributeTargets.Field)]
    public class CommandSupportedDeviceTypesAttribute : Attribute
    {
        public CommandSupportedDeviceTypesAttribute(params DeviceType[] deviceTypes) { DeviceTypes = deviceTypes; }
        public DeviceType[] DeviceTypes { get; }
    }

    /// <summary>The command's own edit control.</summary>
    [AttributeUsage(AttributeTargets.Field)]
    public class CommandEditControlTypeAttribute : Attribute
    {
        public CommandEditControlTypeAttribute(Type controlType) { ControlType = controlType; }
        public Type ControlType { get; }
    }
}
