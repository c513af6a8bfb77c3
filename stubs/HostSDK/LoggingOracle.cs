// Stand-in of the access-control host program's plug-in API (not the real one): the host's logger as the
// plug-in calls it. Every line goes to the host's log (System.Diagnostics.Trace) and is kept in Entries;
// device states and queued events are kept where the host (or a test) reads them.
using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.Linq;
using IXLAVO.Integriti.Integration.Interface;
using IXLAVO.Integriti.Integration.Interface.InterfaceTypes;

namespace IXLAVO.Integration.Util
{
    public class LoggingOracle
    {
        public enum LogMessageType { Information, Warning, Error }

        public enum DebugLevels { Normal, Detailed, Verbose }

        readonly string _name;
        readonly string _context;

        public List<string> Entries { get; } = new List<string>();
        public List<(DeviceInfo Device, DeviceInfo Recorder, DeviceState State, string Reason)> DeviceStates { get; } =
            new List<(DeviceInfo, DeviceInfo, DeviceState, string)>();
        public List<(DeviceInfo Camera, DeviceInfo Recorder, string Description, string EventName, Transitions Transition, DateTimeOffset Time)> QueuedEvents { get; } =
            new List<(DeviceInfo, DeviceInfo, string, string, Transitions, DateTimeOffset)>();

        LoggingOracle(string name, string context)
        {
            _name = name;
            _context = context;
        }

        /// <param name="context">Added to each line (e.g. the recorder's address); may be null.</param>
        public static LoggingOracle GetLoggingOracle(string name, IHostInterface host, string context = null)
        {
            return new LoggingOracle(name, context);
        }

        public void Write(LogMessageType type, string message)
        {
            var line = $"{DateTime.Now:O} {type} [{_name}{(_context == null ? "" : " " + _context)}] {message}";
            lock (Entries) Entries.Add(line);
            Trace.WriteLine(line);
        }

        static string Describe(DeviceInfo device) => device == null ? "(no device)" : $"{device.DeviceType} '{device.Name}' ({device.ExternalId})";

        public void LogInformation(DebugLevels level, string message) => Write(LogMessageType.Information, $"({level}) {message}");
        public void LogInformation(DeviceInfo device, string message) => Write(LogMessageType.Information, $"{Describe(device)}: {message}");
        public void LogWarning(DeviceInfo device, string message) => Write(LogMessageType.Warning, $"{Describe(device)}: {message}");
        public void LogError(string message) => Write(LogMessageType.Error, message);
        public void LogError(string message, Exception exception) => Write(LogMessageType.Error, $"{message}: {exception}");
        public void LogError(DeviceInfo device, string message, Exception exception) => Write(LogMessageType.Error, $"{Describe(device)}: {message}: {exception}");
        public void LogDebug(string message, Exception exception) => Write(LogMessageType.Information, $"(Verbose) {message}: {exception}");
        public void Log(DeviceInfo device, string message) => LogInformation(device, message);
        public void RecordInfo(DeviceInfo device, string subject, string message) => LogInformation(device, $"{subject}: {message}");
        public void RecordProviderTxrCommand(DeviceInfo provider) => LogInformation(provider, "command sent");
        public void RecordProviderRxrCommand(DeviceInfo provider) => LogInformation(provider, "command done");

        public void LogIntegrationDevice(DeviceInfo device) => LogInformation(device, "integration device");
        public void LogParentDevice(DeviceInfo device) => LogInformation(device, "parent device");
        public void LogDeviceRefresh(DeviceInfo device) => LogInformation(device, "refreshing device");
        public void LogDeviceRefreshCompleted(DeviceInfo device, Dictionary<string, int> counts) =>
            LogInformation(device, "device refreshed: " + string.Join(", ", counts.Select(c => $"{c.Key} {c.Value}")));
        public void LogChildDeviceRefresh(DeviceInfo device) => LogInformation(device, "refreshing child devices");
        public void LogChildDevicesObtained(DeviceInfo device, int count) => LogInformation(device, $"{count} child devices obtained");
        public void LogChildDeviceRefreshCompleted(DeviceInfo device, string shortName, List<DeviceInfo> children) =>
            LogInformation(device, $"child devices of {shortName} refreshed: {children.Count}");

        public void LogInitialiseUI(DeviceInfo device) => LogInformation(device, "viewer UI initialised");
        public void LogConnect(DeviceInfo device) => LogInformation(device, "viewer connected");
        public void LogDestroyConnection(DeviceInfo device) => LogInformation(device, "viewer connection destroyed");
        public void LogSendLiveCommand(DeviceInfo device) => LogInformation(device, "live");
        public void LogSendPlaybackCommand(DeviceInfo device, PlaybackCommand command) => LogInformation(device, $"playback command {command}");
        public void LogSendPlaybackTime(DeviceInfo device, DateTimeOffset time) => LogInformation(device, $"playback time {time:O}");
        public void LogSendPtzCommand(DeviceInfo device, AdvancedCCTVPtzControlRequest request) =>
            LogInformation(device, $"PTZ {request.GetPtzCommand()}{(request.GetStopFlag() ? " stop" : "")} {request.GetParameter()}");

        /// <summary>Sets a device's state in the host.</summary>
        public void UpdateDeviceState(DeviceInfo device, DeviceInfo recorder, DeviceState state, string reason)
        {
            lock (DeviceStates) DeviceStates.Add((device, recorder, state, reason));
            LogInformation(device, $"state {state}: {reason}");
        }

        /// <summary>Queues an event for the host to raise.</summary>
        public void QueueEvent(DeviceInfo camera, DeviceInfo recorder, string description, string eventName, Transitions transition, DateTimeOffset time)
        {
            lock (QueuedEvents) QueuedEvents.Add((camera, recorder, description, eventName, transition, time));
            LogInformation(camera ?? recorder, $"event {eventName} ({transition}) at {time:O}: {description}");
        }
    }
}
