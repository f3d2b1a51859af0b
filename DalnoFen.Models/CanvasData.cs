/*
 * Holds a signature as an array of points plus an optional image string, and raises a property
 * change only when a new value differs; Json.NET leaves Image out of the output when it is blank.
 */
using System.Drawing;
using DalnoFen.Interfaces;
using Newtonsoft.Json;

namespace DalnoFen.Models
{
    public class CanvasData : NotifyBase, ICanvasData
    {
        private PointF[] _signatureData;
        public PointF[] SignatureData {
            get => _signatureData;
            set {
                // Arrays compare by reference here, so assigning a new array with the same points
                // still raises a change.
                if (Equals(_signatureData, value)) return;
                _signatureData = value;
                OnPropertyChanged();
            }
        }
        private string _image = "";
        public string Image {
            get => _image;
            set {
                if (string.Equals(_image, value)) return;
                _image = value;
                OnPropertyChanged();
            }
        }
        /// <summary>
        /// Json.NET calls this by its ShouldSerialize naming pattern, so null, empty or whitespace
        /// Image is not written.
        /// </summary>
        public bool ShouldSerializeImage()
        {
            return !string.IsNullOrWhiteSpace(Image);
        }
    }
}
