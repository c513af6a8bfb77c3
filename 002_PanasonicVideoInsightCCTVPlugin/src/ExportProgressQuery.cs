/*
 * Defines two service records. ExportProgressQuery describes an export of a camera clip, with its
 * time range, file name, user and progress. Alarm describes an alarm event on a camera, bounded by
 * start, key and end frames and times. The export keeps its times as strings and uses unsigned
 * IDs, while Alarm uses DateTime values and signed IDs.
 */
namespace PanasonicVideoInsightCCTVPlugin {
    using System.Xml.Serialization;
    using System.Runtime.Serialization;
    
    /// <remarks/>
    [System.Xml.Serialization.XmlRootAttribute(Namespace="http://schemas.datacontract.org/2004/07/InsightAPIService")]
    public class ExportProgressQuery {
        
        /// <remarks/>
        [System.Runtime.Serialization.DataMemberAttribute(Order=0)]
        public ulong CameraID {
            // CameraID and ClipID are ulong, so a negative value in the XML fails to deserialize,
            // and a long Camera.ID needs an explicit cast to go here.
            get;
            set;
        }
        
        /// <remarks/>
        [System.Runtime.Serialization.DataMemberAttribute(Order=1)]
        public ulong ClipID {
            get;
            set;
        }
        
        /// <remarks/>
        [System.Runtime.Serialization.DataMemberAttribute(Order=2)]
        public string EndTime {
            // EndTime and StartTime are text passed through unparsed, and nothing here checks that
            // the start comes before the end.
            get;
            set;
        }
        
        /// <remarks/>
        [System.Runtime.Serialization.DataMemberAttribute(Order=3)]
        public string FileName {
            get;
            set;
        }
        
        /// <remarks/>
        [System.Runtime.Serialization.DataMemberAttribute(Order=4)]
        public uint Progress {
            // Progress is a uint, so it cannot go negative, and no upper bound is enforced here.
            get;
            set;
        }
        
        /// <remarks/>
        [System.Runtime.Serialization.DataMemberAttribute(Order=5)]
        public string StartTime {
            get;
            set;
        }
        
        /// <remarks/>
        [System.Runtime.Serialization.DataMemberAttribute(Order=6)]
        public string UserName {
            get;
            set;
        }
    }
    
    /// <remarks/>
    [System.Xml.Serialization.XmlRootAttribute(Namespace="http://schemas.datacontract.org/2004/07/InsightAPIService")]
    public class Alarm {
        
        /// <remarks/>
        [System.Runtime.Serialization.DataMemberAttribute(Order=0)]
        public long AlarmID {
            // The IDs here are signed longs, matching Camera.ID and Server.ID rather than the
            // unsigned IDs of ExportProgressQuery.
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
        public long EndFrame {
            get;
            set;
        }
        
        /// <remarks/>
        [System.Runtime.Serialization.DataMemberAttribute(Order=3)]
        public System.DateTime EndTime {
            // EndTime, KeyTime and StartTime are DateTime values, and a missing element leaves
            // DateTime.MinValue. The frame numbers beside them are separate longs, not derived
            // from the times.
            get;
            set;
        }
        
        /// <remarks/>
        [System.Runtime.Serialization.DataMemberAttribute(Order=4)]
        public long FileID {
            get;
            set;
        }
        
        /// <remarks/>
        [System.Runtime.Serialization.DataMemberAttribute(Order=5)]
        public long KeyFrame {
            get;
            set;
        }
        
        /// <remarks/>
        [System.Runtime.Serialization.DataMemberAttribute(Order=6)]
        public System.DateTime KeyTime {
            get;
            set;
        }
        
        /// <remarks/>
        [System.Runtime.Serialization.DataMemberAttribute(Order=7)]
        public long ServerID {
            get;
            set;
        }
        
        /// <remarks/>
        [System.Runtime.Serialization.DataMemberAttribute(Order=8)]
        public long StartFrame {
            get;
            set;
        }
        
        /// <remarks/>
        [System.Runtime.Serialization.DataMemberAttribute(Order=9)]
        public System.DateTime StartTime {
            get;
            set;
        }
    }
}
