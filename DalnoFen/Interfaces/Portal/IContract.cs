/*
 * Describes a customer's contract package as JSON. Current usage counts sit beside their limits,
 * such as BriteNex and MaxBriteNex, Users and MaxUsers, and Space and MaxSpace, together with the
 * dates, period and package name. Nothing in this contract checks a count against its limit; a
 * reader has to compare both values.
 */
using DalnoFen.JsonConverter;
using DecimalConverter = DalnoFen.JsonConverter.DecimalConverter;
using System;
using System.Collections.Generic;
using System.ComponentModel;
using Newtonsoft.Json;
using Newtonsoft.Json.Serialization;


namespace DalnoFen.Interfaces.Portal {

    [JsonObject(MemberSerialization.OptIn, ItemNullValueHandling = NullValueHandling.Ignore, NamingStrategyType = typeof(CamelCaseNamingStrategy))]

    public interface IContract : ISyncable, INotifyPropertyChanged
    {
        [JsonProperty]
        int BriteNex { get; set; }
        [JsonProperty]
        int DataLists { get; set; }
        /// <summary>
        /// Features has no setter, so on deserialization Newtonsoft.Json adds the incoming strings
        /// to the list the getter returns; if the getter returns null, the features are not read.
        /// </summary>
        [JsonProperty]
        IList<string> Features { get; }
        [JsonProperty]
        int Groups { get; set; }
        [JsonProperty]
        bool IsTestPackage { get; set; }
        [JsonProperty]
        int MaxBriteNex { get; set; }
        [JsonProperty]
        int MaxDataLists { get; set; }
        /// <summary>
        /// The DecimalConverter alias selects the project converter over
        /// System.ComponentModel.DecimalConverter, which the ComponentModel import would otherwise
        /// make ambiguous.
        /// </summary>
        [JsonProperty]
        [JsonConverter(typeof(DecimalConverter))]
        double MaxSpace { get; set; }
        [JsonProperty]
        int MaxGroups { get; set; }
        [JsonProperty]
        int MaxReports { get; set; }
        [JsonProperty]
        int MaxUsers { get; set; }
        [JsonProperty]
        [JsonConverter(typeof(DateTimeJsonConverter))]
        DateTimeOffset NextPeriodDate { get; set; }
        [JsonProperty]
        string PackageName { get; set; }
        [JsonProperty]
        string Period { get; set; }
        [JsonProperty]
        int Reports { get; set; }
        [JsonProperty]
        int Retention { get; set; }
        [JsonProperty]
        [JsonConverter(typeof(DecimalConverter))]
        double Space { get; set; }
        [JsonProperty]
        [JsonConverter(typeof(DateTimeJsonConverter))]
        DateTimeOffset StartDate { get; set; }
        [JsonProperty]
        int Users { get; set; }
        [JsonProperty]
        string TemplateId { get; set; }
    }
}
