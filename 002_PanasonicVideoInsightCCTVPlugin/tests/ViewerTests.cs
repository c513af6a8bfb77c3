using System;
using System.ComponentModel;
using System.Drawing;
using System.Linq;
using System.Web;
using System.Windows.Forms;
using IXLAVO.Integration.Util;
using IXLAVO.Integriti.Integration.Interface;
using IXLAVO.Integriti.Integration.Interface.InterfaceTypes;
using PanasonicVideoInsightCCTVPlugin;
using PanasonicVideoInsightCCTVPlugin.PluginDescription;
using Xunit;

// The video viewer the plug-in description creates for a camera, against the started service; the try starts
// behind InitialiseUI's licence check.
[Collection("Service")]
public class ViewerTests
{
    readonly ServiceFixture _service;

    public ViewerTests(ServiceFixture service) { _service = service; }

    static DeviceInfo Camera(string id) =>
        new DeviceInfo { DeviceType = DeviceType.Camera, ExternalId = id, Name = "Camera " + id, ParentDevice = ConnectedJobTests.Recorder() };

    static PanasonicVideoInsightVideoViewer Viewer(string cameraId) =>
        (PanasonicVideoInsightVideoViewer)new PanasonicVideoInsightPluginDescription().CreateDeviceConnection(Camera(cameraId));

    static PanasonicVideoInsightVideoViewer Connected(string cameraId)
    {
        var viewer = Viewer(cameraId);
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

        var unknown = Viewer("9");
        unknown.InitialiseUILicensed(new Panel(), null);
        var e = Assert.Throws<Exception>(() => unknown.Connect(true));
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
            Assert.Equal(403, Assert.Throws<HttpException>(() => viewer.SendPtzCommand(PtzCommand.Left, 0)).GetHttpCode());
        }
        finally { viewer.DestroyConnection(); }
    }

    [Fact]
    public void APresetIsFoundByItsIdAndNothingIsSentForOnePastTheList()
    {
        var camera = Camera("2");
        var log = LoggingOracle.GetLoggingOracle("test", null);
        using (var requests = new PanasonicVideoInsightRequestManager(log, IntegrationSerializeHelper.DeserializeItem<PanasonicVideoInsightRecorderData>(camera.ParentDevice.Attributes)))
        {
            Assert.Equal("Camera 2 preset 3", PanasonicVideoInsightPTZController.FindPresetById(log, camera, requests, "3").PresetName);
            Assert.Null(PanasonicVideoInsightPTZController.FindPresetById(log, camera, requests, "4"));
            Assert.Contains(log.Entries, e => e.EndsWith("PTZ preset 4 does not exist"));
        }
    }
}
