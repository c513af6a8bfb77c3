/*
 * Unit tests of the plug-in description that need no service. Each licensed entry (Initialize, the
 * persisted connection, both refreshes and InvokeCommand) must throw LicenseException here. The
 * remaining tests check the device types, capabilities, supported transitions, the default
 * settings editor's round trip, and the command catalogue with its serialisation. Recorders are
 * built from serialised recorder data, the form in which the host hands them over.
 */
using System.Collections.Generic;
using System.ComponentModel;
using System.Linq;
using IXLAVO.Integration.Util;
using IXLAVO.Integriti.Integration.Interface;
using IXLAVO.Integriti.Integration.Interface.InterfaceTypes;
using PanasonicVideoInsightCCTVPlugin;
using PanasonicVideoInsightCCTVPlugin.PluginDescription;
using Xunit;

// The host calls these members of the description after Initialize, i.e. behind its licence check.
public class DescriptionTests
{
    readonly PanasonicVideoInsightPluginDescription _plugin = new PanasonicVideoInsightPluginDescription();

    /// <summary>
    /// A recorder device whose Attributes hold the given data in serialised form, as the host would
    /// pass it.
    /// </summary>
    static DeviceInfo Recorder(PanasonicVideoInsightRecorderData data) =>
        new DeviceInfo { DeviceType = DeviceType.Recorder, Name = "Recorder", Attributes = IntegrationSerializeHelper.SerializeItem(data) };

    [Fact]
    public void InitializeIsRefusedByTheLicenceCheckAndLeavesThePluginUnregistered()
    {
        // With a null host, Initialize throws LicenseException and leaves no registration under
        // the description's type name. Unload still runs afterwards.
        Assert.Throws<LicenseException>(() => _plugin.Initialize(null));
        Assert.False(RegistrationDataBag.Instance.IsRegistered(nameof(PanasonicVideoInsightPluginDescription)));
        _plugin.Unload();
    }

    [Theory]
    [InlineData("BeginPersistedConnection")]
    [InlineData("RefreshDevice")]
    [InlineData("RefreshChildDevices")]
    [InlineData("InvokeCommand")]
    public void EveryOtherEntryWithALicenceCheckIsRefused(string entry)
    {
        var recorder = Recorder(new PanasonicVideoInsightRecorderData());
        // InvokeCommand is given a device whose parent is the recorder. Command id 3 is
        // TriggerRule, and its data is passed serialised.
        var device = new DeviceInfo { DeviceType = DeviceType.HOST, ParentDevice = recorder };
        var command = IntegrationSerializeHelper.SerializeItem(new PanasonicVITriggerRuleCommandData());
        switch (entry)
        {
            case "BeginPersistedConnection": Assert.Throws<LicenseException>(() => _plugin.BeginPersistedConnection(recorder)); break;
            case "RefreshDevice": Assert.Throws<LicenseException>(() => _plugin.RefreshDevice(recorder)); break;
            case "RefreshChildDevices": Assert.Throws<LicenseException>(() => _plugin.RefreshChildDevices(recorder)); break;
            case "InvokeCommand": Assert.Throws<LicenseException>(() => _plugin.InvokeCommand(device, 3, command)); break;
        }
    }

    [Fact]
    public void DeviceTypes()
    {
        // Only recorders can be created. A recorder's only child type is Camera, and a camera has
        // no child types.
        Assert.Equal(DeviceType.Recorder, Assert.Single(_plugin.GetCreatableDeviceTypes()));
        Assert.Equal(DeviceType.Camera, Assert.Single(_plugin.GetPossibleChildTypes(DeviceType.Recorder)));
        Assert.Empty(_plugin.GetPossibleChildTypes(DeviceType.Camera));
        Assert.True(_plugin.CanHavePersistedConnection(DeviceType.Recorder));
        Assert.False(_plugin.CanRefreshDevice(DeviceType.Camera));
    }

    [Fact]
    public void Capabilities()
    {
        Assert.Equal(AudioCommand.None, _plugin.GetSupportedAudioCommands(DeviceType.Camera));
        Assert.Equal(ExportCommand.None, _plugin.GetSupportedExportCommands(DeviceType.Camera));
        // HasFlag with combined flags is true only if all three flags are set.
        Assert.True(_plugin.GetSupportedPlaybackCommands(DeviceType.Camera).HasFlag(PlaybackCommand.Play | PlaybackCommand.Rewind | PlaybackCommand.SkipToNext));
        Assert.True(_plugin.GetSupportedPtzCommands(DeviceType.Camera).HasFlag(PtzCommand.PtzToPreset | PtzCommand.PtzStop | PtzCommand.PtzZoomIn));
    }

    [Fact]
    public void SupportedTransitionsComeFromTheEventTypesPlusExportCompleteOnce()
    {
        var transitions = _plugin.GetSupportedTransitions();
        // Equal counts before and after Distinct mean no transition is listed twice, so
        // ExportComplete appears once.
        Assert.Equal(transitions.Count, transitions.Distinct().Count());
        Assert.Contains(Transitions.ExportComplete, transitions);
        Assert.Contains(Transitions.ALARM_EVENT_TYPES, transitions);
        Assert.Contains(Transitions.CCTV_EVENT_TYPES, transitions);
        Assert.Contains(Transitions.APPLICATION_STATUS, transitions);
    }

    [Fact]
    public void TheSettingsEditorRoundTripsAddressAndCredentialsAndKeepsTheOtherFields()
    {
        // LogLookupFrequency 42 and the rule stand for fields the editor does not show; the round
        // trip must keep them.
        var data = new PanasonicVideoInsightRecorderData { LogLookupFrequency = 42 };
        data.TriggerRules.Add(new PanasonicVIRule { PanasonicVIRuleId = 7, PanasonicVIRuleName = "Rule 7" });
        var recorder = Recorder(data);

        // The default editor gets only the address, port, user name and password of the stored
        // data.
        var details = (RecorderConnectionDetails)_plugin.RetrieveAttributesForDefaultEditor(recorder);
        details.Address = "127.0.0.1";
        details.Port = 8091;
        details.Username = "admin";
        details.Password = "secret";
        // The edited details are written back into the stored recorder data, which keeps its other
        // fields.
        recorder.Attributes = _plugin.SerializeDeviceAttributes(recorder, details);

        var again = (RecorderConnectionDetails)_plugin.RetrieveAttributesForDefaultEditor(recorder);
        Assert.Equal(("127.0.0.1", 8091, "admin", "secret"), (again.Address, again.Port, again.Username, again.Password));
        var stored = IntegrationSerializeHelper.DeserializeItem<PanasonicVideoInsightRecorderData>(recorder.Attributes);
        Assert.Equal(42, stored.GetLogLookupFrequency());
        Assert.Equal("Rule 7", stored.TriggerRules.Single().PanasonicVIRuleName);
        // A camera gets null, since only a recorder has these attributes.
        Assert.Null(_plugin.SerializeDeviceAttributes(new DeviceInfo { DeviceType = DeviceType.Camera }, details));
    }

    [Fact]
    public void CommandCatalogueNamesEachCommandForItsDeviceTypeWithItsDataAndEditor()
    {
        var ptz = _plugin.GetCommands(new DeviceInfo { DeviceType = DeviceType.CCTV }).Single();
        var rule = _plugin.GetCommands(new DeviceInfo { DeviceType = DeviceType.HOST }).Single();

        // PtzPreset is command 1, with no editor. TriggerRule is command 3, edited by
        // ctlEditEventCommand.
        Assert.Equal((1L, typeof(PanasonicVideoInsightPtzCommandData), null), (ptz.Id, ptz.DataType, ptz.EditorType));
        Assert.Equal((3L, typeof(PanasonicVITriggerRuleCommandData), typeof(ctlEditEventCommand)), (rule.Id, rule.DataType, rule.EditorType));
        Assert.Equal(typeof(ctlEditEventCommand), _plugin.RetrieveCommandEditorType(3));
        // PtzPreset is offered for CCTV devices and TriggerRule for HOST devices; Camera devices
        // offer none.
        Assert.Empty(_plugin.GetCommands(new DeviceInfo { DeviceType = DeviceType.Camera }));
    }

    [Fact]
    public void ACommandRoundTripsThroughSerializePluginObjectAndGetCommand()
    {
        var command = new PanasonicVITriggerRuleCommandData { Id = 5, Rule = new PanasonicVIRule { PanasonicVIRuleId = 5, PanasonicVIRuleName = "Doors" } };

        // Serialised and then rebuilt by GetCommand with id 3, the command comes back with its id
        // and rule intact.
        var back = Assert.IsType<PanasonicVITriggerRuleCommandData>(_plugin.GetCommand(3, _plugin.SerializePluginObject(command)));

        Assert.Equal((5L, 5L, "Doors"), (back.Id, back.Rule.PanasonicVIRuleId, back.Rule.PanasonicVIRuleName));
        // Given null data, id 1 still yields a PtzCommandData instance.
        Assert.IsType<PanasonicVideoInsightPtzCommandData>(_plugin.GetCommand(1, null));
    }
}
