using System;
using System.Collections.Generic;
using System.ComponentModel;
using DalnoFen.Interfaces.BriteNex;
using DalnoFen.JsonConverter;
using DalnoFen.Types;
using Newtonsoft.Json;
using Newtonsoft.Json.Converters;
using Newtonsoft.Json.Serialization;

namespace DalnoFen.Interfaces.Results
{
	/// <summary>
	/// One answer value; also carries custom data through ICustomData.
	/// </summary>
	[JsonObject(MemberSerialization.OptIn, ItemNullValueHandling = NullValueHandling.Ignore, NamingStrategyType = typeof(CamelCaseNamingStrategy))]
	public interface IResultValue : ISyncable, INotifyPropertyChanged, ICustomData
	{
		[JsonProperty]
		string Content
		{
			get;
			set;
		}

		[JsonProperty]
		[JsonConverter(typeof(StringEnumConverter))]
		ResultDataTypeEnum DataType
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

		[JsonProperty]
		[JsonConverter(typeof(StringGuidConverter))]
		Guid FormControlId
		{
			get;
			set;
		}

		[JsonProperty]
		[JsonConverter(typeof(StringGuidConverter))]
		Guid FormControlReferenceId
		{
			get;
			set;
		}

		/// <summary>
		/// Serialized, unlike IsDeleted, so the receiver learns of edits.
		/// </summary>
		[JsonProperty]
		bool IsChanged
		{
			get;
			set;
		}

		/// <summary>
		/// Local only; deletion is not sent as this flag.
		/// </summary>
		[JsonIgnore]
		bool IsDeleted
		{
			get;
			set;
		}

		/// <summary>
		/// Despite the name, it holds a Guid, not a path, and is never serialized.
		/// </summary>
		[JsonIgnore]
		Guid? PathOfRessourceFile
		{
			get;
			set;
		}

		[JsonProperty]
		[JsonConverter(typeof(DateTimeJsonConverter))]
		DateTimeOffset? SyncedAt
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

		/// <summary>
		/// Parent, Relation and IsSelected are runtime state, never sent.
		/// </summary>
		[JsonIgnore]
		IFormControl Parent
		{
			get;
			set;
		}

		[JsonIgnore]
		IInputControl Relation
		{
			get;
			set;
		}

		[JsonIgnore]
		bool IsSelected
		{
			get;
			set;
		}

		/// <summary>
		/// Sub-entries of a detail value, each with its item index.
		/// </summary>
		[JsonProperty]
		IList<IInputControl> InputFields { get; }

		[JsonProperty]
		int ItemIndex { get; set; }

		/// <summary>
		/// True while the value is still the control's default, not an entry.
		/// </summary>
		[JsonProperty]
		bool DefaultValue { get; set; }

		/// <summary>
		/// Value properties of the map items that receive a calculation's result.
		/// </summary>
		[JsonProperty]
		string CalculationTarget { get; set; }
	}
}
