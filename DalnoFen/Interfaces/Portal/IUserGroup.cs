using System.Collections.Generic;
using System.ComponentModel;
using DalnoFen.Interfaces.BriteNex;
using Newtonsoft.Json;
using Newtonsoft.Json.Serialization;

namespace DalnoFen.Interfaces.Portal
{
    /// <summary>
    /// Only Description and Name are serialized; Users and BriteNex are unmarked and left out.
    /// </summary>
    [JsonObject(MemberSerialization.OptIn, ItemNullValueHandling = NullValueHandling.Ignore, NamingStrategyType = typeof(CamelCaseNamingStrategy))]
    public interface IUserGroup: ISyncable, INotifyPropertyChanged
    {

        [JsonProperty]
        string Description { get; set; }

        [JsonProperty]
        string Name { get; set; }

        /// <summary>
        /// Get-only and not serialized.
        /// </summary>
        IList<IDomainUser> Users { get; }

        IList<ICApp> BriteNex { get; }


    }
}
