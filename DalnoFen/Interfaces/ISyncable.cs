/*
 * Declares the id and timestamps shared by syncable records; IRequest, ICApp, ICondition,
 * IDataBinding and ITableData all extend it.
 */
using DalnoFen.JsonConverter;
using Newtonsoft.Json;
using System;

namespace DalnoFen.Interfaces
{
    public interface ISyncable
    {
        /// <summary>
        /// Id may be null, while ReferenceId always holds a Guid; both are written as strings
        /// through StringGuidConverter.
        /// </summary>
        [JsonProperty]
        [Newtonsoft.Json.JsonConverter(typeof(StringGuidConverter))]
        Guid? Id { get; set; }

        [JsonProperty]
        [Newtonsoft.Json.JsonConverter(typeof(StringGuidConverter))]
        Guid ReferenceId { get; set; }

        [JsonProperty]
        [Newtonsoft.Json.JsonConverter(typeof(DateTimeJsonConverter))]
        DateTimeOffset CreatedAt { get; set; }

        [JsonProperty]
        [Newtonsoft.Json.JsonConverter(typeof(DateTimeJsonConverter))]
        DateTimeOffset ModifiedAt { get; set; }

        [JsonProperty]
        [Newtonsoft.Json.JsonConverter(typeof(DateTimeJsonConverter))]
        DateTimeOffset? DeletedAt { get; set; }
    }
}
