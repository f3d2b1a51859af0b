/*
 * Describes a located point as opt-in, camel-case JSON: the four double measures go through the
 * project's DecimalConverter, the timestamp through DateTimeJsonConverter, and the ShouldSerialize
 * methods let each implementation drop the optional members from the output.
 */
using System;
using System.ComponentModel;
using DalnoFen.Interfaces.BriteNex;
using DalnoFen.JsonConverter;
using DecimalConverter = DalnoFen.JsonConverter.DecimalConverter;
using DalnoFen.Types;
using Newtonsoft.Json;
using Newtonsoft.Json.Converters;
using Newtonsoft.Json.Serialization;

namespace DalnoFen.Interfaces.Tasks
{
	/// <summary>
	/// Coordinates go through DecimalConverter rather than default double handling.
	/// </summary>
	[JsonObject(MemberSerialization.OptIn, ItemNullValueHandling = NullValueHandling.Ignore, NamingStrategyType = typeof(CamelCaseNamingStrategy))]
	public interface IWaypoint : ISyncable, INotifyPropertyChanged
	{
		[JsonProperty]
		[JsonConverter(typeof(DecimalConverter))]
		double Accuracy
		{
			get;
			set;
		}

		[JsonProperty]
		[JsonConverter(typeof(DecimalConverter))]
		double Altitude
		{
			get;
			set;
		}
		
		[JsonProperty]
		[JsonConverter(typeof(DecimalConverter))]
		double Latitude
		{
			get;
			set;
		}

		[JsonProperty]
		string LocationName
		{
			get;
			set;
		}

		[JsonProperty]
		[JsonConverter(typeof(DecimalConverter))]
		double Longitude
		{
			get;
			set;
		}

		[JsonProperty]
		string Symbol
		{
			get;
			set;
		}

        /// <summary>
        /// TimeStamp is non-nullable, so leaving it out of the JSON depends on
        /// ShouldSerializeTimeStamp, not on null handling.
        /// </summary>
        [JsonProperty]
        [JsonConverter(typeof(DateTimeJsonConverter))]
        DateTimeOffset TimeStamp
        {
            get;
            set;
        }

		/// <summary>
		/// Type is a plain string written as-is, unlike the enum-typed members elsewhere that go
		/// through StringEnumConverter.
		/// </summary>
		[JsonProperty]
		string Type
		{
			get;
			set;
		}

		/// <summary>
		/// Newtonsoft.Json calls ShouldSerializeX before writing X. Accuracy, Latitude and
		/// Longitude have none, so they are always written.
		/// </summary>
		bool ShouldSerializeAltitude();
		bool ShouldSerializeLocationName();
		bool ShouldSerializeSymbol();
		bool ShouldSerializeTimeStamp();
		bool ShouldSerializeType();

	}
}
