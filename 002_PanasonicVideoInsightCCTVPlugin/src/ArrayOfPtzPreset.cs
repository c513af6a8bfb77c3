/*
 * Defines the preset record and the ArrayOfPtzPreset root that carries a list of them. With
 * XmlSerializer, each preset is a PtzPreset element repeated directly under the root.
 */
namespace PanasonicVideoInsightCCTVPlugin {
    using System.Xml.Serialization;
    
    
    /// <remarks/>
    [System.Xml.Serialization.XmlRootAttribute(Namespace="http://schemas.datacontract.org/2004/07/InsightAPIService")]
    public class PtzPreset {
        
        /// <remarks/>
        [System.Runtime.Serialization.DataMemberAttribute(Order=0)]
        public int PresetID {
            // PresetID is an int, narrower than the long IDs of Camera and Server, so a value
            // above int.MaxValue fails to deserialize.
            get;
            set;
        }
        
        /// <remarks/>
        [System.Runtime.Serialization.DataMemberAttribute(Order=1)]
        public string PresetName {
            get;
            set;
        }
    }
    
    /// <remarks/>
    [System.Xml.Serialization.XmlRootAttribute("ArrayOfPtzPreset", Namespace="http://schemas.datacontract.org/2004/07/InsightAPIService")]
    public class ArrayOfPtzPreset {
        
        /// <summary>
        /// Initialised so the list is empty rather than null when the document has no PtzPreset
        /// elements. The setter stores whatever it is given, including null.
        /// </summary>
        private System.Collections.Generic.List<PtzPreset> ptzPresetsField = new System.Collections.Generic.List<PtzPreset>();
        
        /// <remarks/>
        [System.Xml.Serialization.XmlElementAttribute("PtzPreset")]
        public System.Collections.Generic.List<PtzPreset> PtzPresets {
            get {
                return this.ptzPresetsField;
            }
            set {
                this.ptzPresetsField = value;
            }
        }
    }
}
