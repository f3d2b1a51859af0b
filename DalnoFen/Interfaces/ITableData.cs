/*
 * Declares table data as column and row lists of IValue items on top of the sync fields.
 */
using DalnoFen.Interfaces.BriteNex;
using Newtonsoft.Json;
using Newtonsoft.Json.Serialization;
using System.Collections.Generic;
using System.ComponentModel;
using System.Xml.Serialization;

namespace DalnoFen.Interfaces
{
    [XmlType]
    [JsonObject(MemberSerialization.OptIn, ItemNullValueHandling = NullValueHandling.Ignore, NamingStrategyType = typeof(CamelCaseNamingStrategy))]
    public interface ITableData : ISyncable, INotifyPropertyChanged
    {
        /// <summary>
        /// Neither list is a [JsonProperty], so only the ISyncable fields reach the JSON.
        /// </summary>
        IList<IValue> Columns { get; }

        IList<IValue> Rows { get; }
    }
}
