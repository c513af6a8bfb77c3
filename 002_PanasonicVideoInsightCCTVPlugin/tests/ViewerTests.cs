/*
 * Tests of the camera video viewer the description creates, run against the fixture's service.
 * They cover connecting, PTZ capabilities and commands, presets, live and playback streaming, and
 * how shown images are released. A test builds a camera under a recorder that points at the local
 * service, calls InitialiseUILicensed on a panel and then Connect, and calls DestroyConnection in
 * finally. Frame times are watched through the viewer's private stream manager, reached by
 * reflection, whose FrameReceived event gives each frame's timestamp.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Diagnostics;
using System.Drawing;
using System.Linq;
using System.Reflection;
using System.Threading;
using System.Web;
using System.Windows.Forms;
using IXLAVO.Integration.Util;
using IXLAVO.Integriti.Integration.Interface;
using IXLAVO.Integriti.Integration.Interface.InterfaceTypes;
using Adapters;
using PanasonicVideoInsightCCTVPlugin;
using PanasonicVideoInsightCCTVPlugin.PluginDescription;
using Xunit;

// The video viewer the plug-in description creates for a camera, against the started service; the try starts
// behind InitialiseUI's licence check.
[Collection("Service")]
public class ViewerTests
{
    // 2026-12-01 10:00:00, inside camera 1's sample recording.
    static readonly DateTimeOffset TenOClock = DateTimeOffset.FromUnixTimeSeconds(1796119200);
    readonly ServiceFixture _service;

    public ViewerTests(ServiceFixture service) { _service = service; }

    /// <summary>
    /// ExternalId is the camera's id on the service. Name is what the connect error message quotes.
    /// </summary>
    static DeviceInfo Camera(string id) =>
        new DeviceInfo { DeviceType = DeviceType.Camera, ExternalId = id, Name = "Camera " + id, ParentDevice = ConnectedJobTests.Recorder() };

    /// <summary>
    /// The cast fails if CreateDeviceConnection returns another viewer type.
    /// </summary>
    static PanasonicVideoInsightVideoViewer Viewer(string cameraId) =>
        (PanasonicVideoInsightVideoViewer)new PanasonicVideoInsightPluginDescription().CreateDeviceConnection(Camera(cameraId));

    static PanasonicVideoInsightVideoViewer Connected(string cameraId)
    {
        var viewer = Viewer(cameraId);
        // The 320x240 panel gives the size the shown image is later checked against.
        viewer.InitialiseUILicensed(new Panel { Size = new Size(320, 240) }, null);
        Assert.True(viewer.Connect(true));
        return viewer;
    }

    [Fact]
    public void InitialiseUIIsRefusedByTheLicenceCheck()
    {
        Assert.Throws<LicenseException>(() => Viewer("1").InitialiseUI(new Panel(), null));
    }

    [Fact]
    public void ConnectSucceedsForAKnownCameraAndFailsWithTheCodesMessageForAnUnknownOne()
    {
        var viewer = Connected("1");
        viewer.DestroyConnection();

        // Camera 9 is on neither recording server.
        var unknown = Viewer("9");
        unknown.InitialiseUILicensed(new Panel(), null);
        var e = Assert.Throws<Exception>(() => unknown.Connect(true));
        // The message names both the device and its parent recorder.
        Assert.Equal("No camera information found in recorder for device: Camera 9 (recorder: Recorder)", e.Message);
    }

    [Fact]
    public void CapabilitiesOfferPtzAndPresetsOnlyForThePtzCamera()
    {
        var ptz = Connected("2");
        var fixedCamera = Connected("1");
        try
        {
            var caps = ptz.GetDeviceCapabilities(null);
            Assert.True(caps.PtzSupported);
            // Camera 2 is the PTZ camera, with three presets named after it. Camera 1 has PTZ off
            // and an empty preset list.
            Assert.Equal(new[] { ("1", "Camera 2 preset 1"), ("2", "Camera 2 preset 2"), ("3", "Camera 2 preset 3") }, caps.PtzPresets.Select(p => (p.Preset, p.PresetName)));
            Assert.False(fixedCamera.GetDeviceCapabilities(null).PtzSupported);
            Assert.Empty(fixedCamera.GetDeviceCapabilities(null).PtzPresets);
        }
        finally { ptz.DestroyConnection(); fixedCamera.DestroyConnection(); }
    }

    [Fact]
    public void PtzMovesStopAndGoToPresetReachTheRecordingServer()
    {
        var viewer = Connected("2");
        try
        {
            viewer.SendPtzCommand(PtzCommand.Up, 0);
            viewer.SendPtzCommand(PtzCommand.Up, 1);
            // The server log must show the tilt-up move, its stop, and the recall of preset 2.
            viewer.GotoPtzPreset(2);

            Assert.NotNull(_service.WaitForLog(41001, "CMD_TYPE_PTZ_COMMAND", "Int1=2", "Str1=PTZAction Str2=cmdTiltUp "));
            Assert.NotNull(_service.WaitForLog(41001, "CMD_TYPE_PTZ_COMMAND", "Int1=2", "Str1=PTZAction Str2=cmdTiltUpStop "));
            Assert.NotNull(_service.WaitForLog(41001, "CMD_TYPE_PTZ_COMMAND", "Int1=2", "Str1=RecallPreset Str2=2 "));
        }
        finally { viewer.DestroyConnection(); }
    }

    [Fact]
    public void ANonPtzCameraRefusesPtzMoves()
    {
        var viewer = Connected("1");
        try
        {
            // Camera 1 is not PTZ, so the service answers 403, which arrives as an HttpException.
            Assert.Equal(403, Assert.Throws<HttpException>(() => viewer.SendPtzCommand(PtzCommand.Left, 0)).GetHttpCode());
        }
        finally { viewer.DestroyConnection(); }
    }

    [Fact]
    public void APresetIsFoundByItsIdAndOnePastTheListIsLoggedAsMissing()
    {
        var camera = Camera("2");
        var log = LoggingOracle.GetLoggingOracle("test", null);
        using (var requests = new PanasonicVideoInsightRequestManager(log, IntegrationSerializeHelper.DeserializeItem<PanasonicVideoInsightRecorderData>(camera.ParentDevice.Attributes)))
        {
            // Camera 2's presets have ids 1 to 3. Asking for 4 returns null and writes the "does
            // not exist" entry to the log.
            Assert.Equal("Camera 2 preset 3", PanasonicVideoInsightPTZController.FindPresetById(log, camera, requests, "3").PresetName);
            Assert.Null(PanasonicVideoInsightPTZController.FindPresetById(log, camera, requests, "4"));
            Assert.Contains(log.Entries, e => e.EndsWith("PTZ preset 4 does not exist"));
        }
    }

    [Fact]
    public void LiveAndPlaybackCommandsPutFramesOfTheRightTimeIntoThePicture()
    {
        var panel = new Panel { Size = new Size(320, 240) };
        var viewer = Viewer("1");
        viewer.InitialiseUILicensed(panel, null);
        viewer.Connect(true);
        // The viewer's PictureBox is the first control on the panel.
        var picture = (PictureBox)panel.Controls[0];
        var frames = new List<DateTimeOffset>();
        // The stream manager is a private field, so reflection fetches it to hook each frame's
        // timestamp.
        var streamer = (CameraStreamer)typeof(PanasonicVideoInsightVideoViewer).GetField("_streamManager", BindingFlags.NonPublic | BindingFlags.Instance).GetValue(viewer);
        streamer.FrameReceived += e => { lock (frames) frames.Add(e.TimeStamp); };
        // The frames shown after the command, once n of them have come.
        List<DateTimeOffset> After(Action command, int n)
        {
            int start;
            // The count is taken before the command runs, so the list returned holds only the
            // frames that came after it. The wait for n frames lasts up to 20 s.
            lock (frames) start = frames.Count;
            command();
            Assert.True(SpinWait.SpinUntil(() => { lock (frames) return frames.Count >= start + n; }, 20000));
            lock (frames) return frames.Skip(start).ToList();
        }
        try
        {
            var live = After(viewer.SendLiveCommand, 1);
            // Live frames carry the current time, allowing up to 10 s of lag.
            Assert.InRange(live[0], DateTimeOffset.Now.AddSeconds(-10), DateTimeOffset.Now);
            // The image shown in the PictureBox has the panel's size.
            using (var shown = new Bitmap(picture.Image)) Assert.Equal(new Size(320, 240), shown.Size);

            // A frame of the live stream may still come in before the first one at the new time.
            var played = After(() => viewer.GotoPlaybackTime(TenOClock.UtcDateTime, true), 12).SkipWhile(t => t != TenOClock).ToList();
            Assert.Equal(TenOClock, played[0]);
            // Twelve frames after the seek, the last one must be 1 to 4 s past ten o'clock.
            Assert.InRange(played.Last(), TenOClock.AddSeconds(1), TenOClock.AddSeconds(4));

            viewer.SendPlaybackCommand(PlaybackCommand.Pause);
            // One second lets a frame already on its way arrive; the count must then stay the same
            // for 1.5 s.
            Thread.Sleep(1000);
            int paused;
            lock (frames) paused = frames.Count;
            Thread.Sleep(1500);
            DateTimeOffset pausedAt;
            lock (frames) { Assert.Equal(paused, frames.Count); pausedAt = frames.Last(); }

            var stepped = After(() => viewer.SendPlaybackCommand(PlaybackCommand.Step), 1);
            // Step moves on from the paused frame by no more than 3 s.
            Assert.InRange(stepped[0], pausedAt, pausedAt.AddSeconds(3));

            // Skip(2) drops frames that may predate the speed change. The remaining six must span
            // 3 to 8 s of recording.
            var fast = After(() => viewer.SendPlaybackCommand(PlaybackCommand.FastForward), 8).Skip(2).ToList();
            Assert.InRange(fast.Last() - fast.First(), TimeSpan.FromSeconds(3), TimeSpan.FromSeconds(8));

            var rewound = After(() => viewer.SendPlaybackCommand(PlaybackCommand.Rewind), 12).Skip(2).ToList();
            // Under rewind, later frames carry earlier times.
            Assert.True(rewound.Last() < rewound.First());
        }
        finally { viewer.DestroyConnection(); }
    }

    /// <summary>
    /// Reads a private instance field by name, declared on the owner's own type.
    /// </summary>
    static T Field<T>(object owner, string name) =>
        (T)owner.GetType().GetField(name, BindingFlags.NonPublic | BindingFlags.Instance).GetValue(owner);

    [Fact]
    public void PlaybackRequestsReturnAndTheirFirstFrameComesWithoutAFiveSecondWait()
    {
        var viewer = Connected("1");
        var streamer = Field<CameraStreamer>(viewer, "_streamManager");
        var frame = new ManualResetEventSlim();
        streamer.FrameReceived += e => frame.Set();
        try
        {
            // The first request starts the streaming loop; the second comes once its start is more than 5 s past.
            var watch = Stopwatch.StartNew();
            viewer.GotoPlaybackTime(TenOClock.UtcDateTime, true);
            Assert.True(frame.Wait(3000));
            // The request must return and its first frame arrive within 3 s.
            Assert.InRange(watch.Elapsed, TimeSpan.Zero, TimeSpan.FromSeconds(3));

            // Six seconds pass, so the second request comes more than 5 s after the loop started.
            Thread.Sleep(6000);
            watch.Restart();
            viewer.GotoPlaybackTime(TenOClock.UtcDateTime, true);
            Assert.InRange(watch.Elapsed, TimeSpan.Zero, TimeSpan.FromSeconds(3));
        }
        finally { viewer.DestroyConnection(); }
    }

    [Fact]
    public void StepAfterPauseLeavesOneStreamingLoop()
    {
        var viewer = Connected("1");
        var streamer = Field<CameraStreamer>(viewer, "_streamManager");
        var frame = new ManualResetEventSlim();
        streamer.FrameReceived += e => frame.Set();
        try
        {
            viewer.GotoPlaybackTime(TenOClock.UtcDateTime, true);
            Assert.True(frame.Wait(20000));
            viewer.SendPlaybackCommand(PlaybackCommand.Pause);
            Thread.Sleep(1000);
            // m_Thread is the streamer's loop thread. After Step, the paused loop must end within
            // 10 s while its replacement runs.
            var pausedLoop = Field<Thread>(streamer, "m_Thread");

            viewer.SendPlaybackCommand(PlaybackCommand.Step);

            Assert.True(pausedLoop.Join(10000));
            Assert.True(Field<Thread>(streamer, "m_Thread").IsAlive);
        }
        finally { viewer.DestroyConnection(); }
    }

    [Fact]
    public void EachFrameShownReleasesTheImageShownBefore()
    {
        var panel = new Panel { Size = new Size(320, 240) };
        var viewer = Viewer("1");
        viewer.InitialiseUILicensed(panel, null);
        viewer.Connect(true);
        var picture = (PictureBox)panel.Controls[0];
        var shown = new List<Image>();
        // Records the image in the picture at the moment each frame arrives.
        Field<CameraStreamer>(viewer, "_streamManager").FrameReceived += e => { lock (shown) shown.Add(picture.Image); };
        try
        {
            viewer.GotoPlaybackTime(TenOClock.UtcDateTime, true);
            Assert.True(SpinWait.SpinUntil(() => { lock (shown) return shown.Count >= 3; }, 20000));

            // A disposed Image throws ArgumentException when Width is read. This shows the first
            // image was released once later frames replaced it.
            lock (shown) Assert.Throws<ArgumentException>(() => shown[0].Width);
        }
        finally { viewer.DestroyConnection(); }
    }

    [Fact]
    public void PlaybackFramesCarryTheirTrailerTimeAndStepByTheScaleInItsDirection()
    {
        var camera = Camera("1");
        using (var requests = new PanasonicVideoInsightRequestManager(LoggingOracle.GetLoggingOracle("test", null),
            IntegrationSerializeHelper.DeserializeItem<PanasonicVideoInsightRecorderData>(camera.ParentDevice.Attributes)))
        {
            requests.SetPlaybackTime(TenOClock, camera);
            // The argument moves the position for the following call, not this one. So the first
            // image is at ten o'clock, -10 frames then sets the next one to -2 s, and +5 frames
            // from there gives -1 s for the third.
            var first = requests.GetNextVideoImage(-10);
            // 5 frames a second: ten frames back are two seconds, five forward one.
            var second = requests.GetNextVideoImage(5);
            var third = requests.GetNextVideoImage(1);

            Assert.Equal(new[] { TenOClock, TenOClock.AddSeconds(-2), TenOClock.AddSeconds(-1) }, new[] { first.TimeStamp, second.TimeStamp, third.TimeStamp });
            Assert.Equal(new Size(320, 240), first.Image.Size);
        }
    }
}
