/*
 * Describes a layout serialized to camel-case JSON, writing only opted-in members and skipping
 * null values.
 */
using DalnoFen.Interfaces.Designer;
using DalnoFen.Types;
using Newtonsoft.Json;
using Newtonsoft.Json.Converters;
using Newtonsoft.Json.Serialization;
using System.ComponentModel;

namespace DalnoFen.Interfaces.BriteNex
    {
    [JsonObject(MemberSerialization.OptIn, ItemNullValueHandling = NullValueHandling.Ignore, NamingStrategyType = typeof(CamelCaseNamingStrategy))]
    public interface ILayout : IColorSchema, ISyncable, INotifyPropertyChanged
    {
        [JsonProperty]
        string IconResourceKey { get; set; }

        [JsonProperty]
        string LogoResourceKey { get; set; }

        /// <summary>
        /// PredefinedDesign is written as the enum member's name, so renaming a Design member
        /// changes the JSON.
        /// </summary>
        [JsonProperty]
        [JsonConverter(typeof(StringEnumConverter))]
        Design PredefinedDesign { get; set; }
    }
}
