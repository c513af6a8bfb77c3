/*
 * Wraps a list of Camera records as the root of an ArrayOfCamera XML document, where each camera
 * is a Camera element repeated directly under the root with no wrapper element.
 */
namespace PanasonicVideoInsightCCTVPlugin {
    
    
    /// <summary>
    /// Array of Camera objects.
    /// </summary>
    [System.Xml.Serialization.XmlRootAttribute("ArrayOfCamera", Namespace="http://schemas.datacontract.org/2004/07/InsightAPIService")]
    public class ArrayOfCamera {
        
        /// <summary>
        /// Starts as an empty list, so a document with no Camera elements gives an empty list, not
        /// null.
        /// </summary>
        private System.Collections.Generic.List<Camera> camerasField = new System.Collections.Generic.List<Camera>();
        
        /// <summary>
        /// Array of Camera objects
        /// </summary>
        [System.Xml.Serialization.XmlElementAttribute("Camera")]
        public System.Collections.Generic.List<Camera> Cameras {
            get {
                return this.camerasField;
            }
            set {
                this.camerasField = value;
            }
        }
    }
    
}
