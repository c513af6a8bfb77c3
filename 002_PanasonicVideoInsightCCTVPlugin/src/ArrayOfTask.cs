/*
 * Defines the task record and the ArrayOfTask root that holds a list of tasks as repeated Task
 * elements directly under the root.
 */
namespace PanasonicVideoInsightCCTVPlugin {
    using System.Xml.Serialization;
    using System.Runtime.Serialization;
    
    /// <remarks/>
    [System.Xml.Serialization.XmlRootAttribute(Namespace="http://schemas.datacontract.org/2004/07/InsightAPIService")]
    public class Task {
        
        /// <remarks/>
        [System.Runtime.Serialization.DataMemberAttribute(Order=0)]
        public long TaskID {
            // Inside this namespace, the bare name Task resolves to this class before any imported
            // System.Threading.Tasks.Task. Code here that means the threading type must qualify
            // it.
            get;
            set;
        }
        
        /// <remarks/>
        [System.Runtime.Serialization.DataMemberAttribute(Order=1)]
        public long ServerID {
            // Members are declared, and written by XmlSerializer, in the order TaskID, ServerID,
            // Name, Enabled. This matches their Order values, not alphabetical order.
            get;
            set;
        }
        
        /// <remarks/>
        [System.Runtime.Serialization.DataMemberAttribute(Order=2)]
        public string Name {
            get;
            set;
        }
        
        /// <remarks/>
        [System.Runtime.Serialization.DataMemberAttribute(Order=3)]
        public bool Enabled {
            get;
            set;
        }
    }

    /// <remarks/>
    [System.Xml.Serialization.XmlRootAttribute("ArrayOfTask", Namespace="http://schemas.datacontract.org/2004/07/InsightAPIService")]
    public class ArrayOfTask {
        
        /// <summary>
        /// An empty list by default, so a root with no Task children gives an empty list, not null.
        /// </summary>
        private System.Collections.Generic.List<Task> tasksField = new System.Collections.Generic.List<Task>();
        
        /// <remarks/>
        [System.Xml.Serialization.XmlElementAttribute("Task")]
        public System.Collections.Generic.List<Task> Tasks {
            get {
                return this.tasksField;
            }
            set {
                this.tasksField = value;
            }
        }
    }
}
