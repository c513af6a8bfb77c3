/*
 * Integration tests that run the plug-in's recorder jobs against the service the shared fixture
 * starts: device and child refresh, the persisted connection, system-log polling and the two
 * commands. They call the entry points that come after the licence check. A recorder device
 * carries serialised recorder data that points at the local service. RefreshedRecorder adds what a
 * host holds after refreshing it. The connection tests register that recorder through the
 * connection manager, read the connection's logger, and stop it in finally so a later test does
 * not meet a connection left over.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Reflection;
using System.Threading;
using IXLAVO.Integration.Util;
using IXLAVO.Integriti.Integration.Interface;
using IXLAVO.Integriti.Integration.Interface.InterfaceTypes;
using PanasonicVideoInsightCCTVPlugin;
using PanasonicVideoInsightCCTVPlugin.PluginDescription;
using Xunit;
using Connection = PanasonicVideoInsightCCTVPlugin.PluginDescription.PanasonicVideoInsightPersistedConnection;

// The plug-in's jobs against the started service, entered where the host arrives after each licence check.
[Collection("Service")]
public class ConnectedJobTests
{
    readonly ServiceFixture _service;

    public ConnectedJobTests(ServiceFixture service) { _service = service; }

    /// <summary>
    /// Recorder data goes into Attributes in serialised form, as the host stores it.
    /// LogLookupFrequency 1 makes the logs be read every second instead of the default ten, so the
    /// polling tests finish quickly. A new Guid on each call keeps each test's connection separate.
    /// The method is internal so that ViewerTests can use it as a camera's parent.
    /// </summary>
    internal static DeviceInfo Recorder(string user = "admin", string password = "admin123")
    {
        var data = new PanasonicVideoInsightRecorderData { LogLookupFrequency = 1 };
        data.FromConnectDetails(new RecorderConnectionDetails { Address = "127.0.0.1", Port = ServiceFixture.ServicePort, Username = user, Password = password });
        return new DeviceInfo { Id = Guid.NewGuid(), DeviceType = DeviceType.Recorder, Name = "Recorder", ShortName = "VI", Attributes = IntegrationSerializeHelper.SerializeItem(data) };
    }

    /// <summary>A recorder as the host keeps it after refreshing it and its children (plus any cameras given).</summary>
    static DeviceInfo RefreshedRecorder(string user = "admin", string password = "admin123", params DeviceInfo[] moreCameras)
    {
        var recorder = Recorder(user, password);
        // The device refresh stores the learnt servers and trigger rules back into
        // recorder.Attributes.
        PanasonicVideoInsightRefreshDevice.RefreshDeviceLicensed(recorder);
        recorder.ChildDevices = PanasonicVideoInsightRefreshChildDevices.RefreshChildDevicesLicensed(recorder).Concat(moreCameras).ToList();
        // As the host does, each camera's Index is set to its numeric ExternalId and its
        // ParentDevice points back at the recorder. long.Parse throws for an extra camera whose
        // ExternalId is not a number.
        recorder.ChildDevices.ForEach(c => { c.Index = long.Parse(c.ExternalId); c.ParentDevice = recorder; });
        return recorder;
    }

    /// <summary>
    /// Deserialises the Attributes again, so a test sees what a refresh stored.
    /// </summary>
    static PanasonicVideoInsightRecorderData Data(DeviceInfo recorder) =>
        IntegrationSerializeHelper.DeserializeItem<PanasonicVideoInsightRecorderData>(recorder.Attributes);

    /// <summary>
    /// Takes a snapshot while holding the list's own lock. These lists are filled from the
    /// connection's threads, so enumerating the live list could fail if an item were added
    /// meanwhile.
    /// </summary>
    static List<T> Copy<T>(List<T> list) { lock (list) return list.ToList(); }

    [Fact]
    public void RefreshChildDevicesGivesOneCameraDevicePerCameraOfTheUsersView()
    {
        var children = PanasonicVideoInsightRefreshChildDevices.RefreshChildDevicesLicensed(Recorder());
        var operatorsChildren = PanasonicVideoInsightRefreshChildDevices.RefreshChildDevicesLicensed(Recorder("operator", "operator123"));

        // ShortName is the recorder's ShortName "VI", a dot and the camera id. For example, camera
        // 2 gives "VI.2".
        Assert.Equal(new[] { ("1", "VI.1", "Lobby"), ("2", "VI.2", "Parking PTZ"), ("3", "VI.3", "Loading Dock"), ("4", "VI.4", "Warehouse") },
            children.Select(c => (c.ExternalId, c.ShortName, c.Name)));
        Assert.All(children, c => Assert.Equal(DeviceType.Camera, c.DeviceType));
        // The operator user's view holds only camera 1, while admin sees all four.
        Assert.Equal("1", Assert.Single(operatorsChildren).ExternalId);
    }

    [Fact]
    public void RefreshDeviceFillsTriggerRulesAndTheirCommandsFromTheTasks()
    {
        var recorder = Recorder();

        PanasonicVideoInsightRefreshDevice.RefreshDeviceLicensed(recorder);

        var data = Data(recorder);
        // Each of the service's two tasks becomes both a trigger rule and a ready-made TriggerRule
        // command with the same id and name.
        var tasks = new[] { (1L, "Front gate alarm"), (2L, "Dock door opened") };
        Assert.Equal(tasks, data.TriggerRules.Select(r => (r.PanasonicVIRuleId, r.PanasonicVIRuleName)));
        Assert.Equal(tasks, data.TriggerRuleCommands.Select(c => (c.Id, c.Rule.PanasonicVIRuleName)));
        Assert.Equal(new[] { 1L, 2L }, data.Servers.Select(s => s.ID));
    }

    [Fact]
    public void ThePersistedConnectionLogsInAndSetsEachCameraStateFromItsServersStatus()
    {
        // The fixture's recording servers hold cameras 1,2 and 3,4, so camera 5 is reported by
        // none of them.
        var unreported = new DeviceInfo { DeviceType = DeviceType.Camera, ExternalId = "5", Name = "Inactive" };
        var recorder = RefreshedRecorder(moreCameras: unreported);
        PanasonicVideoInsightRecorderDataConnectionManager.Instance.RegisterRecorder(null, recorder);
        try
        {
            // This is read straight after registering. A successful login puts the connection in
            // s_activePersistedConnections under the recorder's Id, while the wrong-password test
            // shows a failed one is absent.
            var log = Connection.s_activePersistedConnections[recorder.Id].Logger;
            Assert.Contains(Copy(log.Entries), e => e.Contains("Successfully connected"));

            // Waits up to 20 s for the four served cameras to be set to Standby, the state given
            // with the reason "Camera is recording".
            Assert.True(SpinWait.SpinUntil(() => Copy(log.DeviceStates).Count(s => s.State == DeviceState.Standby) == 4, 20000));
            Assert.All(Copy(log.DeviceStates).Where(s => s.State == DeviceState.Standby), s => Assert.Equal("Camera is recording", s.Reason));
            // A camera no server reports keeps the state it was given at the start.
            Assert.Equal(DeviceState.Online, Assert.Single(Copy(log.DeviceStates), s => s.Device == unreported).State);
        }
        finally { PanasonicVideoInsightRecorderDataConnectionManager.Instance.StopRecorderConnection(recorder.Id); }
    }

    [Fact]
    public void ThePersistedConnectionQueuesOneEventPerNewSystemLogOfItsServers()
    {
        var recorder = RefreshedRecorder();
        PanasonicVideoInsightRecorderDataConnectionManager.Instance.RegisterRecorder(null, recorder);
        try
        {
            var log = Connection.s_activePersistedConnections[recorder.Id].Logger;
            // Two seconds ahead of now, so the added rows lie after the moment the connection was
            // registered.
            var time = DateTime.Now.AddSeconds(2);
            // Two entries at one time, on both servers: both are reported, once, however often the logs are read again.
            _service.AddSystemLog(1, 1, 30, "Door forced", time);
            // Camera id 0 stands for a log with no camera.
            _service.AddSystemLog(2, 0, 4, "Service restarted", time);
            Assert.True(SpinWait.SpinUntil(() => Copy(log.QueuedEvents).Count == 2, 10000));
            // About three more reads at one per second, to show the two entries are not queued
            // again.
            Thread.Sleep(3000);
            // Log type 77 has no named kind, so the event is reported under the integration event
            // type and named by the number itself.
            _service.AddSystemLog(2, 4, 77, "Unknown kind", time.AddSeconds(1));
            Assert.True(SpinWait.SpinUntil(() => Copy(log.QueuedEvents).Count == 3, 10000));
            Thread.Sleep(2000);

            // Sorted by description so the positions in each following assertion line up: Door
            // forced, Service restarted, Unknown kind.
            var events = Copy(log.QueuedEvents).OrderBy(e => e.Description).ToList();
            Assert.Equal(new[] { "Door forced", "Service restarted", "Unknown kind" }, events.Select(e => e.Description));
            // Type 30 becomes an alarm event, type 4 an application status, and 77 an integration
            // event.
            Assert.Equal(new[] { Transitions.ALARM_EVENT_TYPES, Transitions.APPLICATION_STATUS, Transitions.INTEGRATION_EVENT_TYPES }, events.Select(e => e.Transition).ToArray());
            Assert.Equal(new[] { "Alarms", "ApplicationStatus", "77" }, events.Select(e => e.EventName));
            // Camera 0 resolves to no camera. Cameras 1 and 4 resolve to the refreshed child with
            // that ExternalId, whichever server logged them.
            Assert.Equal(new[] { "1", null, "4" }, events.Select(e => e.Camera?.ExternalId));
            Assert.All(events, e => Assert.Same(recorder, e.Recorder));
        }
        finally { PanasonicVideoInsightRecorderDataConnectionManager.Instance.StopRecorderConnection(recorder.Id); }
    }

    [Fact]
    public void LogsAddedLaterAtTheLatestReportedTimeAreReportedOnceEach()
    {
        var recorder = RefreshedRecorder();
        PanasonicVideoInsightRecorderDataConnectionManager.Instance.RegisterRecorder(null, recorder);
        try
        {
            var log = Connection.s_activePersistedConnections[recorder.Id].Logger;
            var time = DateTime.Now.AddSeconds(2);
            // Logs of one time are read server by server: "Second" (server 2) comes after the reported "First".
            _service.AddSystemLog(1, 0, 4, "First", time);
            Assert.True(SpinWait.SpinUntil(() => Copy(log.QueuedEvents).Count == 1, 10000));
            _service.AddSystemLog(2, 0, 4, "Second", time);
            Assert.True(SpinWait.SpinUntil(() => Copy(log.QueuedEvents).Count == 2, 10000));
            // Back on server 1 at the same time as "First". It must still be reported, and only
            // once.
            _service.AddSystemLog(1, 0, 4, "Third", time);
            Assert.True(SpinWait.SpinUntil(() => Copy(log.QueuedEvents).Count == 3, 10000));
            // Three more read cycles before checking that nothing was queued twice and the order
            // held.
            Thread.Sleep(3000);

            Assert.Equal(new[] { "First", "Second", "Third" }, Copy(log.QueuedEvents).Select(e => e.Description));
        }
        finally { PanasonicVideoInsightRecorderDataConnectionManager.Instance.StopRecorderConnection(recorder.Id); }
    }

    [Fact]
    public void StoppingThePersistedConnectionEndsItsMonitoring()
    {
        var recorder = RefreshedRecorder();
        PanasonicVideoInsightRecorderDataConnectionManager.Instance.RegisterRecorder(null, recorder);
        // Taken before stopping, so its monitor thread can be joined afterwards.
        var connection = Connection.s_activePersistedConnections[recorder.Id];

        PanasonicVideoInsightRecorderDataConnectionManager.Instance.StopRecorderConnection(recorder.Id);

        Assert.False(Connection.PersistedConnectionEnabled(recorder.Id));
        // Allows up to 40 s for the monitor thread to end after the stop.
        Assert.True(connection.EventMonitorThread.Join(TimeSpan.FromSeconds(40)));
    }

    [Fact]
    public void AWrongPasswordLeavesTheConnectionIdleAndRetriesIt()
    {
        var recorder = Recorder("admin", "wrong");
        PanasonicVideoInsightRecorderDataConnectionManager.Instance.RegisterRecorder(null, recorder);
        try
        {
            // The connection stays enabled even though its login failed; only it is not in the
            // active table.
            Assert.True(Connection.PersistedConnectionEnabled(recorder.Id));
            Assert.False(Connection.s_activePersistedConnections.ContainsKey(recorder.Id));
            // s_idleConnections is private, so reflection fetches it. A connection that failed to
            // log in is kept there with its own logger.
            var idle = (Dictionary<Guid, Connection.PanasonicVideoInsightConnectionDetails>)typeof(Connection)
                .GetField("s_idleConnections", BindingFlags.NonPublic | BindingFlags.Static).GetValue(null);
            var log = idle[recorder.Id].Logger;
            // Two "Unauthorized" failures within 20 s show the login is tried again rather than
            // given up after the first attempt.
            Assert.True(SpinWait.SpinUntil(() => Copy(log.Entries).Count(e => e.Contains("Failed to connect") && e.Contains("Unauthorized")) == 2, 20000));
        }
        finally { PanasonicVideoInsightRecorderDataConnectionManager.Instance.StopRecorderConnection(recorder.Id); }
    }

    [Fact]
    public void SystemLogsOfAllTheRecordersServersComeNewestFirst()
    {
        var data = Data(RefreshedRecorder());
        using (var requests = new PanasonicVideoInsightRequestManager(LoggingOracle.GetLoggingOracle("test", null), data))
        {
            // DateTimeOffset.MinValue asks for every log. Ids up to 5 are kept so the check rests
            // on the sample rows only.
            var sample = requests.GetSystemLogs(DateTimeOffset.MinValue).Where(l => l.LogID <= 5);
            // Logs of both servers are merged, and the order 5, 4, 2, 3, 1 follows the log time,
            // not the id.
            Assert.Equal(new[] { 5L, 4, 2, 3, 1 }, sample.Select(l => l.LogID));
        }
    }

    [Fact]
    public void TriggerRuleFiresTheTaskOnItsServer()
    {
        // A HOST device is the type that carries the TriggerRule command. Its parent recorder
        // tells the invoker which service to call.
        var host = new DeviceInfo { DeviceType = DeviceType.HOST, Name = "Gate", ParentDevice = Recorder() };
        var command = new PanasonicVITriggerRuleCommandData { Id = 1, Rule = new PanasonicVIRule { PanasonicVIRuleId = 1, PanasonicVIRuleName = "Front gate alarm" } };

        Assert.True(PanasonicVideoInsightCommandInvoker.InvokeCommandLicensed(host, PanasonicVideoInsightCommandType.TriggerRule, command));

        // Task 1 reaches the recording server on port 41001 as an external-event command logged
        // with Int1=3 and Int2=1.
        Assert.NotNull(_service.WaitForLog(41001, "CMD_TRIGGER_EXTERNAL_EVENT", "Int1=3 Int2=1"));
    }

    [Fact]
    public void PtzPresetSendsTheCameraToThePreset()
    {
        // Camera 2 belongs to the server on 41001, the one started with cameras 1,2, so the preset
        // command is logged there.
        var camera = new DeviceInfo { DeviceType = DeviceType.CCTV, ExternalId = "2", Name = "Parking PTZ", ParentDevice = Recorder() };

        Assert.True(PanasonicVideoInsightCommandInvoker.InvokeCommandLicensed(camera, PanasonicVideoInsightCommandType.PtzPreset, new PanasonicVideoInsightPtzCommandData { Uri = 3 }));

        Assert.NotNull(_service.WaitForLog(41001, "CMD_TYPE_PTZ_COMMAND", "Int1=2", "Str1=RecallPreset Str2=3 "));
    }
}
