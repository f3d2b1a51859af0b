/*
 * An account record for CRM sync, serialized to camel-case JSON with only [JsonProperty] members
 * written and null values skipped.
 */
using DalnoFen.JsonConverter;
using Newtonsoft.Json;
using Newtonsoft.Json.Serialization;
using System;

namespace DalnoFen.Interfaces.Crm
{
    [JsonObject(MemberSerialization.OptIn, ItemNullValueHandling = NullValueHandling.Ignore, NamingStrategyType = typeof(CamelCaseNamingStrategy))]
    public interface ISyncAccount : ISyncable
    {
        [JsonProperty]
        string Domain { get; set; }

        /// <summary>
        /// ProductType is non-nullable, so null skipping never omits it, whereas the nullable
        /// CustomerReference is left out when null.
        /// </summary>
        [JsonProperty]
        [JsonConverter(typeof(StringGuidConverter))]
        Guid ProductType { get; set; }

        [JsonProperty]
        string CustomerNumber { get; set; }

        [JsonProperty]
        [JsonConverter(typeof(StringGuidConverter))]
        Guid? CustomerReference { get; set; }

        [JsonProperty]
        bool Newsletter { get; set; }

        [JsonProperty]
        bool Activated { get; set; }

        [JsonProperty]
        bool Disabled { get; set; }

        [JsonProperty]
        bool Deleted { get; set; }

        /// <summary>
        /// The two timestamps are nullable DateTimeOffset values passed through
        /// DateTimeJsonConverter, and a null one is omitted from the JSON.
        /// </summary>
        [JsonProperty]
        [JsonConverter(typeof(DateTimeJsonConverter))]
        DateTimeOffset? ActivatedAt { get; set; }

        [JsonProperty]
        [JsonConverter(typeof(DateTimeJsonConverter))]
        DateTimeOffset? DisabledAt { get; set; }

        [JsonProperty]
        string TemplateId { get; set; }
    }
}
