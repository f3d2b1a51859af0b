/*
 * Describes a complete mapping for one app, identified by AppId, name and version. It holds a
 * database, field items, relations, state and user mappings, tables, and task and data-list
 * mappings. Under OptIn only the scalar members marked JsonProperty are written, and none of the
 * nested objects or lists here carries the attribute, so this object's JSON holds none of them.
 */
using DalnoFen.Types;
using DalnoFen.JsonConverter;
using System;
using System.Collections.Generic;
using System.ComponentModel;
using Newtonsoft.Json;
using Newtonsoft.Json.Converters;
using Newtonsoft.Json.Serialization;

namespace DalnoFen.Interfaces.Pris
{
    [JsonObject(MemberSerialization.OptIn, ItemNullValueHandling = NullValueHandling.Ignore, NamingStrategyType = typeof(CamelCaseNamingStrategy))]
    public interface IMapping: ISyncable, INotifyPropertyChanged, IEnabled
    {

        [JsonProperty]
        [JsonConverter(typeof(StringGuidConverter))]
        Guid AppId { get; set; }

        [JsonProperty]
        string AppName { get; set; }

        [JsonProperty]
        string AppVersion { get; set; }

        IDatabase Database { get; set; }

        /// <summary>
        /// Unlike the validation flags below, IsChanged is serialized, so a saved mapping keeps its
        /// changed state.
        /// </summary>
        [JsonProperty]
        bool IsChanged { get; set; }

        IList<IMapItem> MapItems { get; }

        [JsonProperty]
        bool IsTaskMapping { get; set; }

        /// <summary>
        /// Enums here are written by name through StringEnumConverter, so renaming a MappingTypes
        /// or CreationTypes member changes the JSON, and older data with the old name then fails to
        /// read.
        /// </summary>
        [JsonProperty]
        [JsonConverter(typeof(StringEnumConverter))]
        MappingTypes MappingType { get; set; }

        [JsonProperty]
        string Name { get; set; }

        IList<IRelation> Relations { get; }

        IList<IStateMapping> StateMappings { get; }

        IList<ITable> Tables { get; }

        ITaskMapping TaskMapping { get; set; }

        IDataListMapping DataListMapping { get; set; }

        IList<IUserMapping> UserMappings { get; }

        [JsonProperty]
        string XmlVersion { get; set; }

        /// <summary>
        /// A null ServerTimeStamp is omitted from the JSON under the ignore-null setting.
        /// </summary>
        [JsonProperty]
        [JsonConverter(typeof(DateTimeJsonConverter))]
        DateTimeOffset? ServerTimeStamp { get; set; }

        [JsonIgnore]
        bool IsValidated { get; set; }

        [JsonIgnore]
        bool IsValidatedEnabled { get; set; }

        [JsonProperty]
        [JsonConverter(typeof(StringEnumConverter))]
        CreationTypes CreationType { get; set; }

        /// <summary>
        /// The portal service that loaded this mapping; not serialized.
        /// </summary>
        object PellaNiaPortalService { get; set; }
    }
}
