/*
 * Wraps the recorder's HTTP service for camera and server listing, per-server camera status,
 * playback frame stepping, PTZ control, system logs and triggering actions. The constructor builds
 * an XML HttpRequestManager from the recorder's connection options and then authenticates at once,
 * so a bad login or a failed connection makes construction fail. Many later requests send the
 * encrypted token made during construction as a query parameter. Playback keeps state in fields:
 * SetPlaybackTime records the device, and each GetNextVideoImage call stores its scale and then
 * asks for the next frame of that device. Each request runs through RunOnWorker, and its result is
 * captured from the closure.
 */
using System;
using System.Collections.Generic;
using System.Collections.Specialized;
using System.Drawing;
using System.IO;
using System.Linq;
using System.Net;
using System.Net.Http;
using System.Threading;
using System.Threading.Tasks;
using System.Web;
using IXLAVO.Integration.Util;
using IXLAVO.Integriti.Integration.Interface.InterfaceTypes;
using TokenAuth;

namespace PanasonicVideoInsightCCTVPlugin
{
    public partial class PanasonicVideoInsightRequestManager : IDisposable
    {
        private readonly HttpRequestManager httpRequestManager;
        private readonly LoggingOracle loggingOracle;
        private readonly PanasonicVideoInsightRecorderData recorderData;
        /// <summary>
        /// Built once by ConfigureToken during construction and added as the token query parameter
        /// by many of the request methods.
        /// </summary>
        private string token;
        /// <summary>
        /// Step scale for the current frame request. The public GetNextVideoImage writes it, the
        /// private overload reads it, and its sign picks the direction.
        /// </summary>
        private double scale;
        /// <summary>
        /// Playback camera recorded by SetPlaybackTime for later frame requests.
        /// </summary>
        private DeviceInfo device;

        public PanasonicVideoInsightRequestManager(LoggingOracle loggingOracle, PanasonicVideoInsightRecorderData recorderData)
        {
            this.recorderData = recorderData;
            // Requests and replies use XML, and no HTTP authentication type is set because
            // identity is sent in the token query parameter.
            httpRequestManager = new HttpRequestManager(loggingOracle, recorderData.HttpConnectionOptions, HttpRequestManager.DataFormat.Xml, HttpRequestManager.AuthenticationType.None);
            this.loggingOracle = loggingOracle;
            // Runs last in the constructor because it logs and sends the authenticate request,
            // which need httpRequestManager and loggingOracle to be assigned first. Any failure
            // there propagates out of the constructor.
            ConfigureToken();
        }

        public Camera GetCamera(DeviceInfo cameraInfo)
        {
            Camera camera = null;
            // A null reply is replaced with an empty Camera, so callers get an object rather than
            // null.
            RunOnWorker(() =>
                camera = httpRequestManager.SendHttpGetRequest<Camera>($"cameras/{cameraInfo.ExternalId}", new NameValueCollection()) ?? new Camera());

            return camera;
        }

        public List<Camera> GetCameraList()
        {
            ArrayOfCamera arrayOfCamera = new ArrayOfCamera();
            // A null reply becomes an empty ArrayOfCamera, and the method returns whatever its
            // Cameras property holds.
            RunOnWorker(() => arrayOfCamera = httpRequestManager.SendHttpGetRequest<ArrayOfCamera>("cameras", new NameValueCollection { { "token", token } }) ?? new ArrayOfCamera());

            return arrayOfCamera.Cameras;
        }

        public CameraStatus GetStatusForCamera(Camera camera)
        {
            // Status is looked up per server, and the camera is matched by its id. If
            // nothing matches, an empty CameraStatus is returned instead of null.
            return GetStatusForServer(camera.ServerID)?.CameraStatus?.FirstOrDefault(q => q.CameraId == camera.ID) ?? new CameraStatus();
        }

        public List<CameraStatus> GetStatusForCameras()
        {
            List<CameraStatus> statuses = new List<CameraStatus>();

            // The server list carries no status, so each server's status is requested from its
            // status route; a server that reports none adds nothing.
            foreach (Server server in GetAvailableServers())
            {
                statuses.AddRange(GetStatusForServer(server.ID)?.CameraStatus ?? new List<CameraStatus>());
            }

            return statuses;
        }

        public void SetPlaybackTime(DateTimeOffset goToTime, DeviceInfo camera)
        {
            // The device is stored because GetNextVideoImage later reads device.ExternalId to address
            // the same playback session. Frames cannot be stepped through until this method has
            // run at least once.
            this.device = camera;
            Exception ex = null;
            // Up to three attempts (i = 0, 1, 2). Only a TaskCanceledException is retried, after a
            // five-second pause, and any other exception leaves at once.
            for (var i = 0; i <= 2; i++)
            {
                try
                {
                    RunOnWorker(() =>
                    {
                        // ToUniversalTime keeps the same instant, so the seconds count does not
                        // depend on the offset. For example, 90 seconds after the Unix epoch gives
                        // playDateTime=90.
                        var playbackTime = goToTime.ToUniversalTime().ToUnixTimeSeconds();

                        NameValueCollection queryParams = new NameValueCollection()
                        {
                            { "playDateTime", playbackTime.ToString() },
                            { "token", token }
                        };

                        string serviceLocation = string.Format("PlaybackSession/{0}/GoToPlaybackTime", device.ExternalId);

                        // EnsureSuccessStatusCode turns a non-success reply into an
                        // HttpRequestException, which the loop does not retry.
                        httpRequestManager
                            .SendHttpPostRequest(httpRequestManager.GetUri(serviceLocation, queryParams), null)
                            .EnsureSuccessStatusCode();
                    });
                    return;
                }
                catch (TaskCanceledException e)
                {
                    ex = e;
                    // The pause also follows the last failed attempt, so three timeouts add
                    // fifteen seconds of waiting before the error is thrown.
                    Thread.Sleep(TimeSpan.FromSeconds(5));
                }
            }

            if (ex != null)
            {
                throw ex;
            }
        }

        public PanasonicVideoInsightImage GetNextVideoImage(double scale)
        {
            // retries = 2 gives three attempts in all, with no pause between them.
            const int retries = 2;
            PanasonicVideoInsightImage image = new PanasonicVideoInsightImage();
            // Stored in a field because the private overload takes no parameters and reads the
            // scale from here.
            this.scale = scale;
            HttpException error = null;
            // Only an HttpException with code 503 from the private overload is retried. Other
            // errors propagate at once, and after three 503 replies the last one is thrown.
            for (int i = 0; i <= retries; i++)
            {
                try
                {
                    RunOnWorker(() => image = GetNextVideoImage());
                    return image;
                }
                catch (HttpException e) when (e.GetHttpCode() == 503)
                {
                    error = e;
                }
            }

            throw error;
        }

        private PanasonicVideoInsightImage GetNextVideoImage()
        {
            // The magnitude goes in currentStepScale and the sign picks the direction. A scale of
            // -2 sends currentStepScale=2 with Backward, and 0 or 0.5 goes Forward.
            string scale = Math.Abs(this.scale).ToString();
            string direction = this.scale < 0 ? "Backward" : "Forward";

            NameValueCollection queryParams = new NameValueCollection()
            {
                { "currentStepScale", scale },
                { "token", token }
            };

            // The direction is written into the path string, while the scale and token travel in
            // queryParams.
            var url = string.Format("PlaybackSession/{0}/GetNextImage?direction={1}", device.ExternalId, direction);
            var response = httpRequestManager.SendHttpGetRequest(url, queryParams);

            try
            {
                // Failures become an HttpException that carries the numeric status, which is the
                // value the public overload's 503 filter inspects.
                if (!response.IsSuccessStatusCode)
                {
                    throw new HttpException((int)response.StatusCode, $"The request {response.RequestMessage?.RequestUri} has failed {response.ReasonPhrase}. Status code {response.StatusCode}");
                }

                var content = response.Content.ReadAsByteArrayAsync().Result;

                // The body is the image followed by a 16-byte trailer. For a 1016-byte body, bytes
                // 0 to 999 are the image and bytes 1000 to 1003 hold the timestamp, and the
                // trailer's last 12 bytes are not read. A body shorter than 16 bytes leaves no
                // image bytes, and Image.FromStream then throws.
                var imageBytes = content.Take(content.Count() - 16).ToArray();
                var timeBytes = content.Skip(content.Count() - 16).Take(4).ToArray();

                var image = new PanasonicVideoInsightImage();
                // GDI+ reads the image from its stream for the image's whole life, so the stream is
                // left open here (a MemoryStream holds nothing but the bytes).
                image.Image = Image.FromStream(new MemoryStream(imageBytes));
                // The trailer value is read with the machine's byte order and treated as Unix
                // seconds (a 32-bit unsigned value reaches the year 2106).
                image.TimeStamp = DateTimeOffset.FromUnixTimeSeconds(BitConverter.ToUInt32(timeBytes, 0));

                return image;
            }
            finally
            {
                // The response is disposed on both success and failure, after the image bytes have
                // been copied into their own array.
                response?.Dispose();
            }
        }

        public void PerformPtzAction(DeviceInfo device, PtzActionType action)
        {
            RunOnWorker(() =>
            {
                // The action is sent as the enum's integer value, so a member with value 3 gives
                // action=3.
                NameValueCollection queryParams = new NameValueCollection()
                {
                    { "action", ((int) action).ToString() },
                    { "token", token }
                };

                var url = string.Format("cameras/{0}/ptz", device.ExternalId);
                // The parsed reply is discarded.
                httpRequestManager.SendHttpGetRequest<string>(url, queryParams);
            });
        }

        public List<PtzPreset> GetCameraPtzPresets(DeviceInfo device)
        {
            ArrayOfPtzPreset ptzPresets = new ArrayOfPtzPreset();
            RunOnWorker(() =>
            {
                NameValueCollection queryParams = new NameValueCollection()
                {
                    { "token", token }
                };

                var url = string.Format("cameras/{0}/ptz/presets", device.ExternalId);
                ptzPresets = httpRequestManager.SendHttpGetRequest<ArrayOfPtzPreset>(url, queryParams) ?? new ArrayOfPtzPreset();
            });

            // A request that yields null is replaced with an empty list, as in the list methods
            // above.
            return ptzPresets.PtzPresets;
        }

        public void SendCameraToPtzPreset(DeviceInfo device, int preset)
        {
            RunOnWorker(() =>
            {
                NameValueCollection queryParams = new NameValueCollection()
                {
                    { "token", token }
                };

                // The preset number goes in the path, so preset 4 addresses
                // cameras/{ExternalId}/ptz/4. The request uses the same GET form as
                // PerformPtzAction.
                var url = string.Format("cameras/{0}/ptz/{1}", device.ExternalId, preset);
                httpRequestManager.SendHttpGetRequest<string>(url, queryParams);
            });
        }

        private void ConfigureToken()
        {
            try
            {
                loggingOracle.Write(LoggingOracle.LogMessageType.Information, $"Trying to configure user token for client: {recorderData.HttpConnectionOptions.Username}");

                // The token bundles the username, the password (empty when null) and a lifetime of
                // 3600 seconds before it is encrypted. It is built only here, so this instance
                // keeps one value for its whole life.
                token = new UserToken(recorderData.HttpConnectionOptions.Username, recorderData.HttpConnectionOptions.Password ?? "", (long)TimeSpan.FromHours(1).TotalSeconds).Encrypt();

                // Only status 200 counts as logged in. Any other code, including other 2xx codes,
                // raises an HttpException.
                using (var response = httpRequestManager.SendHttpGetRequest("authenticate", new NameValueCollection { { "token", token } }))
                {
                    if (response.StatusCode != HttpStatusCode.OK)
                    {
                        throw new HttpException((int)response.StatusCode,
                            $"Unable to log into VideoInsight as {recorderData.HttpConnectionOptions.Username}{Environment.NewLine}reason: {response.ReasonPhrase}{Environment.NewLine}Request:{response.RequestMessage}{Environment.NewLine}Code:{response.StatusCode.ToString()}");
                    }
                }
            }
            catch (Exception e)
            {
                // An HttpException thrown above has no inner exception and is rethrown unchanged.
                // A cancellation one level deep, or a WebException two levels deep, is wrapped
                // with a hint about the connection options, and the original is kept as the inner
                // exception.
                if (e.InnerException is TaskCanceledException || e.InnerException?.InnerException is WebException)
                {
                    throw new Exception($"Something went very wrong trying to check login.{Environment.NewLine}Please check connection options - specifically SSL.", e);
                }
                // A bare throw keeps the original stack trace.
                throw;
            }
        }

        private ServerStatus GetStatusForServer(long serverId)
        {
            ServerStatus serverStatus = new ServerStatus();

            // The reply is assigned with no null fallback, so this method can return null. Both
            // callers handle that with the ?. operator.
            RunOnWorker(() =>
                serverStatus = httpRequestManager.SendHttpGetRequest<ServerStatus>($"servers/{serverId}/status", new NameValueCollection
                {
                    { "token", token }
                }));

            return serverStatus;
        }
        
        public List<Server> GetAvailableServers()
        {
            ArrayOfServer servers = null;
            // A null reply becomes an empty ArrayOfServer.
            RunOnWorker(() => servers = httpRequestManager.SendHttpGetRequest<ArrayOfServer>("servers", new NameValueCollection()) ?? new ArrayOfServer());
            return servers.Servers;
        }

        public List<SystemLog> GetSystemLogs(DateTimeOffset startTime)
        {
            // Both bounds are Unix seconds. The end time is taken once, so every server is queried
            // over the same window.
            var start = startTime.ToUniversalTime().ToUnixTimeSeconds();
            var end = DateTimeOffset.Now.ToUniversalTime().ToUnixTimeSeconds();

            List<SystemLog> systemLogs = new List<SystemLog>();

            // Uses the servers held in recorderData rather than requesting the server list, with
            // one log request per server. Log times that fail to parse sort as
            // DateTimeOffset.MinValue, so they come last.
            foreach (var server in recorderData.Servers)
            {
                systemLogs.AddRange(GetSystemLogs(server.ID, start, end));
            }

            // Newest first across all servers, as the caller reads them.
            return systemLogs.OrderByDescending(l => DateTimeOffset.TryParse(l.LogTime, out var t) ? t : DateTimeOffset.MinValue).ToList();
        }

        private List<SystemLog> GetSystemLogs(long serverId, long beginTime, long endTime)
        {
            ArrayOfSystemLog logs = null;

            RunOnWorker(() =>
            {
                NameValueCollection queryParams = new NameValueCollection()
                {
                    { "unixStartTime", beginTime.ToString() },
                    { "unixEndTime", endTime.ToString() }
                };

                // A null reply becomes an empty ArrayOfSystemLog, so a server with no logs adds
                // nothing.
                logs = httpRequestManager.SendHttpGetRequest<ArrayOfSystemLog>($"servers/{serverId}/log", queryParams) ?? new ArrayOfSystemLog();
            });

            return logs.SystemLogs;
        }

        public List<Task> GetConfiguredTasks()
        {
            ArrayOfTask tasks = null;

            // Reads the actions route, the same route TriggerRule posts to with a rule id
            // appended.
            RunOnWorker(() =>
                tasks = httpRequestManager.SendHttpGetRequest<ArrayOfTask>("actions", new NameValueCollection()) ?? new ArrayOfTask());

            return tasks.Tasks;
        }

        public void TriggerRule(long ruleID)
        {
            // The query is built before the worker call, and the closure only builds the path and
            // sends the POST with no body.
            NameValueCollection queryParams = new NameValueCollection()
            {
                { "token", token }
            };

            RunOnWorker(() =>
            {
                var serviceLocation = string.Format("actions/{0}", ruleID);
                // A non-success status throws an HttpRequestException from
                // EnsureSuccessStatusCode.
                httpRequestManager
                    .SendHttpPostRequest(httpRequestManager.GetUri(serviceLocation, queryParams), null)
                    .EnsureSuccessStatusCode();
            });
        }

        public void Dispose()
        {
            // Only the HTTP manager is disposed; the loggingOracle passed to the constructor is
            // not disposed.
            httpRequestManager?.Dispose();
        }
    }
}
