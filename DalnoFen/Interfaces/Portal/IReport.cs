/*
 * Describes a report definition tied to an app by AppId: the action it performs, the result
 * format, and an optional template. Deserialization fails unless appId, name, enabled, actionType
 * and actionFormat are all present. A null name also fails, because JsonRequired forbids null.
 */
using DalnoFen.JsonConverter;
using DalnoFen.Types;
using System;
using System.ComponentModel;
using Newtonsoft.Json;
using Newtonsoft.Json.Converters;
using Newtonsoft.Json.Serialization;

namespace DalnoFen.Interfaces.Portal
{
    [JsonObject(MemberSerialization.OptIn, ItemNullValueHandling = NullValueHandling.Ignore, NamingStrategyType = typeof(CamelCaseNamingStrategy))]
    public interface IReport: ISyncable, INotifyPropertyChanged
    {
        [JsonProperty]
        string ActionCondition { get; set; }

        [JsonProperty]
        [JsonRequired]
        [JsonConverter(typeof(StringGuidConverter))]
        Guid AppId { get; set; }

        [JsonProperty]
        [JsonRequired]
        string Name { get; set; }

        [JsonProperty]
        [JsonRequired]
        bool Enabled { get; set; }

        [JsonProperty]
        [JsonRequired]
        [JsonConverter(typeof(StringEnumConverter))]
        ReportActionTypeEnum ActionType { get; set; }

        [JsonProperty]
        [JsonRequired]
        [JsonConverter(typeof(StringEnumConverter))]
        ResultFormat ActionFormat { get; set; }

        [JsonProperty]
        string ActionValue { get; set; }

        [JsonProperty]
        string ActionValueDynamic { get; set; }

        /// <summary>
        /// DefaultValue is only metadata for serializer settings such as DefaultValueHandling; it
        /// does not assign IsDefault, whose default is already false.
        /// </summary>
        [JsonProperty]
        [DefaultValue(false)]
        bool IsDefault { get; set; }

        [JsonProperty]
        [JsonConverter(typeof(StringGuidConverter))]
        Guid? TemplateId { get; set; }

    }
}
