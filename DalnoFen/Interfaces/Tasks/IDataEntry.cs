/*
 * Describes one data value attached to a task. It holds the value's type, the form control by name
 * and id, the item index and parent id, the value as a string with its file format, and optional
 * flags. It also takes ICustomData, and its marked members are written with camelCase names.
 */
using System;
using System.ComponentModel;
using DalnoFen.Interfaces.BriteNex;
using DalnoFen.JsonConverter;
using DalnoFen.Types;
using Newtonsoft.Json;
using Newtonsoft.Json.Converters;
using Newtonsoft.Json.Serialization;

namespace DalnoFen.Interfaces.Tasks
{
	[JsonObject(MemberSerialization.OptIn, ItemNullValueHandling = NullValueHandling.Ignore, NamingStrategyType = typeof(CamelCaseNamingStrategy))]
	public interface IDataEntry : ISyncable, INotifyPropertyChanged, ICustomData
	{
		[JsonProperty]
		[JsonConverter(typeof(StringEnumConverter))]
		ResultDataTypeEnum DataType
		{
			get;
			set;
		}

		[JsonProperty]
		string FormControl
		{
			get;
			set;
		}

		[JsonProperty]
		[JsonConverter(typeof(StringGuidConverter))]
		Guid FormControlId
		{
			get;
			set;
		}

		[JsonProperty]
		int ItemIndex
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

		[JsonProperty]
		string Value
		{
			get;
			set;
		}

		[JsonProperty]
		string FileFormat
		{
			get;
			set;
		}

		/// <summary>
		/// Nullable, like IsReadOnly, which keeps "not set" apart from false. A null value is left
		/// out of the JSON.
		/// </summary>
		[JsonProperty]
		bool? CanDelete
		{
			get;
			set;
		}

		[JsonProperty]
		bool? IsReadOnly
		{
			get;
			set;
		}

		/// <summary>
		/// Nullable here, unlike the non-null TimeStamp on tasks and results.
		/// </summary>
		[JsonProperty]
		[JsonConverter(typeof(DateTimeJsonConverter))]
		DateTimeOffset? TimeStamp
		{
			get;
			set;
		}
	}
}
