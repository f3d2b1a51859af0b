/*
 * A visibility rule made of conditions joined by a link type, serialized camel-case with opt-in
 * members; the Conditions list carries no [JsonProperty], so this contract does not write it.
 */
using Newtonsoft.Json;
using Newtonsoft.Json.Serialization;
using System.Collections.Generic;
using System.ComponentModel;
using DalnoFen.JsonConverter;
using DalnoFen.Types;
using Newtonsoft.Json.Converters;

namespace DalnoFen.Interfaces.BriteNex
{
    [JsonObject(MemberSerialization.OptIn, ItemNullValueHandling = NullValueHandling.Ignore, NamingStrategyType = typeof(CamelCaseNamingStrategy))]
    public interface IVisibilityCondition : ISyncable,INotifyPropertyChanged, IEnabled
    {
        [DefaultValue(true)]
        [JsonProperty]
        bool IsVisible { get; set; }

        [DefaultValue(false)]
        [JsonProperty]
        bool IsUIOnly { get; set; }

        /// <summary>
        /// Unlike the other enums in these contracts, Link has no StringEnumConverter attached.
        /// </summary>
        [DefaultValue(LinkTypeEnum.AND)]
        [JsonProperty]
        LinkTypeEnum Link { get; set; }

        IList<ICondition> Conditions { get; }
    }
}
