/*
 * Holds four optional strings about a report's customer, creator and author; it extends only
 * INotifyPropertyChanged, not ISyncable, and null fields are left out of the JSON.
 */
using System.ComponentModel;
using Newtonsoft.Json;
using Newtonsoft.Json.Serialization;

namespace DalnoFen.Interfaces.Portal
{
    [JsonObject(MemberSerialization.OptIn, ItemNullValueHandling = NullValueHandling.Ignore, NamingStrategyType = typeof(CamelCaseNamingStrategy))]
    public interface IReportData : INotifyPropertyChanged
    {
        [JsonProperty]
        string CustomerName { get; set; }

        [JsonProperty]
        string CreatorName { get; set; }

        [JsonProperty]
        string CreatorEmail { get; set; }

        [JsonProperty]
        string Author { get; set; }
    }
}
