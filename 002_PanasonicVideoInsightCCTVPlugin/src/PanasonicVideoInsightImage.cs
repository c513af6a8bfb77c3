/*
 * Pairs a received System.Drawing image with the time it was taken, and disposing the pair
 * disposes the image.
 */
namespace PanasonicVideoInsightCCTVPlugin {
    using System;
    
    
    /// <summary>
    /// Image object used when recieving images
    /// </summary>
    public class PanasonicVideoInsightImage : System.IDisposable {
        
        private System.Drawing.Image imageField;
        
        /// <summary>
        /// Keeps the UTC offset along with the time, and Dispose does not touch it.
        /// </summary>
        private System.DateTimeOffset timeStampField;
        
        public System.Drawing.Image Image {
            get {
                return this.imageField;
            }
            set {
                this.imageField = value;
            }
        }
        
        public System.DateTimeOffset TimeStamp {
            get {
                return this.timeStampField;
            }
            set {
                this.timeStampField = value;
            }
        }
        
        /// <summary>
        /// Disposes this object.
        /// </summary>
        public void Dispose() {
            // This object owns Image, so any other holder of the same reference sees it disposed.
            // Image must be set first, because a null Image makes this call throw
            // NullReferenceException.
            this.Image.Dispose();
        }
    }
    
}
