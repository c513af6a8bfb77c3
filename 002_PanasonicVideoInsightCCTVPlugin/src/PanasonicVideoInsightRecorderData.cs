using System.Collections.Generic;
using System.Xml.Serialization;
using IXLAVO.Integration.Util;
using IXLAVO.Integriti.Integration.Interface.InterfaceTypes;

namespace PanasonicVideoInsightCCTVPlugin
{
    /// <summary>
    /// A recorder's settings as the host stores them (its device attributes, serialised): where the
    /// Video Insight service is and who logs in, plus what the last refresh learnt from it.
    /// </summary>
    public class PanasonicVideoInsightRecorderData
    {
        /// <summary>The service's address; requests go under http://Address:Port/api/v1/.</summary>
        public HttpConnectionOptions HttpConnectionOptions { get; set; } = new HttpConnectionOptions { Port = 8090, BasePath = "api/v1/" };

        public List<Server> Servers { get; set; } = new List<Server>();

        public List<PanasonicVIRule> TriggerRules { get; set; } = new List<PanasonicVIRule>();

        public List<PanasonicVITriggerRuleCommandData> TriggerRuleCommands { get; set; } = new List<PanasonicVITriggerRuleCommandData>();

        /// <summary>Seconds between two reads of the service's system logs.</summary>
        public int LogLookupFrequency { get; set; } = 10;

        /// <summary>The recorder's camera devices by camera id (set by the host's side, not stored).</summary>
        [XmlIgnore]
        public Dictionary<long, DeviceInfo> AllAdvancedCamerasByIdMap { get; } = new Dictionary<long, DeviceInfo>();

        [XmlIgnore]
        public IntegrationSession Session { get; } = new IntegrationSession();

        public int GetLogLookupFrequency()
        {
            return LogLookupFrequency;
        }

        public RecorderConnectionDetails ToConnectDetailsObject()
        {
            return new RecorderConnectionDetails
            {
                Address = HttpConnectionOptions.Address,
                Port = HttpConnectionOptions.Port,
                Username = HttpConnectionOptions.Username,
                Password = HttpConnectionOptions.Password
            };
        }

        public void FromConnectDetails(RecorderConnectionDetails details)
        {
            HttpConnectionOptions.Address = details.Address;
            HttpConnectionOptions.Port = details.Port;
            HttpConnectionOptions.Username = details.Username;
            HttpConnectionOptions.Password = details.Password;
        }
    }
}
