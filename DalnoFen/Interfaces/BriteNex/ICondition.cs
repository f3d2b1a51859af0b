/*
 * Declares a serializable condition made of a source string, a comparison value, an operator and a
 * case-sensitivity flag. It also inherits the enabled flag, custom data and sync fields.
 */
using DalnoFen.JsonConverter;
using DalnoFen.Interfaces;
using DalnoFen.Types;
using Newtonsoft.Json;
using Newtonsoft.Json.Converters;
using Newtonsoft.Json.Serialization;
using System.ComponentModel;

namespace DalnoFen.Interfaces.BriteNex
{
    [JsonObject(MemberSerialization.OptIn, ItemNullValueHandling = NullValueHandling.Ignore, NamingStrategyType = typeof(CamelCaseNamingStrategy))]
    public interface ICondition : ISyncable, INotifyPropertyChanged, ICustomData, IEnabled
    {
        [JsonProperty]
        string Source { get; set; }
        
        [JsonProperty]
        string Value { get; set; }

        /// <summary>
        /// There is no StringEnumConverter here, so Operator is written as its number.
        /// </summary>
        [JsonProperty]
        [DefaultValue(OperatorTypeEnum.EQUALS)]
        OperatorTypeEnum Operator { get; set; }

        [JsonProperty]
        [DefaultValue(false)]
        bool CaseSensitive { get; set; }
    }
}
