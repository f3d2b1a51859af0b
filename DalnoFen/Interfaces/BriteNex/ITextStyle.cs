using DalnoFen.JsonConverter;
using DalnoFen.Types;
using Newtonsoft.Json;
using Newtonsoft.Json.Converters;
using Newtonsoft.Json.Serialization;
using System.ComponentModel;
using System.Drawing;

namespace DalnoFen.Interfaces.BriteNex
{
    /// <summary>
    /// Not ISyncable, unlike most contracts here; a style is not synced by itself.
    /// </summary>
    [JsonObject(MemberSerialization.OptIn, ItemNullValueHandling = NullValueHandling.Ignore, NamingStrategyType = typeof(CamelCaseNamingStrategy))]
    public interface ITextStyle
    {
        /// <summary>
        /// Sets/gets the forecolor
        /// </summary>
        /// <value></value>
        [JsonProperty]
        [JsonConverter(typeof(ColorJsonConverter))]
        Color? ForeColor { get; set; }
        /// <summary>
        /// Sets/Gets the background color
        /// </summary>
        /// <value></value>
        [JsonProperty]
        [JsonConverter(typeof(ColorJsonConverter))]
        Color? BackColor { get; set; }
        /// <summary>
        /// Sets/Gets the size of the text
        /// </summary>
        /// <value></value>
        [DefaultValue(TextSizeEnum.Normal)]
        [JsonProperty]
        [JsonConverter(typeof(StringEnumConverter))]
        TextSizeEnum Size { get; set; }
        /// <summary>
        /// Sets/gets a value indicating if the text shoud be displayed bold
        /// </summary>
        /// <value></value>
        [JsonProperty]
        bool IsBold { get; set; }
        /// <summary>
        /// Sets/Gets a value indicating of the text should be displayed underline
        /// </summary>
        /// <value></value>
        [JsonProperty]
        bool IsUnderline { get; set; }
        /// <summary>
        /// Sets/Gets a value indicating if the text should be displayed italic
        /// </summary>
        /// <value></value>
        [JsonProperty]
        bool IsItalic { get; set; }
        /// <summary>
        /// Sets/Gets the alignment of the text
        /// </summary>
        /// <value></value>
        [DefaultValue(TextAlignmentEnum.Left)]
        [JsonProperty]
        [JsonConverter(typeof(StringEnumConverter))]
        TextAlignmentEnum Alignment { get; set; }
    }
}
