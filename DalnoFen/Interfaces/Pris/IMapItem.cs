/*
 * Describes one field mapping between a source name and a database table and index, with flags for
 * use in tasks and in updates. Field, table, value and both flags are serialized. IsValid and
 * ControlType are JsonIgnore, so the serializer neither writes nor restores them.
 */
using System.ComponentModel;
using Newtonsoft.Json;
using Newtonsoft.Json.Serialization;

namespace DalnoFen.Interfaces.Pris
{
    [JsonObject(MemberSerialization.OptIn, ItemNullValueHandling = NullValueHandling.Ignore, NamingStrategyType = typeof(CamelCaseNamingStrategy))]
    public interface IMapItem: ISyncable, INotifyPropertyChanged
    {

        [JsonProperty]
        string Field { get; set; }

        [JsonProperty]
        string IndexName { get; set; }

        [JsonProperty]
        string SourceName { get; set; }

        [JsonProperty]
        string Table { get; set; }

        [JsonProperty]
        bool UseForTasks { get; set; }

        [JsonProperty]
        bool UseForUpdate { get; set; }

        [JsonProperty]
        string Value { get; set; }

        [JsonProperty]
        string ValueProperty { get; set; }

        [JsonIgnore]
        bool IsValid { get; }

        [JsonIgnore]
        string ControlType { get; set; }
    }
}
