/*
 * Declares canvas data, an image string and signature points, for JSON and XML serialization.
 */
using Newtonsoft.Json;
using Newtonsoft.Json.Serialization;
using System.Drawing;
using System.Xml.Serialization;

namespace DalnoFen.Interfaces
{
    [XmlType]
    [JsonObject(MemberSerialization.OptIn, ItemNullValueHandling = NullValueHandling.Ignore, NamingStrategyType = typeof(CamelCaseNamingStrategy))]
    public interface ICanvasData
    {
        [JsonProperty]
        [XmlElement]
        string Image { get; set; }

        [JsonProperty]
        [XmlArray]
        PointF[] SignatureData { get; set; }

        /// <summary>
        /// Json.NET and XmlSerializer both call ShouldSerializeImage to decide whether Image is
        /// written.
        /// </summary>
        bool ShouldSerializeImage();
    }
}
