/*
 * Pairs a state name with its value as a two-string camel-cased JSON object; a null Name or Value
 * is omitted.
 */
using System.ComponentModel;
using Newtonsoft.Json;
using Newtonsoft.Json.Serialization;

namespace DalnoFen.Interfaces.Pris
{
    [JsonObject(MemberSerialization.OptIn, ItemNullValueHandling = NullValueHandling.Ignore, NamingStrategyType = typeof(CamelCaseNamingStrategy))]
    public interface IStateMapping: ISyncable, INotifyPropertyChanged
    {

        [JsonProperty]
        string Name { get; set; }

        [JsonProperty]
        string Value { get; set; }
    }
}
