/*
 * Represents one input field of a result: its data type, the form control ids it belongs to, its
 * name, a time stamp, its values and its items. Items and Values have no JsonProperty, so the
 * opt-in contract leaves them out. Parent and Relation point to an IFormControl and an IItem and
 * are JsonIgnore, so serialization does not follow those references.
 */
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
	[JsonObject(MemberSerialization.OptIn, ItemNullValueHandling = NullValueHandling.Ignore, NamingStrategyType = typeof(CamelCaseNamingStrategy))]
	public interface IInputControl : ISyncable, INotifyPropertyChanged
	{
		[JsonProperty]
		[JsonConverter(typeof(StringEnumConverter))]
		ResultDataTypeEnum DataType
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

		[JsonProperty]
		string InputName
		{
			get;
			set;
		}

		IList<IItem> Items
		{
			get;
			set;
		}

		/// <summary>
		/// Runtime validation state only; unlike IItem.State it is not written to the JSON.
		/// </summary>
		[JsonIgnore]
		[JsonConverter(typeof(StringEnumConverter))]
		ValidationStateEnum State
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
		
		IList<IResultValue> Values
		{
			get;
			set;
		}

		[JsonIgnore]
		IFormControl Parent
		{
			get;
			set;
		}

		[JsonIgnore]
		IItem Relation
		{
			get;
			set;
		}

		/// <summary>
		/// Runtime bookkeeping that is not serialized.
		/// </summary>
		[JsonIgnore]
		List<string> IsVisibilityInitializedForInputFieldName { get; set; }

		/// <summary>
		/// A plain bool, so it is always written, including when false.
		/// </summary>
		[JsonProperty]
		bool ExcludeFromResult { get; set; }
	}
}
