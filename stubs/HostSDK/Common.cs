// Stand-in of the access-control host program's plug-in API (not the real one): the viewer helpers a
// video plug-in uses (message overlay, digital zoom, translation).
using System.Drawing;
using System.Windows.Forms;
using IXLAVO.Integriti.Integration.Interface.InterfaceTypes;

namespace Integration.Common
{
    /// <summary>A message shown over the video window.</summary>
    public class VideoErrorControl
    {
        readonly Label _label = new Label { Dock = DockStyle.Fill, TextAlign = ContentAlignment.MiddleCenter, Visible = false };

        public string Message => _label.Visible ? _label.Text : null;

        public void InitialiseControlContainer(Control container)
        {
            container.Controls.Add(_label);
        }

        public void SetErrorMessage(string message)
        {
            _label.Text = message;
            _label.Visible = true;
        }

        public void HideAll()
        {
            _label.Visible = false;
        }
    }

    /// <summary>Zooms the video window itself (for cameras without optical PTZ, or in playback).</summary>
    public class DigitalPtzController
    {
        const double Step = 1.25;
        readonly PictureBox _window;

        public DigitalPtzController(PictureBox window) { _window = window; }

        public double ZoomLevel { get; private set; } = 1;

        public bool IsDigitalPtzCommand(PtzCommand command) => command == PtzCommand.ZoomIn || command == PtzCommand.ZoomOut;

        public void DigitalPtzCommand(PtzCommand command, bool stop)
        {
            if (stop) return;
            SetZoom(command == PtzCommand.ZoomIn ? ZoomLevel * Step : System.Math.Max(1, ZoomLevel / Step));
        }

        public void ResetToDefaultZoomLevel() => SetZoom(1);

        public void CloseController() => ZoomLevel = 1;

        void SetZoom(double level)
        {
            ZoomLevel = level;
            var parent = _window.Parent;
            if (parent == null || _window.IsDisposed) return;
            _window.Size = new Size((int)(parent.Width * level), (int)(parent.Height * level));
            _window.Location = new Point((parent.Width - _window.Width) / 2, (parent.Height - _window.Height) / 2);
        }
    }

    /// <summary>The host's translations; this host has none, so texts stay as given.</summary>
    public static class TranslationHelper
    {
        public static string Translate(string text) => text;
        public static string TranslateFormat(string text) => text;
    }
}
