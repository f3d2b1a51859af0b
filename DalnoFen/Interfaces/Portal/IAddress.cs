/*
 * Describes a postal address serialized as a flat camel-cased object of five strings; under the
 * ignore-null setting an unset Zip, for example, is omitted from the JSON instead of appearing as
 * "zip": null.
 */
using System.ComponentModel;
using Newtonsoft.Json;
using Newtonsoft.Json.Serialization;

namespace DalnoFen.Interfaces.Portal
{
    [JsonObject(MemberSerialization.OptIn, ItemNullValueHandling = NullValueHandling.Ignore, NamingStrategyType = typeof(CamelCaseNamingStrategy))]
    public interface IAddress : ISyncable, INotifyPropertyChanged
    {

        [JsonProperty]
        string Country { get; set; }

        [JsonProperty]
        string StreetNumber { get; set; }

        [JsonProperty]
        string Zip { get; set; }

        [JsonProperty]
        string City { get; set; }

        [JsonProperty]
        string Street { get; set; }
    }
}
