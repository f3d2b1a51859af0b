/*
 * Declares the serializable contract for an app definition: its metadata, flags, status and
 * timestamps, and links to a schema color, a target page and a report template. It also exposes
 * pages, resources, a layout and a lookup of form controls by id. Under opt-in serialization only
 * [JsonProperty] members are written, with camel-case names and null values skipped. The
 * collections, Layout and the two methods stay outside the JSON.
 */
using DalnoFen.JsonConverter;
using DalnoFen.Types;
using Newtonsoft.Json;
using Newtonsoft.Json.Converters;
using Newtonsoft.Json.Serialization;
using System;
using System.Collections.Generic;
using System.ComponentModel;

namespace DalnoFen.Interfaces.BriteNex
{
    [JsonObject(MemberSerialization.OptIn, ItemNullValueHandling = NullValueHandling.Ignore, NamingStrategyType = typeof(CamelCaseNamingStrategy))]
    public interface ICApp : ISyncable, INotifyPropertyChanged, ICustomData
    {
        IFormControl GetFormControl(Guid formControlId);

        [JsonProperty]
        string AppVersion { get; set; }

        [JsonProperty]
        bool AllowSendWithInvalidData { get; set; }

        [JsonProperty]
        string CanceledName { get; set; }
        
        /// <summary>
        /// Json.NET writes a byte array as a base64 string.
        /// </summary>
        [JsonProperty]
        byte[] Icon { get; set; }

        [JsonProperty]
        bool IsChanged { get; set; }

        ILayout Layout { get; set; }

        [JsonProperty]
        bool LogTimestamp { get; set; }
        
        [JsonProperty]
        string Name { get; set; }

        IList<IPage> Pages { get; }

        IList<IResource> Resources { get; }
        
        /// <summary>
        /// Guid ids here go through StringGuidConverter; ReportTemplateId below has no such
        /// converter and gets default Guid handling.
        /// </summary>
        [JsonProperty]
        [Newtonsoft.Json.JsonConverter(typeof(StringGuidConverter))]
        Guid? SchemaColorId { get; set; }
     
        [JsonProperty]
        bool ShowSummary { get; set; }

        /// <summary>
        /// Written as the enum name rather than its number.
        /// </summary>
        [JsonProperty]
        [Newtonsoft.Json.JsonConverter(typeof(StringEnumConverter))]
        State Status { set; get; }

        [JsonProperty]
        [Newtonsoft.Json.JsonConverter(typeof(StringGuidConverter))]
        Guid? TargetPageIdAfterSendResult { get; set; }

        [JsonProperty]
        string TaskDescription { set; get; }
        
        /// <summary>
        /// ValidUntil and ServerTimeStamp are written by DateTimeJsonConverter as date and time to
        /// the second, without an offset.
        /// </summary>
        [JsonProperty]
        [Newtonsoft.Json.JsonConverter(typeof(DateTimeJsonConverter))]
        DateTimeOffset? ValidUntil { get; set; }

        [JsonProperty]
        string XmlVersion { get; set; }
        
        [JsonProperty]
        bool AllowTaskReAssign { get; set; }

        [JsonProperty]
        bool IsTaskOnly { get; set; }

        [JsonProperty]
        Guid? ReportTemplateId { get; set; }

        [JsonProperty]
        [Newtonsoft.Json.JsonConverter(typeof(DateTimeJsonConverter))]
        DateTimeOffset? ServerTimeStamp { get; set; }

        /// <summary>
        /// Json.NET uses this declared default only under a DefaultValueHandling setting that
        /// consults it.
        /// </summary>
        [JsonProperty]
        [DefaultValue(true)]
        bool CanSaveOnLeavingApp { get; set; }

        [JsonProperty]
        [DefaultValue(false)]
        bool UseButtonNavigationOnLargeScreen { get; set; }

        [JsonProperty]
        string InfoDescription { get; set; }

        [JsonProperty]
        string InfoVersion { get; set; }

        void InitInputFields();

        /// <summary>
        /// The portal service that loaded this app; not serialized.
        /// </summary>
        object Service { get; set; }
    }
}
