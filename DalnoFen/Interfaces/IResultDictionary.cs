/*
 * Declares a pair of strings, content and tag, written as JSON properties and as XML elements.
 */
using Newtonsoft.Json;
using Newtonsoft.Json.Serialization;
using System.Xml.Serialization;

namespace DalnoFen.Interfaces
{
    /// <summary>
    /// A null value in either string is left out of the JSON.
    /// </summary>
    [XmlType]
    [JsonObject(MemberSerialization.OptIn, ItemNullValueHandling = NullValueHandling.Ignore, NamingStrategyType = typeof(CamelCaseNamingStrategy))]

    public interface IResultDictionary
    {
        [JsonProperty]
        [XmlElement]
        string Content { get; set; }

        [JsonProperty]
        [XmlElement]
        string Tag { get; set; }
    }
}
