/*
 * Declares a signature image with the same members as ICanvasData, for JSON and XML serialization.
 */
using Newtonsoft.Json;
using Newtonsoft.Json.Serialization;
using System.Drawing;
using System.Xml.Serialization;

namespace DalnoFen.Interfaces
{
    [XmlType]
    [JsonObject(MemberSerialization.OptIn, ItemNullValueHandling = NullValueHandling.Ignore, NamingStrategyType = typeof(CamelCaseNamingStrategy))]
    public interface ISignatureImage
    {
        [JsonProperty]
        [XmlElement]
        string Image { get; set; }

        [JsonProperty]
        [XmlArray]
        PointF[] SignatureData { get; set; }

        /// <summary>
        /// Its result decides, in Json.NET and XmlSerializer alike, whether Image is written.
        /// </summary>
        bool ShouldSerializeImage();
    }
}
