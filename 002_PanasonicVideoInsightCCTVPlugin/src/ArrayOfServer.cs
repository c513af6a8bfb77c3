/*
 * Models the server list the service returns as a tree. ArrayOfServer is the root and holds Server
 * records. Each Server nests a list of NetworkProfile entries and one ServerStatus, and the
 * ServerStatus in turn nests a list of CameraStatus entries. Only the root list is created up
 * front. The nested lists and the status are auto-properties with no initializer, so they stay
 * null unless the XML contains them or code assigns them. Unlike the root list, the nested lists
 * carry no XmlElement attribute, so XmlSerializer reads each from a wrapper element holding its
 * items.
 */
namespace PanasonicVideoInsightCCTVPlugin {
    
    
    /// <remarks/>
    [System.Xml.Serialization.XmlRootAttribute("ArrayOfServer", Namespace="http://schemas.datacontract.org/2004/07/InsightAPIService")]
    public class ArrayOfServer {
        
        /// <summary>
        /// Created empty, so a root with no Server children gives an empty list instead of null.
        /// </summary>
        private System.Collections.Generic.List<Server> serversField = new System.Collections.Generic.List<Server>();
        
        /// <remarks/>
        [System.Xml.Serialization.XmlElementAttribute("Server")]
        public System.Collections.Generic.List<Server> Servers {
            get {
                return this.serversField;
            }
            set {
                this.serversField = value;
            }
        }
    }
    
    /// <remarks/>
    [System.Xml.Serialization.XmlRootAttribute(Namespace="http://schemas.datacontract.org/2004/07/InsightAPIService")]
    public class Server {
        
        /// <remarks/>
        [System.Runtime.Serialization.DataMemberAttribute(Order=0)]
        public long ID {
            // ID is a long, the same type as Camera.ServerID and Task.ServerID.
            get;
            set;
        }
        
        /// <remarks/>
        [System.Runtime.Serialization.DataMemberAttribute(Order=1)]
        public string Name {
            get;
            set;
        }
        
        /// <remarks/>
        [System.Runtime.Serialization.DataMemberAttribute(Order=2)]
        public System.Collections.Generic.List<NetworkProfile> NetworkProfiles {
            // There is no initializer, so this is null when the XML has no NetworkProfiles
            // element. XmlSerializer expects a NetworkProfiles wrapper with NetworkProfile items
            // inside it.
            get;
            set;
        }
        
        /// <remarks/>
        [System.Runtime.Serialization.DataMemberAttribute(Order=3)]
        public string RecordingPath {
            get;
            set;
        }
        
        /// <remarks/>
        [System.Runtime.Serialization.DataMemberAttribute(Order=4)]
        public bool SecurityEnabled {
            get;
            set;
        }
        
        /// <remarks/>
        [System.Runtime.Serialization.DataMemberAttribute(Order=5)]
        public ServerStatus ServerStatus {
            // The property shares the name of its type. It stays null when the XML has no
            // ServerStatus element, so readers must check it before reaching its CameraStatus
            // list.
            get;
            set;
        }
    }
    
    /// <remarks/>
    [System.Xml.Serialization.XmlRootAttribute(Namespace="http://schemas.datacontract.org/2004/07/InsightAPIService")]
    public class NetworkProfile {
        
        /// <remarks/>
        [System.Runtime.Serialization.DataMemberAttribute(Order=0)]
        public long CommandPort {
            // The ports, ID and frame limit are longs, while IPAddress is plain text that nothing
            // here validates or parses.
            get;
            set;
        }
        
        /// <remarks/>
        [System.Runtime.Serialization.DataMemberAttribute(Order=1)]
        public long DataPort {
            get;
            set;
        }
        
        /// <remarks/>
        [System.Runtime.Serialization.DataMemberAttribute(Order=2)]
        public long ID {
            get;
            set;
        }
        
        /// <remarks/>
        [System.Runtime.Serialization.DataMemberAttribute(Order=3)]
        public string IPAddress {
            get;
            set;
        }
        
        /// <remarks/>
        [System.Runtime.Serialization.DataMemberAttribute(Order=4)]
        public long MaximumFramesPerSecond {
            get;
            set;
        }
        
        /// <remarks/>
        [System.Runtime.Serialization.DataMemberAttribute(Order=5)]
        public string Name {
            get;
            set;
        }
    }

    /// <remarks/>
    [System.Xml.Serialization.XmlRootAttribute(Namespace="http://schemas.datacontract.org/2004/07/InsightAPIService")]
    public class ServerStatus {
        
        /// <remarks/>
        [System.Runtime.Serialization.DataMemberAttribute(Order=0)]
        public long AvailableCameras {
            // AvailableCameras and MaxCameras are separate long counts, and nothing here checks
            // that one stays within the other.
            get;
            set;
        }
        
        /// <remarks/>
        [System.Runtime.Serialization.DataMemberAttribute(Order=1)]
        public float CPUUsage {
            get;
            set;
        }
        
        /// <remarks/>
        [System.Runtime.Serialization.DataMemberAttribute(Order=2)]
        public System.Collections.Generic.List<CameraStatus> CameraStatus {
            // Like NetworkProfiles, this list has no initializer and no XmlElement attribute. It
            // is null when absent, and it is read from a wrapper element holding CameraStatus
            // items.
            get;
            set;
        }
        
        /// <remarks/>
        [System.Runtime.Serialization.DataMemberAttribute(Order=3)]
        public string DiskSpace {
            // DiskSpace, TotalMemory and Version are strings, while MemoryUsage is a double. Any
            // sizes in the strings are passed through as text and need parsing before comparison.
            get;
            set;
        }
        
        /// <remarks/>
        [System.Runtime.Serialization.DataMemberAttribute(Order=4)]
        public long MaxCameras {
            get;
            set;
        }
        
        /// <remarks/>
        [System.Runtime.Serialization.DataMemberAttribute(Order=5)]
        public double MemoryUsage {
            get;
            set;
        }
        
        /// <remarks/>
        [System.Runtime.Serialization.DataMemberAttribute(Order=6)]
        public string NetworkStatus {
            // NetworkStatus and SerialNumber are free text, stored exactly as received.
            get;
            set;
        }
        
        /// <remarks/>
        [System.Runtime.Serialization.DataMemberAttribute(Order=7)]
        public string SerialNumber {
            get;
            set;
        }
        
        /// <remarks/>
        [System.Runtime.Serialization.DataMemberAttribute(Order=8)]
        public string TotalMemory {
            get;
            set;
        }
        
        /// <remarks/>
        [System.Runtime.Serialization.DataMemberAttribute(Order=9)]
        public string Version {
            get;
            set;
        }
    }
}
