/*
 * Shows one recorder camera's video in a picture box inside a host panel, streams live and
 * recorded frames through a CameraStreamer, and routes pan, tilt and zoom requests either to the
 * recorder or to a digital zoom on the picture. The constructor reads the recorder settings and
 * creates the request manager. InitialiseUI hosts the window and creates the digital PTZ
 * controller that the live, playback, PTZ and teardown calls use, so it has to run first. Connect
 * then looks up the camera and its frame rate, builds the streamer, subscribes to its events and
 * fills in the capabilities. The shared _currentMode field records live or playback and decides
 * whether a playback request seeks and where PTZ commands go. DestroyConnection removes the
 * handlers and disposes the streamer, the window, the PTZ controller and the request manager.
 */
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Linq;
using System.Windows.Forms;
using System.Web;
using Adapters;
using Integration.Common;
using IXLAVO.Integration.Util;
using IXLAVO.Integriti.Integration.Interface;
using IXLAVO.Integriti.Integration.Interface.InterfaceTypes;
using DeviceInfo = IXLAVO.Integriti.Integration.Interface.InterfaceTypes.DeviceInfo;
using LogLevel = Adapters.LogLevel;

namespace PanasonicVideoInsightCCTVPlugin
{
    public class PanasonicVideoInsightVideoViewer : ICCTVVideoViewer, IDeviceViewer, IDeviceConnection, ICCTVPlaybackControl,
        IAdvancedCCTVPlaybackControl, ICCTVPtzControl, IAdvancedCCTVPtzControl, ISpecifyDeviceCapabilities
    {
        #region Helper functions for logging
        /// <summary>
        /// Shows the message and logs the exception, then returns, so the caller carries on; the
        /// authentication-failure handler uses this form.
        /// </summary>
        private void InstanceError(string err, Exception exc)
        {
            _currentControl.SetErrorMessage(err);
            _loggingOracle.LogError("Panasonic Video Insight error", exc);
        }
        /// <summary>
        /// Shows the message and then throws, so the caller's remaining steps never run; Connect
        /// relies on this to stop before it uses a missing camera.
        /// </summary>
        private void InstanceError(string err)
        {
            _currentControl.SetErrorMessage(err);
            throw new Exception(err);
        }
        #endregion


        /// <summary>
        /// The surface the streamer draws into; InitialiseUILicensed adds it to the host panel and
        /// DestroyConnection disposes it.
        /// </summary>
        private PictureBox _videoWindow = new PictureBox();
        private LoggingOracle _loggingOracle;
        /// <summary>
        /// Stays null until SetupCapabilities runs at the end of Connect; GetDeviceCapabilities
        /// hands it back as it is.
        /// </summary>
        private DeviceCapabilities _capabilities = null;
        /// <summary>
        /// Set to Live by SendLiveCommand and to Playback once a playback frame request succeeds;
        /// SendPTZCommand and SendPlaybackCommand branch on it.
        /// </summary>
        private StreamMode _currentMode;
        private IViewerNotification _viewerNotifier;
        private DeviceInfo _info;
        private PanasonicVideoInsightRecorderData _recorderData;
        private CameraStreamer _streamManager;
        private PanasonicVideoInsightRequestManager _api;
        private Camera _currentCamera;
        private VideoErrorControl _currentControl;
        private DigitalPtzController _ptzController;

        /// <summary>
        /// Starts as an empty list rather than null; SetupCapabilities replaces it with the
        /// recorder's presets for a PTZ camera.
        /// </summary>
        List<PtzPreset> _presets = new List<PtzPreset>();

        public PanasonicVideoInsightVideoViewer(DeviceInfo deviceInfo)
        {
            _info = deviceInfo;
            // The recorder's address and credentials come from the parent device's attributes, so
            // cameras under the same parent device get the same recorder settings.
            _recorderData = IntegrationSerializeHelper.DeserializeItem<PanasonicVideoInsightRecorderData>(deviceInfo.ParentDevice.Attributes);

            // The logger is keyed by the recorder address, and the request manager below shares
            // it.
            _loggingOracle = LoggingOracle.GetLoggingOracle("PanasonicVideoInsightIntegration", PluginDescription.PanasonicVideoInsightPluginDescription.HostInterface,
                _recorderData.HttpConnectionOptions.Address);
            _currentControl = new VideoErrorControl();
            _api = new PanasonicVideoInsightRequestManager(_loggingOracle, _recorderData);
        }

        public bool InitialiseUI(Control parentPanel, IViewerNotification notifier)
        {
            _loggingOracle.Log(LogLevel.Debug, "Panasonic Video Insight InitialiseUI");
            ApplicationHideHelper.SetAppHiddenState(PluginDescription.PanasonicVideoInsightPluginDescription.HostInterface, 22, false);
            return InitialiseUILicensed(parentPanel, notifier);
        }

        /// <summary>The UI set-up once the licence check has passed; the host reaches it only through that check.</summary>
        internal bool InitialiseUILicensed(Control parentPanel, IViewerNotification notifier)
        {
            _viewerNotifier = notifier;

            // Create picture box
            _videoWindow.Dock = DockStyle.None;
            _videoWindow.Anchor = AnchorStyles.None;
            // StretchImage scales each frame to the window, so frames fill the panel at any size.
            _videoWindow.SizeMode = PictureBoxSizeMode.StretchImage;
            _videoWindow.Size = parentPanel.Size;
            _videoWindow.Location = new Point(0, 0);

            //Add Control to the panel
            parentPanel.Controls.Add(_videoWindow);

            // Removed in DestroyConnection through _videoWindow.Parent, which still has to be this
            // panel at that point.
            parentPanel.SizeChanged += OnParentPanelSize;

            // hook up some event handlers (do it like this, so they are easily removed later)
            _videoWindow.Click += OnVideoWindowClick;
            _videoWindow.DoubleClick += OnVideoWindowDoubleClick;


            // The error control's messages are shown inside the video window itself.
            _currentControl.InitialiseControlContainer(_videoWindow);

            _loggingOracle.LogInitialiseUI(_info);
            // The digital zoom works on the picture box, so it needs the window created above.
            _ptzController = new DigitalPtzController(_videoWindow);

            return true;
        }

        private void OnParentPanelSize(object sender, EventArgs e)
        {
            var parent = sender as Control;
            // Resizing follows every panel size change, because the window is not docked.
            _videoWindow.Size = parent.Size;                        //Make sure that the copied video window is same size as the 
            _videoWindow.Location = new Point(0, 0);          //display panel, and the location is (0,0) rel to the display panel
        }

        private void OnVideoWindowDoubleClick(object sender, EventArgs e)
        {
            // A double click asks the host to pop the viewer out into its own window.
            _viewerNotifier.PopOut();
        }

        private void OnVideoWindowClick(object sender, EventArgs e)
        {
            // A single click asks the host to attach the viewer back to its screen.
            _viewerNotifier.AttachToScreen();
        }

        public bool Connect(bool wait)
        {
            _loggingOracle.Log(LogLevel.Debug, "Panasonic Video Insight connect");

            // An unknown camera is answered 404 by the service and leaves no camera.
            try { _currentCamera = _api.GetCamera(_info); } catch (HttpException e) when (e.GetHttpCode() == 404) { _currentCamera = null; }
            // InstanceError throws, so a missing camera ends Connect with an exception, and the
            // steps below run only when a camera was found.
            if (_currentCamera==null)
            {
                InstanceError(TranslationHelper.TranslateFormat($"No camera information found in recorder for device: {_info.Name} (recorder: {_info.ParentDevice.Name})"));
            }

            //Send a notification that we are attempting to load the device.
            this._currentControl.SetErrorMessage(string.Format(TranslationHelper.Translate("Opening connection to device. {0}"), _currentCamera?.IPAddress));

            // The camera's frame rate is looked up once per connection and handed to the
            // streamer.
            uint frameRate = (uint)_api.GetStatusForCamera(_currentCamera).FrameRate;

            // The frame rate looked up above is passed to the streamer together with the window,
            // the device and the recorder settings.
            _streamManager = new CameraStreamer(_videoWindow, _info, _recorderData,
                frameRate, _loggingOracle);


            // Each handler added here is removed again in DestroyConnection.
            _streamManager.CameraError += _streamManager_CameraError;
            _streamManager.CameraStarted += _streamManager_CameraStarted;
            _streamManager.AuthenticationFailed += _streamManager_AuthenticationFailed;


            // Capabilities are built last because they depend on the camera's PTZ flag and on the
            // presets fetched for it.
            SetupCapabilities();
            _loggingOracle.LogConnect(_info);

            return true;
        }

        private void _streamManager_AuthenticationFailed(CameraStreamer.AuthenticationFailedEventArgs e)
        {
            // Invoke runs the update on the thread that owns the window; the null-conditional
            // skips it when the window field is null.
            this._videoWindow?.Invoke((MethodInvoker)delegate
            {
                // Uses the logging overload of InstanceError, so nothing is thrown on the window's
                // thread.
                InstanceError(string.Format("Authentication failed for device {0}", e.CameraInfo.Name), e.Exception);
            });
        }

        /// <summary>
        /// The stream was created successfully.
        /// </summary>
        private void _streamManager_CameraStarted(CameraStreamer.CameraStartedEventArgs e)
        {
            _loggingOracle.Log(LogLevel.Info, $"Stream has started successfully {e.CameraInfo.Name}");
            this._videoWindow?.Invoke((MethodInvoker)delegate
            {
                // Clears the "Opening connection" message once frames are flowing.
                this._currentControl.HideAll();
            });
        }

        private void _streamManager_CameraError(CameraStreamer.CameraErrorEventArgs e)
        {
            this._videoWindow?.Invoke((MethodInvoker)delegate
            {
                // A stream error puts back the connecting message with the camera's address
                // instead of showing error details.
                this._currentControl.SetErrorMessage(string.Format(TranslationHelper.Translate("Opening connection to device. {0}"), _currentCamera.IPAddress));
            });
        }

        public bool IsConnected()
        {
            // _api is set in the constructor, so in practice this becomes true once Connect has
            // created the streamer.
            return this._api != null && this._streamManager != null;
        }

        public void DestroyConnection()
        {
            _videoWindow.Click -= OnVideoWindowClick;
            _videoWindow.DoubleClick -= OnVideoWindowDoubleClick;
            _videoWindow.Click -= OnVideoWindowClick;
            _videoWindow.DoubleClick -= OnVideoWindowDoubleClick;
            // The parent is null when the window was never added to a panel.
            if (_videoWindow.Parent != null)
                _videoWindow.Parent.SizeChanged -= OnParentPanelSize;


            // remove the streamManager events
            _streamManager.CameraError -= _streamManager_CameraError;
            _streamManager.CameraStarted -= _streamManager_CameraStarted;
            _streamManager.AuthenticationFailed -= _streamManager_AuthenticationFailed;

            // clean it up and remove it.
            _streamManager.Dispose();
            _videoWindow.Dispose();
            _ptzController.CloseController();

            _api.Dispose();

            _loggingOracle.LogDestroyConnection(_info);
        }

        public void SendLiveCommand()
        {
            this._ptzController.ResetToDefaultZoomLevel();

            // The zoom reset happens before this check, so it runs even when already live or
            // disconnected. Restart is skipped in both of those cases (the mode starts as Live
            // before anything streams, so live counts only while the stream runs).
            if (!this.IsConnected() || _currentMode == StreamMode.Live && _streamManager.IsStreaming)
                return;

            // The stream is restarted before the mode switches to Live, and any messages are then
            // hidden.
            _loggingOracle.LogSendLiveCommand(_info);
            RestartStream();
            _currentMode = StreamMode.Live;
            this._currentControl.HideAll();
        }

        private void RestartStream()
        {
            _streamManager.Restart();
        }

        public void SendPlaybackCommand(AdvancedCCTVPlaybackControlRequest request)
        {
            this._currentControl.HideAll();

            _loggingOracle.LogSendPlaybackCommand(_info, request.Command);

            // Turning digital zoom off means going back to live, which also resets the zoom and
            // restarts the stream when needed.
            if (request.Command == PlaybackCommand.DigitalZoomOff)
            {
                this.SendLiveCommand();
                return;
            }

            // A seek to the requested time happens when the viewer is entering playback or when a
            // time is given; a request already in playback whose Time is DateTimeOffset.MinValue
            // keeps the current position and only applies the command.
            if (_currentMode != StreamMode.Playback || request.Time != DateTimeOffset.MinValue)
            {
                try
                {
                    this._ptzController.ResetToDefaultZoomLevel();
                    _loggingOracle.LogSendPlaybackTime(_info, request.Time);
                    // The frame signal is reset before the new frame is requested for the given
                    // time.
                    this._streamManager.ResetFrameSignal();
                    this._streamManager.RequestFrame(request.Time);

                    _loggingOracle.Log(LogLevel.Debug, $"Panasonic Video Insight continue to playback url {_currentCamera.IPAddress}");
                    // The mode becomes Playback only after RequestFrame returns; on an exception
                    // the error is logged and the request ends with the mode unchanged.
                    _currentMode = StreamMode.Playback;

                }
                catch (Exception exc)
                {
                    _loggingOracle.LogError($"Panasonic Video Insight #GB3783 {_info.Name} continue to playback url", exc);
                    return;
                }
            }

            // Each case sets the scale that Seek receives, for example FastForward gives 4.0,
            // Rewind -1.0 and StepForward -4.0; setToLastSetValue is set only by the digital zoom
            // cases.
            var scaleValue = 1.0;
            bool setToLastSetValue = false;
            //requests with no time, are just going to send the next command, whatever it is.
            switch (request.Command)
            {
                // None stops after the optional seek above, so GotoPlaybackTime with startPlayback
                // false only moves to that time.
                case PlaybackCommand.None:
                    return;
                case PlaybackCommand.Play:
                    scaleValue = 1.0;
                    break;
                // Pause resets the frame signal and returns without calling Seek.
                case PlaybackCommand.Pause:
                    this._streamManager.ResetFrameSignal();
                    return;
                case PlaybackCommand.Step:
                    // Step stops the stream and then falls through to Seek with the default scale
                    // of 1.0.
                    _streamManager.Stop();
                    break;
                case PlaybackCommand.FastForward:
                    scaleValue = 4.0;
                    break;
                case PlaybackCommand.Rewind:
                    scaleValue = -1.0;
                    break;
                case PlaybackCommand.StepForward:
                    scaleValue = -4.0;
                    break;
                case PlaybackCommand.DigitalZoomIn:
                    setToLastSetValue = true;
                    scaleValue = 1;
                    break;
                case PlaybackCommand.DigitalZoomOut:
                    setToLastSetValue = true;
                    scaleValue = -1;
                    break;
                // Any command not listed, DigitalZoomOff aside, which was handled earlier, raises
                // an exception naming the command and the device.
                default:
                    throw new Exception($"Unrecognised playback command {request.Command} for {_info.Name}");
            }

            try
            {
                this._streamManager.Seek(scaleValue, setToLastSetValue);

            }
            catch (Exception exc)
            {
                // Only a failure whose message contains "ScaleValueTooLarge" stops the stream and
                // is rethrown as an unrecognised command; any other exception from Seek is rethrown
                // as it is.
                if (exc.Message.Contains("ScaleValueTooLarge"))
                {
                    this._streamManager.Stop();
                    throw new Exception($"Unrecognised playback command {request.Command} for {_info.Name}", exc);
                }
                throw;
            }
        }

        /// <summary>
        /// This is attempting to set the video to a playback request
        /// </summary>
        public void GotoPlaybackTime(DateTime time, bool startPlayback)
        {
            var request = new AdvancedCCTVPlaybackControlRequest();
            // Play starts playback at the time; None only seeks to it.
            request.Command = (startPlayback) ? PlaybackCommand.Play : PlaybackCommand.None;
            request.Time = time;

            this.SendPlaybackCommand(request);
        }

        public void SendPlaybackCommand(PlaybackCommand command)
        {
            var request = new AdvancedCCTVPlaybackControlRequest();
            // Only the command is set, and Time keeps the request's default value.
            request.Command = command;

            this.SendPlaybackCommand(request);
        }

        public PlaybackCommand GetPlaybackMode()
        {
            // Returns None whatever the current mode is.
            return PlaybackCommand.None;
        }
        #region Pan Tilt Zoom

        /// <summary>
        /// PTZ commands can only be sent when the camera is connected
        /// </summary>
        public void SendPTZCommand(AdvancedCCTVPtzControlRequest request)
        {
            // Commands are dropped silently when there is no connection.
            if (!IsConnected())
                return;
            _loggingOracle.LogSendPtzCommand(_info, request);

            // don't send any other ptz command while in playback
            // panasonic will just return the same image even if you send a zoom command to it,
            // it doesnt make sense to send anything other than the 'live' request.
            if (_currentMode == StreamMode.Playback || !_capabilities.PtzSupported)
            {
                // Digital zoom commands act on the picture box image, either in playback or when
                // the camera has no working PTZ.
                if (_ptzController.IsDigitalPtzCommand(request.GetPtzCommand()))
                {
                    _ptzController.DigitalPtzCommand(request.GetPtzCommand(), request.GetStopFlag());
                    return;
                }
                // In playback, any command that is not digital is dropped; for a live camera
                // without PTZ it falls through to the recorder call below.
                if (_currentMode == StreamMode.Playback)
                    return;
            }

            // Real camera movement goes through the recorder's request manager.
            PluginDescription.PanasonicVideoInsightPTZController.SendPTZCommand(_loggingOracle, request, _api);
        }

        public void SendPtzCommand(PtzCommand command, int argument)
        {
            // Any argument other than zero becomes a true flag, for example 5 gives true and 0
            // gives false.
            this.SendPTZCommand(PtzCommandTokeniser.Convert(_info, command, argument != 0));
        }

        /// <summary>
        /// PTZ commands can only be sent when the camera is connected
        /// </summary>
        public void GotoPtzPreset(int preset)
        {
            // The preset number is passed on as its decimal string, so preset 3 becomes "3".
            this.SendPTZCommand(PtzCommandTokeniser.Convert(_info, preset.ToString()));
        }
        #endregion

        private void SetupCapabilities()
        {
            // Starts from the default camera capabilities, and the fields below override them.
            var caps = DeviceHelper.GetDefaultCameraCapabilities();

            caps.PtzSupported = _currentCamera.IsPtz;
            if (_currentCamera.IsPtz)
            {
                // Presets are fetched only for PTZ cameras; an exception that is not an
                // HttpException propagates out of Connect.
                try
                {
                    _presets = _api.GetCameraPtzPresets(_info);
                }
                catch (HttpException exc)
                {
                    // A Forbidden response turns PTZ off, so later PTZ requests go to the digital
                    // zoom; other HTTP errors are logged and PTZ stays on.
                    if (exc.Message.Contains("Forbidden"))
                    {
                        caps.PtzSupported = false;
                        _loggingOracle.LogError(
                            $"User `{_recorderData.HttpConnectionOptions.Username}` does not have PTZ permissions for device {_info.Name}", exc);
                    }
                    else
                    {
                        _loggingOracle.LogError(
                            $"Unexpected Issue for device {_info.Name}", exc);
                    }
                }
            }

            caps.SetMinLiveResolution(PtzCommand.Move | PtzCommand.ZoomIn | PtzCommand.ZoomOut | PtzCommand.AF_AI);
            // The preset list starts empty, so only the entries added below are offered.
            caps.SetPtzPresets(new List<PtzPresetDetails>());

            // For a PTZ camera with no presets from the recorder, presets 1 to 16 with generic
            // names are offered instead.
            if (_presets != null && _presets.Any())
            {
                foreach (var preset in _presets)
                {
                    var det = new PtzPresetDetails()
                    {
                        Preset = preset.PresetID.ToString(),
                        PresetName = preset.PresetName
                    };

                    caps.PtzPresets.Add(det);
                }
            }
            else if (caps.PtzSupported)
            {
                // For example, a PTZ camera with no recorder presets offers "1" to "16" named
                // "Preset 1" to "Preset 16"; when PTZ was turned off after a Forbidden response,
                // no presets are offered at all.
                for (var i = 1; i <= 16; i++)
                {
                    caps.PtzPresets.Add(new PtzPresetDetails($"{i}", $"Preset {i}"));
                }
            }

            caps.SetPlaybackSpeeds(PlaybackCommand.DigitalZoomIn | PlaybackCommand.DigitalZoomOut | PlaybackCommand.Play
                | PlaybackCommand.Pause | PlaybackCommand.Rewind | PlaybackCommand.Step |
                                       PlaybackCommand.StepForward | PlaybackCommand.FastForward
                                          | PlaybackCommand.DigitalZoomOff);

            // These speeds match the scales that SendPlaybackCommand passes to Seek, with 0 added
            // for a stopped stream.
            caps.SetPlaybackSpeedList(new List<double>() { -4, -1, 0, 1, 4 });

            // The field is assigned only once the whole object is built.
            _capabilities = caps;
        }


        #region Implementation of CCTV 
        public DeviceCapabilities GetDeviceCapabilities(DeviceInfo deviceInfo)
        {
            // The argument is ignored, so this always returns this viewer's own capabilities,
            // which are null before Connect.
            return _capabilities;
        }

        #endregion Implementation of CCTV
    }
}
