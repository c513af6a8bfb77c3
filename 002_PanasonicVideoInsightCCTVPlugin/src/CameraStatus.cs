/*
 * Carries a camera's live status, received as items of the CameraStatus list inside ServerStatus.
 * It covers frame size, rate and bandwidth for the main and second streams, the receive and write
 * flags, and last activity times kept as text. Every member except CameraId has a DataMember
 * order. CameraId has no DataMember order and no XmlIgnore, so XmlSerializer still writes and
 * reads it as an element after VideoFormat.
 */
namespace PanasonicVideoInsightCCTVPlugin {
    using System.Xml.Serialization;
    using System.Runtime.Serialization;
    
    
    /// <remarks/>
    [System.Xml.Serialization.XmlRootAttribute(Namespace="http://schemas.datacontract.org/2004/07/InsightAPIService")]
    public class CameraStatus {
        
        /// <remarks/>
        [System.Runtime.Serialization.DataMemberAttribute(Order=0)]
        public string CameraName {
            get;
            set;
        }
        
        /// <remarks/>
        [System.Runtime.Serialization.DataMemberAttribute(Order=1)]
        public uint FrameHeight {
            // The frame dimensions are unsigned. A negative value in the XML fails
            // deserialization instead of being stored.
            get;
            set;
        }
        
        /// <remarks/>
        [System.Runtime.Serialization.DataMemberAttribute(Order=2)]
        public double FrameRate {
            get;
            set;
        }
        
        /// <remarks/>
        [System.Runtime.Serialization.DataMemberAttribute(Order=3)]
        public uint FrameWidth {
            get;
            set;
        }
        
        /// <remarks/>
        [System.Runtime.Serialization.DataMemberAttribute(Order=4)]
        public bool IsDisabled {
            // IsDisabled, IsReceivingVideo and IsWritingVideo are independent flags. Nothing here
            // keeps them consistent with one another, and each is false when its element is
            // missing.
            get;
            set;
        }
        
        /// <remarks/>
        [System.Runtime.Serialization.DataMemberAttribute(Order=5)]
        public bool IsReceivingVideo {
            get;
            set;
        }
        
        /// <remarks/>
        [System.Runtime.Serialization.DataMemberAttribute(Order=6)]
        public bool IsWritingVideo {
            get;
            set;
        }
        
        /// <remarks/>
        [System.Runtime.Serialization.DataMemberAttribute(Order=7)]
        public string LastRecievedTime {
            // LastRecievedTime and LastWrite stay strings, unlike the DateTime fields of Alarm, so
            // comparing or sorting them requires parsing first.
            get;
            set;
        }
        
        /// <remarks/>
        [System.Runtime.Serialization.DataMemberAttribute(Order=8)]
        public string LastWrite {
            get;
            set;
        }
        
        /// <remarks/>
        [System.Runtime.Serialization.DataMemberAttribute(Order=9)]
        public double NetworkBandwidth {
            // The bandwidth values and frame rates are doubles, as the service sends them.
            get;
            set;
        }
        
        /// <remarks/>
        [System.Runtime.Serialization.DataMemberAttribute(Order=10)]
        public double SecondStreamBandwidth {
            get;
            set;
        }
        
        /// <remarks/>
        [System.Runtime.Serialization.DataMemberAttribute(Order=11)]
        public uint SecondStreamFrameHeight {
            // The second-stream fields mirror the main stream's. Width and height are unsigned, as
            // for the main frame, and rate and bandwidth are doubles.
            get;
            set;
        }
        
        /// <remarks/>
        [System.Runtime.Serialization.DataMemberAttribute(Order=12)]
        public double SecondStreamFrameRate {
            get;
            set;
        }
        
        /// <remarks/>
        [System.Runtime.Serialization.DataMemberAttribute(Order=13)]
        public uint SecondStreamFrameWidth {
            get;
            set;
        }
        
        /// <remarks/>
        [System.Runtime.Serialization.DataMemberAttribute(Order=14)]
        public string VideoFormat {
            get;
            set;
        }
        
        /// <summary>
        /// The camera's ID (Camera.ID), which joins a status to its camera.
        /// </summary>
        public long CameraId {
            // When the XML carries no CameraId element, this stays 0 until code sets it.
            get;
            set;
        }
    }
}
