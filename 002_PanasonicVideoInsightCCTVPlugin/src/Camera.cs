/*
 * Holds one camera record as the service sends it inside ArrayOfCamera: its type, ID, network
 * address, PTZ flag, name and the ID of its server.
 */
namespace PanasonicVideoInsightCCTVPlugin {
    using System.Xml.Serialization;
    using System.Runtime.Serialization;
    
    
    /// <remarks/>
    [System.Xml.Serialization.XmlRootAttribute(Namespace="http://schemas.datacontract.org/2004/07/InsightAPIService")]
    public class Camera {
        
        /// <remarks/>
        [System.Runtime.Serialization.DataMemberAttribute(Order=0)]
        public string CameraType {
            get;
            set;
        }
        
        /// <remarks/>
        [System.Runtime.Serialization.DataMemberAttribute(Order=1)]
        public long ID {
            // ID is a long, while ExportProgressQuery.CameraID is a ulong, so passing a camera's
            // ID there needs an explicit cast.
            get;
            set;
        }
        
        /// <remarks/>
        [System.Runtime.Serialization.DataMemberAttribute(Order=2)]
        public string IPAddress {
            get;
            set;
        }
        
        /// <remarks/>
        [System.Runtime.Serialization.DataMemberAttribute(Order=3)]
        public bool IsPtz {
            // IsPtz is false whenever the element is missing from the XML.
            get;
            set;
        }
        
        /// <remarks/>
        [System.Runtime.Serialization.DataMemberAttribute(Order=4)]
        public string Name {
            get;
            set;
        }
        
        /// <remarks/>
        [System.Runtime.Serialization.DataMemberAttribute(Order=5)]
        public long ServerID {
            // ServerID is a long, the same type as Server.ID.
            get;
            set;
        }
    }
}
