/*
 * Declares a serializable binding of a content string to a target kind, with inherited sync fields
 * and change notification.
 */
using DalnoFen.JsonConverter;
using DalnoFen.Types;
using Newtonsoft.Json;
using Newtonsoft.Json.Converters;
using Newtonsoft.Json.Serialization;
using System.ComponentModel;

namespace DalnoFen.Interfaces.BriteNex
{
    [JsonObject(MemberSerialization.OptIn, ItemNullValueHandling = NullValueHandling.Ignore, NamingStrategyType = typeof(CamelCaseNamingStrategy))]
    public interface IDataBinding : ISyncable, INotifyPropertyChanged
    {
        [JsonProperty]
        string Content { get; set; }

        /// <summary>
        /// Target is written by enum name, and its declared default is Value.
        /// </summary>
        [JsonProperty]
        [DefaultValue(DataBindingTargetEnum.Value)]
        [Newtonsoft.Json.JsonConverter(typeof(StringEnumConverter))]
        DataBindingTargetEnum Target { get; set; }
    }
}
