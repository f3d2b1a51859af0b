/*
 * Describes how a list's entries are read from a database table. It names the table, the columns
 * that supply display text, value, default value and sort order, an optional where clause, and the
 * list's id and hash. A null DataListId is omitted from the JSON rather than written as null.
 */
using DalnoFen.JsonConverter;
using System;
using System.ComponentModel;
using Newtonsoft.Json;
using Newtonsoft.Json.Serialization;

namespace DalnoFen.Interfaces.Pris
{
    [JsonObject(MemberSerialization.OptIn, ItemNullValueHandling = NullValueHandling.Ignore, NamingStrategyType = typeof(CamelCaseNamingStrategy))]
    public interface IDataListMapping : ISyncable, INotifyPropertyChanged
    {

        [JsonProperty]
        [JsonConverter(typeof(StringGuidConverter))]
        Guid? DataListId { get; set; }

        [JsonProperty]
        string DataListTable { get; set; }

        [JsonProperty]
        string DisplayMemberColumn { get; set; }

        [JsonProperty]
        string ValueColumn { get; set; }

        [JsonProperty]
        string DefaultValueColumn { get; set; }

        [JsonProperty]
        string SortationOrderColumn { get; set; }

        [JsonProperty]
        string WhereClause { get; set; }

        [JsonProperty]
        string DataListHash { get; set; }
    }
}
