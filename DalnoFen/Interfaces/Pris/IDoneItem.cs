/*
 * Pairs a field name with a value as a two-string JSON object; IsValid has no setter and is
 * JsonIgnore, so it never appears in the JSON.
 */
using System.ComponentModel;
using Newtonsoft.Json;
using Newtonsoft.Json.Serialization;

namespace DalnoFen.Interfaces.Pris
{
    [JsonObject(MemberSerialization.OptIn, ItemNullValueHandling = NullValueHandling.Ignore, NamingStrategyType = typeof(CamelCaseNamingStrategy))]
    public interface IDoneItem : ISyncable, INotifyPropertyChanged
    {
        [JsonProperty]
        string Field { get; set; }

        [JsonProperty]
        string Value { get; set; }

        [JsonIgnore]
        bool IsValid { get; }
    }
}
