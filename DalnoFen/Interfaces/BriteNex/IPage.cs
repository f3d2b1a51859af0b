/*
 * A page of form controls; only Title is opted into JSON, so the Content list is not written by
 * this contract.
 */
using Newtonsoft.Json;
using Newtonsoft.Json.Serialization;
using System.Collections.Generic;
using System.ComponentModel;

namespace DalnoFen.Interfaces.BriteNex
{
    [JsonObject(MemberSerialization.OptIn, ItemNullValueHandling = NullValueHandling.Ignore, NamingStrategyType = typeof(CamelCaseNamingStrategy))]
    public interface IPage : ISyncable, INotifyPropertyChanged
    {
        IList<IFormControl> Content { get; }

        [JsonProperty]
        string Title { get; set; }
    }
}
