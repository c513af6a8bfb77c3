// Stand-in of the access-control host program's plug-in API (not the real one): the plain data types and
// enumerations the host hands to a plug-in, written from the plug-in's calls only.
using System;
using System.Collections.Generic;
using System.Linq;
using System.Windows.Forms;

namespace IXLAVO.Integriti.Integration.Interface.InterfaceTypes
{
    public enum DeviceType { Recorder, Camera, CCTV, HOST, Sensor }

    public enum DeviceState { Online, Standby, Error }

    public enum ProcessorType { VideoIntegration }

    public enum AudioCommand { None }

    public enum ExportCommand { None }

    public enum StreamMode { Live, Playback }

    [Flags]
    public enum PlaybackCommand
    {
        None = 0,
        Play = 1 << 0, Pause = 1 << 1, PausePlayback = 1 << 2, Step = 1 << 3, StepForward = 1 << 4,
        FastForward = 1 << 5, Rewind = 1 << 6, Reverse = 1 << 7, Forward = 1 << 8, PlayTo = 1 << 9,
        Skip = 1 << 10, SkipToPrevious = 1 << 11, SkipToNext = 1 << 12,
        DigitalZoomIn = 1 << 13, DigitalZoomOut = 1 << 14, DigitalZoomOff = 1 << 15
    }

    [Flags]
    public enum PtzCommand
    {
        None = 0,
        UpLeft = 1 << 0, Up = 1 << 1, UpRight = 1 << 2, Left = 1 << 3, Right = 1 << 4,
        DownLeft = 1 << 5, Down = 1 << 6, DownRight = 1 << 7, ZoomIn = 1 << 8, ZoomOut = 1 << 9,
        Focus_Near = 1 << 10, Focus_Far = 1 << 11, Iris_Open = 1 << 12, Iris_Close = 1 << 13,
        Select = 1 << 14, Home = 1 << 15, Move = 1 << 16, AF_AI = 1 << 17,
        PtzMoveAbsolute = 1 << 18, PtzMoveContinuous = 1 << 19, PtzMoveRelative = 1 << 20, PtzStop = 1 << 21,
        PtzToPreset = 1 << 22, PtzZoomIn = 1 << 23, PtzZoomOut = 1 << 24, PtzZoomStop = 1 << 25
    }

    /// <summary>A device as the host stores it; Attributes holds the plug-in's serialised settings.</summary>
    public class DeviceInfo
    {
        public Guid Id { get; set; }
        public DeviceType DeviceType { get; set; }
        public string Name { get; set; }
        public string ShortName { get; set; }
        /// <summary>The device's id on the plug-in's side.</summary>
        public string ExternalId { get; set; }
        public long Index { get; set; }
        public string Attributes { get; set; }
        public DeviceInfo ParentDevice { get; set; }
        public List<DeviceInfo> ChildDevices { get; set; } = new List<DeviceInfo>();

        /// <summary>The cameras among the device's children.</summary>
        public List<DeviceInfo> GetAdvancedCameraListForMonitoring()
        {
            return ChildDevices.Where(d => d.DeviceType == DeviceType.Camera).ToList();
        }
    }

    /// <summary>What the host's default configuration editor shows for a recorder.</summary>
    public class RecorderConnectionDetails
    {
        public string Address { get; set; }
        public int Port { get; set; }
        public string Username { get; set; }
        public string Password { get; set; }
    }

    public class PtzPresetDetails
    {
        public PtzPresetDetails() { }
        public PtzPresetDetails(string preset, string presetName) { Preset = preset; PresetName = presetName; }
        public string Preset { get; set; }
        public string PresetName { get; set; }
    }

    public class DeviceCapabilities
    {
        public bool PtzSupported { get; set; }
        public List<PtzPresetDetails> PtzPresets { get; private set; } = new List<PtzPresetDetails>();
        public PtzCommand MinLiveResolutionCommands { get; private set; }
        public PlaybackCommand PlaybackSpeeds { get; private set; }
        public List<double> PlaybackSpeedList { get; private set; } = new List<double>();

        public void SetMinLiveResolution(PtzCommand commands) { MinLiveResolutionCommands = commands; }
        public void SetPtzPresets(List<PtzPresetDetails> presets) { PtzPresets = presets; }
        public void SetPlaybackSpeeds(PlaybackCommand commands) { PlaybackSpeeds = commands; }
        public void SetPlaybackSpeedList(List<double> speeds) { PlaybackSpeedList = speeds; }
    }

    public class AdvancedCCTVPlaybackControlRequest
    {
        public PlaybackCommand Command { get; set; }
        /// <summary>MinValue: no time given.</summary>
        public DateTimeOffset Time { get; set; }
    }

    public class AdvancedCCTVPtzControlRequest
    {
        readonly DeviceInfo _camera;
        readonly PtzCommand _command;
        readonly bool _stop;
        readonly string _parameter;

        public AdvancedCCTVPtzControlRequest(DeviceInfo camera, PtzCommand command, bool stop, string parameter)
        {
            _camera = camera; _command = command; _stop = stop; _parameter = parameter;
        }

        public DeviceInfo GetCamera() { return _camera; }
        public PtzCommand GetPtzCommand() { return _command; }
        /// <summary>True when the operator released the control (stop the move).</summary>
        public bool GetStopFlag() { return _stop; }
        /// <summary>The preset asked for by a Select.</summary>
        public string GetParameter() { return _parameter; }
    }

    public class ExportCCTVFootageRequest
    {
        readonly DeviceInfo _camera;
        readonly ExportCommand _command;

        public ExportCCTVFootageRequest(DeviceInfo camera, ExportCommand command) { _camera = camera; _command = command; }

        public DeviceInfo GetCamera() { return _camera; }
        public ExportCommand GetExportCommand() { return _command; }
    }

    public class ExportCCTVFootageResult { }

    /// <summary>How a viewer asks the host to move its window.</summary>
    public interface IViewerNotification
    {
        void PopOut();
        void AttachToScreen();
    }

    public interface IDeviceViewer { bool InitialiseUI(Control parentPanel, IViewerNotification notifier); }

    public interface ICCTVVideoViewer { void SendLiveCommand(); }

    public interface ICCTVPlaybackControl
    {
        void GotoPlaybackTime(DateTime time, bool startPlayback);
        void SendPlaybackCommand(PlaybackCommand command);
        PlaybackCommand GetPlaybackMode();
    }

    public interface IAdvancedCCTVPlaybackControl { void SendPlaybackCommand(AdvancedCCTVPlaybackControlRequest request); }

    public interface ICCTVPtzControl
    {
        void SendPtzCommand(PtzCommand command, int argument);
        void GotoPtzPreset(int preset);
    }

    public interface IAdvancedCCTVPtzControl { void SendPTZCommand(AdvancedCCTVPtzControlRequest request); }

    public interface ISpecifyDeviceCapabilities { DeviceCapabilities GetDeviceCapabilities(DeviceInfo deviceInfo); }
}
