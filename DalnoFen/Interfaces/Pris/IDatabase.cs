/*
 * Describes a database connection. Only ConnectionString and Type reach the JSON. Server,
 * database, authentication, user, password, parameter and both flags are JsonIgnore, so after
 * deserialization they hold whatever the implementation gives them, not values from the JSON.
 */
using System.ComponentModel;
using Newtonsoft.Json;
using Newtonsoft.Json.Serialization;

namespace DalnoFen.Interfaces.Pris
{
    [JsonObject(MemberSerialization.OptIn, ItemNullValueHandling = NullValueHandling.Ignore, NamingStrategyType = typeof(CamelCaseNamingStrategy))]
    public interface IDatabase : ISyncable, INotifyPropertyChanged
    {

        [JsonProperty]
        string ConnectionString { get; set; }

        [JsonProperty]
        string Type { get; set; }

        [JsonIgnore]
        string ServerName { get; set; }

        [JsonIgnore]
        string DatabaseName { get; set; }

        [JsonIgnore]
        string AuthenticationMode { get; set; }

        [JsonIgnore]
        string UserName { get; set; }

        [JsonIgnore]
        string Password { get; set; }

        [JsonIgnore]
        string Parameter { get; set; }

        [JsonIgnore]
        bool IsValid { get; }

        [JsonIgnore]
        bool IsDatabaseOrganice { get; set; }
    }
}
