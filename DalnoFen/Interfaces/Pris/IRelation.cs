/*
 * Names a master table and its detail table as a two-string JSON object, with a null name left out
 * of the output.
 */
using System.ComponentModel;
using Newtonsoft.Json;
using Newtonsoft.Json.Serialization;

namespace DalnoFen.Interfaces.Pris
{
    [JsonObject(MemberSerialization.OptIn, ItemNullValueHandling = NullValueHandling.Ignore, NamingStrategyType = typeof(CamelCaseNamingStrategy))]
    public interface IRelation: ISyncable, INotifyPropertyChanged
    {
        
        [JsonProperty]
        string DetailTable { get; set; }

        [JsonProperty]
        string MasterTable { get; set; }
    }
}
