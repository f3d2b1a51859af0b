/*
 * Describes a task: the app it runs, its title, deadline, priority, status, user, version and data
 * entries, plus sync fields such as ServerTimeStamp, SyncId and TaskMappingId. Data, Location,
 * Type and PellaNiaPortalService carry no JsonProperty, so the opt-in contract leaves them out.
 * Data is get-only, so entries are added to the implementation's list rather than replaced.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using DalnoFen.JsonConverter;
using DalnoFen.Types;
using Newtonsoft.Json;
using Newtonsoft.Json.Converters;
using Newtonsoft.Json.Serialization;

namespace DalnoFen.Interfaces.Tasks
{
	[JsonObject(MemberSerialization.OptIn, ItemNullValueHandling = NullValueHandling.Ignore, NamingStrategyType = typeof(CamelCaseNamingStrategy))]
	public interface ITask : ISyncable, INotifyPropertyChanged
	{
		[JsonProperty]
		bool AllowCancelation
		{
			get;
			set;
		}

		/// <summary>
		/// Json.NET writes a byte array as a base64 string, so icons grow by about a third in the
		/// JSON.
		/// </summary>
		[JsonProperty]
		byte[] AppIcon
		{
			get;
			set;
		}

		[JsonProperty]
		[JsonConverter(typeof(StringGuidConverter))]
		Guid AppId
		{
			get;
			set;
		}

		[JsonProperty]
		string AppTitle
		{
			get;
			set;
		}

		IList<IDataEntry> Data
		{
			get;
		}

		[JsonProperty]
		[JsonConverter(typeof(DateTimeJsonConverter))]
		DateTimeOffset DeadLine
		{
			get;
			set;
		}

		[JsonProperty]
		string ForeignKey
		{
			get;
			set;
		}

		[JsonProperty]
		string Info
		{
			get;
			set;
		}

		[JsonProperty]
		bool IsChanged
		{
			get;
			set;
		}

		[JsonProperty]
		bool IsOpenProcess
		{
			get;
			set;
		}

		IWaypoint Location
		{
			get;
			set;
		}

		[JsonProperty]
		string Name
		{
			get;
			set;
		}

		[JsonProperty]
		[JsonConverter(typeof(StringGuidConverter))]
		Guid ParentId
		{
			get;
			set;
		}

		/// <summary>
		/// Priority and Status are written as enum names through StringEnumConverter.
		/// </summary>
		[JsonProperty]
		[JsonConverter(typeof(StringEnumConverter))]
		Prio Priority
		{
			get;
			set;
		}

		[JsonProperty]
		[JsonConverter(typeof(StringEnumConverter))]
		State Status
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

		ITaskType Type
		{
			get;
			set;
		}

		[JsonProperty]
		string User
		{
			get;
			set;
		}

		[JsonProperty]
		string Version
		{
			get;
			set;
		}

		[JsonProperty]
		bool AllowTaskReAssign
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

        /// <summary>
        /// Nullable and left out when null, apart from the local TimeStamp, which is always
        /// present.
        /// </summary>
        [JsonProperty]
        [JsonConverter(typeof(DateTimeJsonConverter))]
        DateTimeOffset? ServerTimeStamp
        {
            get;
            set;
        }

        [JsonProperty]
        [JsonConverter(typeof(StringGuidConverter))]
        Guid? LastPosition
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

        /// <summary>
        /// The portal service that loaded this task; not serialized.
        /// </summary>
        object PellaNiaPortalService
        {
            // Typed as object, so callers must cast to the service type they expect.
            get;
            set;
        }
	}
}
