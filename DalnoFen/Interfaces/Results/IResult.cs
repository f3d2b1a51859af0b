/*
 * Describes one filled-in result of an app. It records which app and version created and last
 * handled it, who completed it and when, the task state, the sync bookkeeping and the input
 * fields. Guid and date members go through StringGuidConverter and DateTimeJsonConverter, and
 * StateOfTask is written as an enum name. InputFields has no JsonProperty, so the opt-in contract
 * leaves it out.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Xml.Serialization;
using DalnoFen.Interfaces.BriteNex;
using DalnoFen.JsonConverter;
using DalnoFen.Types;
using Newtonsoft.Json;
using Newtonsoft.Json.Converters;
using Newtonsoft.Json.Serialization;

namespace DalnoFen.Interfaces.Results
{
	[JsonObject(MemberSerialization.OptIn, ItemNullValueHandling = NullValueHandling.Ignore, NamingStrategyType = typeof(CamelCaseNamingStrategy))]
	public interface IResult : ISyncable, INotifyPropertyChanged
	{
		[JsonProperty]
		[JsonConverter(typeof(StringGuidConverter))]
		Guid AppId
		{
			get;
			set;
		}

		[JsonProperty]
		string AppName
		{
			get;
			set;
		}

		/// <summary>
		/// AppVersion and CreatorAppVersion are separate strings and may differ for the same
		/// result.
		/// </summary>
		[JsonProperty]
		string AppVersion
		{
			get;
			set;
		}
		[JsonProperty]
		string CreatorAppVersion
		{
			get;
			set;
		}
		[JsonProperty]
		[JsonConverter(typeof(DateTimeJsonConverter))]
		DateTimeOffset DoneStamp
		{
			get;
			set;
		}

		[JsonProperty]
		string DoneUserId
		{
			get;
			set;
		}

		[JsonProperty]
		string DoneUserName
        {
            get;
            set;
        }

        [JsonProperty]
        string DoneUserFullName
        {
            get;
            set;
        }
        
        IList<IInputControl> InputFields
		{
			get;
			set;
		}

		/// <summary>
		/// A plain bool, so it appears in every serialized result, true or false.
		/// </summary>
		[JsonProperty]
		bool IsSend
		{
			get;
			set;
		}

		/// <summary>
		/// Uses the same State enum as ITask.Status, so renaming its members affects both kinds of
		/// JSON.
		/// </summary>
		[JsonProperty]
		[JsonConverter(typeof(StringEnumConverter))]
		State StateOfTask
		{
			get;
			set;
		}

		/// <summary>
		/// Nullable. A null value is omitted from the JSON, so a result without syncedAt reads back
		/// with null here.
		/// </summary>
		[JsonProperty]
		[JsonConverter(typeof(DateTimeJsonConverter))]
		DateTimeOffset? SyncedAt
		{
			get;
			set;
		}

		/// <summary>
		/// Nullable, like TaskMappingId and SyncId. When null, the key is absent from the output.
		/// </summary>
		[JsonProperty]
		[JsonConverter(typeof(StringGuidConverter))]
		Guid? TaskId
		{
			get;
			set;
		}

		[JsonProperty]
		[JsonConverter(typeof(DateTimeJsonConverter))]
		DateTimeOffset TimeStamp
		{
			get;
			set;
		}

		[JsonProperty]
		string XmlVersion
		{
			get;
			set;
		}

        [JsonProperty]
        [JsonConverter(typeof(StringGuidConverter))]
        Guid? TaskMappingId
        {
            get;
            set;
        }

        [JsonProperty]
        string IdentValue
        {
            get;
            set;
        }

        [JsonProperty]
        [JsonConverter(typeof(StringGuidConverter))]
        Guid? SyncId
        {
            get;
            set;
        }
    }
}
