/*
 * Plays snapshots from one camera into a WinForms PictureBox. A background thread repeatedly asks
 * the request manager for the next image and shows it on the control's thread. It also raises
 * events for frames, recoveries, errors and authentication failures. The loop runs only while the
 * manual-reset event m_Reset is signalled, so nothing is fetched until Seek or Restart sets it,
 * and ResetFrameSignal pauses it again. m_streamingLock keeps playback-time changes and image
 * fetches from overlapping. m_Abort gives a 5-second grace window, opened when a thread starts and
 * again by RequestFrame once the previous window has closed, in which 503 and cancelled requests
 * are retried silently.
 */
using System;
using System.Drawing;
using System.Drawing.Imaging;
using System.Linq;
using System.Threading;
using System.Threading.Tasks;
using System.Web;
using System.Windows.Forms;
using IXLAVO.Integration.Util;
using IXLAVO.Integriti.Integration.Interface.InterfaceTypes;
using PanasonicVideoInsightCCTVPlugin;

namespace Adapters
{
    /// <summary>
    /// Owns m_Reset and its request manager, both of which Dispose releases.
    /// </summary>
    internal class CameraStreamer : IDisposable
    {
        #region Events/Delegates

        public delegate void CameraErrorHandler(CameraErrorEventArgs args);

        public event CameraErrorHandler CameraError;

        public void RaiseCameraError(CameraErrorEventArgs args)
        {
            // The delegate is copied to a local first, so a handler removed on another thread
            // between the null test and the call cannot leave a null to invoke.
            CameraErrorHandler handler = CameraError;
            if (handler == null)
                return;

            handler(args);
        }

        public class CameraErrorEventArgs : EventArgs
        {
            private readonly DeviceInfo _cameraInfo;
            private readonly Exception _ex;

            public CameraErrorEventArgs(DeviceInfo cameraInfo, Exception ex)
            {
                this._cameraInfo = cameraInfo;
                this._ex = ex;
            }

            public DeviceInfo CameraInfo { get { return _cameraInfo; } }
            public Exception Exception { get { return _ex; } }
        }

        public delegate void CameraStartedHandler(CameraStartedEventArgs args);

        public event CameraStartedHandler CameraStarted;

        /// <summary>
        /// Raised only when a frame arrives after an error had been reported, so the very first
        /// frame of a loop does not raise it.
        /// </summary>
        public void RaiseCameraStarted(CameraStartedEventArgs args)
        {
            CameraStartedHandler handler = CameraStarted;
            if (handler == null)
                return;

            handler(args);
        }

        public class CameraStartedEventArgs : EventArgs
        {
            private readonly DeviceInfo _cameraInfo;

            public CameraStartedEventArgs(DeviceInfo cameraInfo)
            {
                this._cameraInfo = cameraInfo;
            }

            public DeviceInfo CameraInfo { get { return _cameraInfo; } }
        }

        public delegate void FrameReceivedHandler(FrameReceivedEventArgs args);

        public event FrameReceivedHandler FrameReceived;

        /// <summary>
        /// Called synchronously from MainLoop after each displayed frame, so subscribers run on the
        /// streaming thread and delay the next fetch until they return.
        /// </summary>
        public void RaiseFrameReceived(FrameReceivedEventArgs args)
        {
            FrameReceivedHandler handler = FrameReceived;
            if (handler == null)
                return;

            handler(args);
        }

        public class FrameReceivedEventArgs : EventArgs
        {
            private readonly DeviceInfo _cameraInfo;
            private readonly DateTimeOffset _timeStamp;

            public FrameReceivedEventArgs(DeviceInfo cameraInfo, DateTimeOffset timeStamp)
            {
                this._cameraInfo = cameraInfo;
                this._timeStamp = timeStamp;
            }

            public DeviceInfo CameraInfo { get { return _cameraInfo; } }
            public DateTimeOffset TimeStamp { get { return _timeStamp; } }
        }

        public delegate void AuthenticationFailedHandler(AuthenticationFailedEventArgs args);

        public event AuthenticationFailedHandler AuthenticationFailed;

        /// <summary>
        /// Raised from ProcessTokenException after IsStreaming has already been switched off.
        /// </summary>
        public void RaiseAuthenticationFailed(AuthenticationFailedEventArgs args)
        {
            AuthenticationFailedHandler handler = AuthenticationFailed;
            if (handler == null)
                return;

            handler(args);
        }

        public class AuthenticationFailedEventArgs : EventArgs
        {
            private readonly DeviceInfo _cameraInfo;
            private readonly Exception _ex;

            public AuthenticationFailedEventArgs(DeviceInfo cameraInfo, Exception ex)
            {
                this._cameraInfo = cameraInfo;
                this._ex = ex;
            }

            public DeviceInfo CameraInfo { get { return _cameraInfo; } }
            public Exception Exception { get { return _ex; } }
        }

        #endregion

        #region Member Variables

        private DeviceInfo m_CameraInfo = null;
        private Thread m_Thread = null;
        /// <summary>
        /// Starts unsignalled, so a new loop blocks on its first wait until Seek or Restart sets
        /// it. While it stays set, frames flow continuously.
        /// </summary>
        private ManualResetEvent m_Reset = new ManualResetEvent(false);
        private object m_streamingLock = new object();
        private object m_isStreamingLock = new object();
        /// <summary>
        /// Passed unchanged to GetNextVideoImage on every fetch. It is 0 until Seek or Restart sets
        /// it.
        /// </summary>
        double m_Scale = 0;
        /// <summary>
        /// When true, the loop resets m_Reset after showing one frame, so playback pauses after a
        /// single image.
        /// </summary>
        bool m_ResetTime = false;
        private PictureBox m_Picture;
        private LoggingOracle m_Logging;
        private PanasonicVideoInsightRequestManager requestManager;
        private PanasonicVideoInsightRecorderData m_RecorderData;
        /// <summary>
        /// False during the 5 seconds after ThreadAbort starts and true afterwards. MainLoop
        /// reports 503 and cancelled requests as camera errors only when it is true.
        /// </summary>
        private bool m_Abort = false;
        private uint mFps = 15;

        #endregion

        #region Constructor

        public CameraStreamer(PictureBox pb, DeviceInfo cameraInfo, PanasonicVideoInsightRecorderData recorderData, uint fps, LoggingOracle logging)
        {
            m_Picture = pb;
            m_CameraInfo = cameraInfo;
            // A zero rate would make MainLoop divide by zero, so it falls back to 10 frames a
            // second.
            mFps = fps == 0 ? 10 : fps;

            m_RecorderData= recorderData;
            m_Logging = logging;
            // Each streamer builds its own request manager and disposes it in Dispose.
            requestManager = new PanasonicVideoInsightRequestManager(m_Logging, m_RecorderData);
        }
        #endregion

        /// <summary>
        /// Written under m_isStreamingLock. MainLoop tests it on every pass and again after each
        /// wait.
        /// </summary>
        public bool IsStreaming { get; private set; } = false;

        #region Public Methods/Event Handlers

        public void RequestFrame(DateTimeOffset date)
        {
            // Held so the position cannot change while MainLoop is fetching an image with the same
            // manager.
            lock (m_streamingLock)
                requestManager.SetPlaybackTime(date, m_CameraInfo);

            // m_Abort is set only by the timer in ThreadAbort, so once a prior wait has expired a
            // new 5-second wait starts, on a pool thread rather than the caller's.
            if (m_Abort)
                System.Threading.Tasks.Task.Run(() => ThreadAbort());
        }

        public void Restart()
        {
            m_ResetTime = false;
            // Restart clears any pending pause and plays from the present moment, with m_Scale set
            // to 1.
            m_Scale = 1;
            RequestFrame(DateTimeOffset.Now);
            // Setting m_Reset before the thread starts lets a new loop pass its first wait at
            // once.
            m_Reset.Set();
            StartStreamingThread();
        }

        public void Seek(double scale, bool restart)
        {
            // With restart true, the loop shows one frame at the new scale and then pauses itself
            // by resetting m_Reset.
            m_ResetTime = restart;
            m_Scale = scale;
            lock (m_streamingLock)
            {
                m_Reset.Set();
                StartStreamingThread();
            }
        }

        private void StartStreamingThread()
        {
            // A new thread is made only when none exists or streaming was stopped. An older loop
            // still alive sees it has been replaced through the thread check in MainLoop and
            // exits.
            if (m_Thread == null || !IsStreaming)
            {
                m_Thread = new Thread(MainLoop);
                m_Thread.IsBackground = true;

                lock (m_isStreamingLock)
                    IsStreaming = true;

                m_Logging.Log(LogLevel.Debug, "Lumexis Playback - StartStreaming for camera :" + m_CameraInfo.Id + ".");
                m_Thread.Start();
                // ThreadAbort waits about 5 seconds before m_Abort is raised, so it runs on a pool
                // thread rather than blocking the caller (and the streaming lock it may hold).
                System.Threading.Tasks.Task.Run(() => ThreadAbort());
            }
        }

        /// <summary>
        /// This only clears the flag. The loop finishes its current pass, or its wait on m_Reset,
        /// before it exits.
        /// </summary>
        public void Stop()
        {
            lock (m_isStreamingLock)
                IsStreaming = false;
        }

        private void ThreadAbort()
        {
            // Each call gets its own event, disposed at the end, so overlapping calls never share
            // a wait handle.
            AutoResetEvent autoEvent = new AutoResetEvent(false);
            // Clearing the flag opens the grace window before the timer is armed.
            m_Abort = false;
            // The timer fires once, after 5 seconds. It sets m_Abort and releases the wait, so
            // this call always blocks its thread for about 5 seconds.
            using (System.Threading.Timer timer = new System.Threading.Timer(new TimerCallback((state) => { Abort(autoEvent); }), null, (int)TimeSpan.FromSeconds(5).TotalMilliseconds, Timeout.Infinite))
            {
                autoEvent.WaitOne();

                m_Logging.Log(LogLevel.Debug, "Panasonic VideoInsight Streaming - HTTP Get timed out now for '" + m_CameraInfo.Id + "', aborting the thread forcefully");
                autoEvent.Dispose();
            }
        }

        private void Abort(object stateInfo)
        {
            // The event comes from the lambda's argument rather than the timer's state object,
            // which is passed as null.
            AutoResetEvent autoEvent = stateInfo as AutoResetEvent;
            // The flag is set before the wait is released, so ThreadAbort resumes with m_Abort
            // already true.
            m_Abort = true;
            autoEvent.Set();
        }

        /// <summary>
        /// Streaming is stopped and a paused loop woken before the event and the request manager
        /// are disposed, so the loop ends on its own flag.
        /// </summary>
        public void Dispose()
        {
            Stop();
            m_Reset.Set();
            m_Reset.Dispose();
            requestManager.Dispose();
        }

        public void ResetFrameSignal()
        {
            // Unsignals m_Reset, so the loop blocks at its next wait until Seek or Restart sets it
            // again.
            m_Reset.Reset();
        }

        /// <summary>
        /// Main streaming loop that fetches a snapshot from the Panasonic VideoInsight API at the configured frame rate in order to pass it back to the client
        /// </summary>
        private void MainLoop()
        {
            // Whole milliseconds between fetches, for example 15 fps gives 1000 / 15 = 66 ms. The
            // sleep follows the fetch and display, so the real period is longer by their duration.
            int iIterationAsMs = 1000 / (int)mFps;
            // Starts true, so the first good frame raises no CameraStarted. It turns false once an
            // error or authentication failure is reported.
            bool showingGreenLight = true;

            while (IsStreaming)
            {
                try
                {
                    m_Reset.WaitOne();
                    // A loop stopped while it waited, or replaced by a newer one, ends here.
                    if (!IsStreaming || m_Thread != Thread.CurrentThread)
                        break;

                    PanasonicVideoInsightImage result;

                    lock (m_streamingLock)
                        result = requestManager.GetNextVideoImage(m_Scale);

                    if (!showingGreenLight)
                    {
                        showingGreenLight = true;
                        RaiseCameraStarted(new CameraStartedEventArgs(m_CameraInfo));
                    }

                    // The picture box image is replaced on the control's thread on every frame, and
                    // the image it showed before is released.
                    MethodInvoker show = delegate { Image previous = m_Picture.Image; m_Picture.Image = result.Image; previous?.Dispose(); };
                    if (m_Picture.InvokeRequired) m_Picture.Invoke(show); else show();
                    if (m_ResetTime)
                    {
                        // Cleared before the reset, so one restart request pauses playback only
                        // once.
                        m_ResetTime = false;
                        ResetFrameSignal();
                    }

                    RaiseFrameReceived(new FrameReceivedEventArgs(m_CameraInfo, result.TimeStamp));
                    Thread.Sleep(iIterationAsMs);
                }
                catch (HttpException hex)
                {
                    // Inside the grace window a 503 goes straight back to the top of the loop with
                    // no pause. After it, the first 503 raises CameraError and each one waits 5
                    // seconds.
                    if (hex.GetHttpCode() == 503)
                    {
                        if (!m_Abort)
                            continue;

                        ProcessException(ref showingGreenLight, hex);
                        continue;
                    }

                    // A 401 turns streaming off and raises AuthenticationFailed. After the log and
                    // 5-second pause below, the while test ends the loop.
                    if (hex.GetHttpCode() == 401)
                        ProcessTokenException(ref showingGreenLight, hex);

                    m_Logging.LogDebug("Panasonic Streaming - 503 Error exception on camera", hex);
                    Thread.Sleep(TimeSpan.FromSeconds(5));
                }
                catch (Exception ex)
                {
                    // A request that ended with a cancelled task is handled like a 503: retried at
                    // once inside the grace window, then reported and delayed after it.
                    if (ex.InnerException is TaskCanceledException)
                    {
                        if (!m_Abort)
                            continue;

                        ProcessException(ref showingGreenLight, ex);
                        continue;
                    }

                    // Any other failure is logged and retried after 5 seconds, without changing
                    // the error state or raising an event.
                    m_Logging.LogDebug("Panasonic Streaming - 503 Error exception on camera", ex);
                    Thread.Sleep(TimeSpan.FromSeconds(5));
                }
            }

            m_Logging.Log(LogLevel.DetailedInfo, "Panasonic VideoInsight Playback - MainLoop thread exited for camera " + m_CameraInfo.Id + ".");
        }

        private void ProcessException(ref bool showingGreenLight, Exception ex)
        {
            // Only the first failure of an outage raises CameraError and logs. Later ones just
            // wait, until a good frame flips the flag back and raises CameraStarted.
            if (showingGreenLight)
            {
                showingGreenLight = false;
                RaiseCameraError(new CameraErrorEventArgs(m_CameraInfo, ex));
                m_Logging.LogDebug(string.Format("Panasonic VideoInsight Playback - Connection issue to camera {0}, will attempt to reconnect", m_CameraInfo.Id), ex);
            }

            Thread.Sleep(TimeSpan.FromSeconds(5));
        }

        private void ProcessTokenException(ref bool showingGreenLight, Exception ex)
        {
            showingGreenLight = false;

            // Stopping here makes the loop exit after the current catch block instead of retrying
            // with rejected credentials.
            lock (m_isStreamingLock)
                IsStreaming = false;

            RaiseAuthenticationFailed(new AuthenticationFailedEventArgs(m_CameraInfo, ex));
        }

        #endregion
    }
}
