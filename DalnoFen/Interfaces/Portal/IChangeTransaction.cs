/*
 * Describes one change record: which server action, on which item id, when, and for which data
 * type. Unlike most interfaces here it does not extend ISyncable.
 */
using DalnoFen.JsonConverter;
using DalnoFen.Types;
using Newtonsoft.Json;
using Newtonsoft.Json.Converters;
using Newtonsoft.Json.Serialization;
using System;
using System.ComponentModel;

namespace DalnoFen.Interfaces.Portal
{
    [JsonObject(MemberSerialization.OptIn, ItemNullValueHandling = NullValueHandling.Ignore, NamingStrategyType = typeof(CamelCaseNamingStrategy))]
    public interface IChangeTransaction : INotifyPropertyChanged
    {
        /// <summary>
        /// JsonRequired makes deserialization throw when "action" is absent, and
        /// StringEnumConverter writes the enum member's name, not its number.
        /// </summary>
        [JsonProperty]
        [JsonRequired]
        [JsonConverter(typeof(StringEnumConverter))]
        ServerAction Action { get; set; }

        [JsonProperty]
        [JsonConverter(typeof(StringGuidConverter))]
        Guid? Id { get; set; }

        [JsonProperty]
        [JsonConverter(typeof(DateTimeJsonConverter))]
        DateTimeOffset Timestamp { get; set; }

        [JsonProperty]
        [JsonConverter(typeof(StringEnumConverter))]
        ExchangeDataTypes Type { get; set; }
    }
}
