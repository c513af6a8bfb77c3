/*
 * A single shared instance passes the host's recorder registrations and stop requests to the
 * persisted-connection engine. Registering starts a connection for the recorder device, and
 * stopping ends the one kept under that recorder's Id.
 */
using System;
using IXLAVO.Integriti.Integration.Interface;
using IXLAVO.Integriti.Integration.Interface.InterfaceTypes;

namespace PanasonicVideoInsightCCTVPlugin.PluginDescription
{
    /// <summary>Hands the host's recorders to the persisted-connection engine.</summary>
    public class PanasonicVideoInsightRecorderDataConnectionManager
    {
        public static PanasonicVideoInsightRecorderDataConnectionManager Instance { get; } = new PanasonicVideoInsightRecorderDataConnectionManager();

        public void RegisterRecorder(IHostInterface host, DeviceInfo recorder)
        {
            PanasonicVideoInsightPersistedConnection.BeginPersistedConnection(recorder);
        }

        public void StopRecorderConnection(Guid recorderId)
        {
            PanasonicVideoInsightPersistedConnection.StopPersistedConnection(recorderId);
        }
    }
}
