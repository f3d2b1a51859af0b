/*
 * Describes an item of the kind held in IInputControl.Items. It is identified by its form control
 * ids and ItemIndex, and it carries a title, a validation state, a time stamp and its own input
 * fields. InputFields has no JsonProperty and is not written. Parent, Relation, ToBeShownResults
 * and IsVisible are JsonIgnore runtime state. NewItemSaved is exposed for listeners, and the
 * implementation decides when it is raised.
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
using System.Dynamic;

namespace DalnoFen.Interfaces.Results
{
	[JsonObject(MemberSerialization.OptIn, ItemNullValueHandling = NullValueHandling.Ignore, NamingStrategyType = typeof(CamelCaseNamingStrategy))]
	public interface IItem : ISyncable, INotifyPropertyChanged
	{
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

		IList<IInputControl> InputFields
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
		string ItemTitle
		{
			get;
			set;
		}

		/// <summary>
		/// Serialized by enum name here, whereas the same state on IInputControl is ignored.
		/// </summary>
		[JsonProperty]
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
		IList<IFormControl> ToBeShownResults
		{
			get;
			set;
		}

		/// <summary>
		/// Nullable, so an unset value is dropped from the JSON rather than written as false.
		/// </summary>
		[JsonProperty]
		bool? CanDelete
		{
			get;
			set;
		}

		event EventHandler NewItemSaved;

		[JsonIgnore]
		bool IsVisible
		{
			get;
			set;
		}
	}
}
