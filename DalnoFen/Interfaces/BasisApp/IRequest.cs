/*
 * Declares the serializable contract for a request record and its history entries, built on the
 * shared sync, change-notification and custom-data interfaces. Opt-in serialization means only
 * members marked [JsonProperty] reach the JSON, under camel-case names, and null properties are
 * left out. Enums marked with StringEnumConverter are written by name. Each IRequestHistory entry
 * holds a timestamp, status, message and elapsed time.
 */
using DalnoFen.Interfaces.Portal;
using DalnoFen.JsonConverter;
using DalnoFen.Types;
using Newtonsoft.Json;
using Newtonsoft.Json.Converters;
using Newtonsoft.Json.Serialization;
using System;
using System.Collections.Generic;
using System.ComponentModel;

namespace DalnoFen.Interfaces.BasisApp
{
    [JsonObject(MemberSerialization.OptIn, ItemNullValueHandling = NullValueHandling.Ignore, NamingStrategyType = typeof(CamelCaseNamingStrategy))]
    public interface IRequest : ISyncable, INotifyPropertyChanged, ICustomData
    {
        /// <summary>
        /// Not marked [JsonProperty], so recipients stay out of the JSON under opt-in
        /// serialization; History and Progress below are excluded the same way.
        /// </summary>
        IList<IDomainUser> Recipients { get; }

        [DefaultValue(null)]
        [JsonProperty]
        IDomainUser Sender { get; set; }

        [JsonProperty]
        [DefaultValue(State.None)]
        [Newtonsoft.Json.JsonConverter(typeof(StringEnumConverter))]
        State Status { get; set; }
        
        [JsonProperty]
        [DefaultValue(PackageTypeEnum.Default)]
        [Newtonsoft.Json.JsonConverter(typeof(StringEnumConverter))]
        PackageTypeEnum Type { get; set; }

        [JsonProperty]
        string JsonPackage { get; set; }

        [JsonProperty]
        string Name { get; set; }

        [JsonProperty]
        bool IsCancellable { get; set; }
        
        [JsonProperty]
        int Retries { get; set; }

        [JsonProperty]
        bool IsFromOpenProcess { get; set; }

        [JsonProperty]
        string ErrorMessage { get; set; }

        [JsonProperty]
        long Size { get; set; }

        /// <summary>
        /// Written through DateTimeJsonConverter in sortable form without an offset; a null value
        /// is omitted.
        /// </summary>
        [JsonProperty]
        [Newtonsoft.Json.JsonConverter(typeof(DateTimeJsonConverter))]
        DateTimeOffset? CompletedAt { get; set; }

        IList<IRequestHistory> History { get; }
        
        [JsonProperty]
        Guid AppId { get; set; }
        
        [JsonProperty]
        Guid? RelatedId { get; set; }
        
        /// <summary>
        /// Unlike RelatedId, SyncId is read and written as a string through StringGuidConverter.
        /// </summary>
        [JsonProperty]
        [Newtonsoft.Json.JsonConverter(typeof(StringGuidConverter))]
        Guid? SyncId { get; set; }
        
        [JsonProperty]
        long Position { get; set; }

        [JsonProperty]
        long Sequence { get; set; }

        long Progress { get; }
    }

    [JsonObject(MemberSerialization.OptIn, ItemNullValueHandling = NullValueHandling.Ignore, NamingStrategyType = typeof(CamelCaseNamingStrategy))]
    public interface IRequestHistory
        : INotifyPropertyChanged
    {
        [JsonProperty]
        DateTimeOffset TimeStamp { get; set; }

        [JsonProperty]
        State Status { get; set; }

        [JsonProperty]
        string Message { get; set; }

        [JsonProperty]
        TimeSpan TimeElapsed { get; set; }
    }
}
