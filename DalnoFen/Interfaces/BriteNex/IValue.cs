/*
 * One selectable value of a form control, serialized to camel-case JSON with opt-in members and
 * null values skipped.
 */
using DalnoFen.JsonConverter;
using Newtonsoft.Json;
using Newtonsoft.Json.Serialization;
using System;
using System.ComponentModel;

namespace DalnoFen.Interfaces.BriteNex
{
    [JsonObject(MemberSerialization.OptIn, ItemNullValueHandling = NullValueHandling.Ignore, NamingStrategyType = typeof(CamelCaseNamingStrategy))]
    public interface IValue : ISyncable, INotifyPropertyChanged, ICustomData
    {
        [JsonProperty]
        string Content { get; set; }

        /// <summary>
        /// Goto is a non-nullable Guid, so it can never be null and null skipping never drops it;
        /// it is converted through StringGuidConverter.
        /// </summary>
        [JsonProperty]
        [JsonConverter(typeof(StringGuidConverter))]
        Guid Goto { get; set; }

        [JsonProperty]
        bool IsDefault { get; set; }

        /// <summary>
        /// Target here is a string, unlike the nullable Guid Target on IFormControl.
        /// </summary>
        [JsonProperty]
        string Target { get; set; }

        [JsonProperty]
        string Text { get; set; }

        [JsonProperty]
        bool IsPreview { get; set; }

        [JsonProperty]
        bool IsSearch { get; set; }

        /// <summary>
        /// Sets/Gets the layout definitions for the Label of the value
        /// </summary>
        /// <value></value>
        ITextStyle LabelStyle { get; set; }
    }
}
