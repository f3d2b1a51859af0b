/*
 * Describes a designer color scheme that Newtonsoft.Json writes as a camel-cased object, so
 * ErrorColor becomes "errorColor". Every Color goes through ColorJsonConverter, and the double
 * goes through the project's DecimalConverter. The alias for DecimalConverter is needed because
 * System.ComponentModel, imported for INotifyPropertyChanged, also has a DecimalConverter type,
 * and the bare name would be ambiguous.
 */
using System.ComponentModel;
using System.Drawing;
using DalnoFen.JsonConverter;
using DecimalConverter = DalnoFen.JsonConverter.DecimalConverter;
using Newtonsoft.Json;
using Newtonsoft.Json.Serialization;

namespace DalnoFen.Interfaces.Designer
{
    /// <summary>
    /// OptIn means members without JsonProperty are skipped, and a null value is left out of the
    /// output rather than written as null.
    /// </summary>
    [JsonObject(MemberSerialization.OptIn, ItemNullValueHandling = NullValueHandling.Ignore, NamingStrategyType = typeof(CamelCaseNamingStrategy))]
    public interface IColorSchema : ISyncable, INotifyPropertyChanged
    {
        [JsonProperty]
        [JsonConverter(typeof(ColorJsonConverter))]
        Color ErrorColor { get; set; }

        [JsonProperty]
        [JsonConverter(typeof(ColorJsonConverter))]
        Color NavigationFontColor { get; set; }

        [JsonProperty]
        [JsonConverter(typeof(ColorJsonConverter))]
        Color SchemaColor1 { get; set; }

        [JsonProperty]
        [JsonConverter(typeof(ColorJsonConverter))]
        Color SchemaColor2 { get; set; }

        [JsonProperty]
        [JsonConverter(typeof(ColorJsonConverter))]
        Color SchemaColor3 { get; set; }

        [JsonProperty]
        [JsonConverter(typeof(ColorJsonConverter))]
        Color SchemaFontColor1 { get; set; }

        [JsonProperty]
        [JsonConverter(typeof(ColorJsonConverter))]
        Color SchemaFontColor2 { get; set; }

        [JsonProperty]
        [JsonConverter(typeof(ColorJsonConverter))]
        Color SchemaFontColor3 { get; set; }

        /// <summary>
        /// StandardColorVariation and Title are the only values here that are not colors, and
        /// nothing in this contract bounds the range of StandardColorVariation.
        /// </summary>
        [JsonProperty]
        [JsonConverter(typeof(DecimalConverter))]
        double StandardColorVariation { get; set; }

        [JsonProperty]
        string Title { get; set; }

        [JsonProperty]
        [JsonConverter(typeof(ColorJsonConverter))]
        Color ValidationColorFail { get; set; }

        [JsonProperty]
        [JsonConverter(typeof(ColorJsonConverter))]
        Color ValidationColorSuccess { get; set; }
    }
}
