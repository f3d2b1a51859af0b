/*
 * Stores a signature's point array and an image string and notifies listeners of real changes. The
 * image is written to JSON only when it has text.
 */
using System.Drawing;
using DalnoFen.Interfaces;
using Newtonsoft.Json;

namespace DalnoFen.Models
{
    public class SignatureImage : NotifyBase, ISignatureImage
    {
        private PointF[] _signatureData;
        public PointF[] SignatureData {
            get => _signatureData;
            set {
                // Only a different array reference counts as a change, so editing the points in
                // place raises nothing.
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
        /// Json.NET checks this before writing Image, which drops a blank image from the output.
        /// </summary>
        public bool ShouldSerializeImage()
        {
            return !string.IsNullOrWhiteSpace(Image);
        }
    }
}
