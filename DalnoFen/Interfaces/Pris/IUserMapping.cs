/*
 * Holds one user mapping as the string pair CcUser and DbUser. Both are written under camelCase
 * names and left out when null, and changes are reported through INotifyPropertyChanged.
 */
using System.ComponentModel;
using Newtonsoft.Json;
using Newtonsoft.Json.Serialization;

namespace DalnoFen.Interfaces.Pris
{
    [JsonObject(MemberSerialization.OptIn, ItemNullValueHandling = NullValueHandling.Ignore, NamingStrategyType = typeof(CamelCaseNamingStrategy))]
    public interface IUserMapping : ISyncable, INotifyPropertyChanged
    {
        [JsonProperty]
        string CcUser
        {
            get;
            set;
        }

        [JsonProperty]
        string DbUser
        {
            get;
            set;
        }
    }
}
