// Stand-in of the access-control host program's plug-in API (not the real one): the host's HTTP client
// helper as the plug-in calls it. A real HttpClient on the base address of the connection options,
// asking for XML (Accept: application/xml) and reading typed answers with XmlSerializer.
using System;
using System.Collections.Specialized;
using System.IO;
using System.Linq;
using System.Net.Http;
using System.Net.Http.Headers;
using System.Web;
using System.Xml.Serialization;

namespace IXLAVO.Integration.Util
{
    /// <summary>Where a device's HTTP service is and who logs in.</summary>
    public class HttpConnectionOptions
    {
        public string Address { get; set; }
        public int Port { get; set; }
        /// <summary>Path under the host:port that every request is relative to, e.g. "api/v1/".</summary>
        public string BasePath { get; set; }
        public string Username { get; set; }
        public string Password { get; set; }

        internal Uri BaseAddress => new Uri($"http://{Address}:{Port}/{BasePath}");
    }

    public class HttpRequestManager : IDisposable
    {
        public enum DataFormat { Xml }

        public enum AuthenticationType { None }

        readonly HttpClient _client;
        readonly LoggingOracle _log;

        public HttpRequestManager(LoggingOracle loggingOracle, HttpConnectionOptions options, DataFormat format, AuthenticationType authentication)
        {
            _log = loggingOracle;
            _client = new HttpClient { BaseAddress = options.BaseAddress, Timeout = TimeSpan.FromSeconds(30) };
            _client.DefaultRequestHeaders.Accept.Add(new MediaTypeWithQualityHeaderValue("application/xml"));
        }

        /// <summary>The absolute address of a path (which may carry its own query) plus the query values.</summary>
        public Uri GetUri(string path, NameValueCollection query)
        {
            var pairs = query.AllKeys.Select(k => Uri.EscapeDataString(k) + "=" + Uri.EscapeDataString(query[k] ?? ""));
            var joined = string.Join("&", pairs);
            var relative = joined.Length == 0 ? path : path + (path.Contains("?") ? "&" : "?") + joined;
            return new Uri(_client.BaseAddress, relative);
        }

        public HttpResponseMessage SendHttpGetRequest(string path, NameValueCollection query)
        {
            var uri = GetUri(path, query);
            _log.Write(LoggingOracle.LogMessageType.Information, "GET " + uri);
            return _client.GetAsync(uri).Result;
        }

        /// <summary>The answer read as T; default for an empty body; HttpException with the status on failure.</summary>
        public T SendHttpGetRequest<T>(string path, NameValueCollection query)
        {
            using (var response = SendHttpGetRequest(path, query))
            {
                if (!response.IsSuccessStatusCode)
                    throw new HttpException((int)response.StatusCode,
                        $"The request {response.RequestMessage?.RequestUri} has failed: {(int)response.StatusCode} {response.StatusCode} {response.ReasonPhrase}");
                var body = response.Content.ReadAsStringAsync().Result;
                if (string.IsNullOrWhiteSpace(body)) return default(T);
                return (T)new XmlSerializer(typeof(T)).Deserialize(new StringReader(body));
            }
        }

        public HttpResponseMessage SendHttpPostRequest(Uri uri, HttpContent content)
        {
            _log.Write(LoggingOracle.LogMessageType.Information, "POST " + uri);
            return _client.PostAsync(uri, content).Result;
        }

        public void Dispose()
        {
            _client.Dispose();
        }
    }
}
