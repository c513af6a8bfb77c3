/*
 * Defines one system log entry from the service and the ArrayOfSystemLog root that holds entries
 * as repeated SystemLog elements. Each entry ties a message to a server, camera, application and
 * component, with a source line, error count, log type and log time. The time stays a string, so
 * ordering by time needs parsing.
 */
namespace PanasonicVideoInsightCCTVPlugin {
    using System.Xml.Serialization;
    using System.Runtime.Serialization;
    
    
    /// <remarks/>
    [System.Xml.Serialization.XmlRootAttribute(Namespace="http://schemas.datacontract.org/2004/07/InsightAPIService")]
    public class SystemLog {
        
        /// <remarks/>
        [System.Runtime.Serialization.DataMemberAttribute(Order=0)]
        public long ApplicationID {
            // The element name comes from the property name, so it must match the service's.
            get;
            set;
        }
        
        /// <remarks/>
        [System.Runtime.Serialization.DataMemberAttribute(Order=1)]
        public long CameraID {
            get;
            set;
        }
        
        /// <remarks/>
        [System.Runtime.Serialization.DataMemberAttribute(Order=2)]
        public string Component {
            get;
            set;
        }
        
        /// <remarks/>
        [System.Runtime.Serialization.DataMemberAttribute(Order=3)]
        public long ErrorCount {
            // ErrorCount and Line are longs. A missing element leaves 0, which cannot be told
            // apart from a real zero.
            get;
            set;
        }
        
        /// <remarks/>
        [System.Runtime.Serialization.DataMemberAttribute(Order=4)]
        public long Line {
            get;
            set;
        }
        
        /// <remarks/>
        [System.Runtime.Serialization.DataMemberAttribute(Order=5)]
        public long LogID {
            get;
            set;
        }
        
        /// <remarks/>
        [System.Runtime.Serialization.DataMemberAttribute(Order=6)]
        public string LogTime {
            // LogTime is text, while LogID is a separate long, so the two are not derived from
            // each other.
            get;
            set;
        }
        
        /// <remarks/>
        [System.Runtime.Serialization.DataMemberAttribute(Order=7)]
        public int LogType {
            // LogType is an int code, and no mapping of its values is defined here.
            get;
            set;
        }
        
        /// <remarks/>
        [System.Runtime.Serialization.DataMemberAttribute(Order=8)]
        public string Message {
            get;
            set;
        }
        
        /// <remarks/>
        [System.Runtime.Serialization.DataMemberAttribute(Order=9)]
        public long ServerID {
            get;
            set;
        }
    }
    
    /// <remarks/>
    [System.Xml.Serialization.XmlRootAttribute("ArrayOfSystemLog", Namespace="http://schemas.datacontract.org/2004/07/InsightAPIService")]
    public class ArrayOfSystemLog {
        
        /// <summary>
        /// Starts as an empty list, so a root with no SystemLog children gives an empty list. The
        /// setter accepts anything assigned, including null.
        /// </summary>
        private System.Collections.Generic.List<SystemLog> systemLogsField = new System.Collections.Generic.List<SystemLog>();
        
        /// <remarks/>
        [System.Xml.Serialization.XmlElementAttribute("SystemLog")]
        public System.Collections.Generic.List<SystemLog> SystemLogs {
            get {
                return this.systemLogsField;
            }
            set {
                this.systemLogsField = value;
            }
        }
    }
}
