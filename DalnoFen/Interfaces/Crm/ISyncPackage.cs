/*
 * A purchased product package for CRM sync, serialized camel-case with opt-in members and null
 * values skipped.
 */
using DalnoFen.JsonConverter;
using Newtonsoft.Json;
using Newtonsoft.Json.Serialization;
using System;

namespace DalnoFen.Interfaces.Crm
{
    [JsonObject(MemberSerialization.OptIn, ItemNullValueHandling = NullValueHandling.Ignore, NamingStrategyType = typeof(CamelCaseNamingStrategy))]
    public interface ISyncPackage : ISyncable
    {
        /// <summary>
        /// BoughtProductId and ProductId are separate non-nullable Guids, both converted by
        /// StringGuidConverter.
        /// </summary>
        [JsonProperty]
        [JsonConverter(typeof(StringGuidConverter))]
        Guid BoughtProductId { get; set; }

        [JsonProperty]
        [JsonConverter(typeof(StringGuidConverter))]
        Guid ProductId { get; set; }

        [JsonProperty]
        string ProductTitle { get; set; }

        /// <summary>
        /// ProductCount is a plain int with no range enforced here.
        /// </summary>
        [JsonProperty]
        int ProductCount { get; set; }

        /// <summary>
        /// BoughtAt and BilledUntil are non-nullable DateTimeOffset values that can never be null,
        /// while ExpireAt, LastBilledAt and ActivateAt are nullable and dropped from the JSON when
        /// null.
        /// </summary>
        [JsonProperty]
        [JsonConverter(typeof(DateTimeJsonConverter))]
        DateTimeOffset BoughtAt { get; set; }

        [JsonProperty]
        [JsonConverter(typeof(DateTimeJsonConverter))]
        DateTimeOffset BilledUntil { get; set; }

        [JsonProperty]
        [JsonConverter(typeof(DateTimeJsonConverter))]
        DateTimeOffset? ExpireAt { get; set; }

        [JsonProperty]
        [JsonConverter(typeof(DateTimeJsonConverter))]
        DateTimeOffset? LastBilledAt { get; set; }

        [JsonProperty]
        [JsonConverter(typeof(DateTimeJsonConverter))]
        DateTimeOffset? ActivateAt { get; set; }
    }
}
