/*
 * Binds one task property, picked from TaskPropertiesEnum, to the table column named in Field.
 * StringEnumConverter writes Name as the member's name, so renaming a TaskPropertiesEnum member
 * changes the stored JSON.
 */
using System.ComponentModel;
using DalnoFen.Types;
using Newtonsoft.Json;
using Newtonsoft.Json.Converters;
using Newtonsoft.Json.Serialization;

namespace DalnoFen.Interfaces.Pris
{
    [JsonObject(MemberSerialization.OptIn, ItemNullValueHandling = NullValueHandling.Ignore, NamingStrategyType = typeof(CamelCaseNamingStrategy))]
    public interface ITaskProperty : ISyncable, INotifyPropertyChanged
    {
        [JsonProperty]
        string Field
        {
            get;
            set;
        }

        [JsonProperty]
        [JsonConverter(typeof(StringEnumConverter))]
        TaskPropertiesEnum Name
        {
            get;
            set;
        }

        [JsonIgnore]
        bool IsValid
        {
            get;
        }
    }
}
