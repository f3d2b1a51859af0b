/*
 * A postal and contact address for CRM sync, serialized camel-case with opt-in members and null
 * strings skipped.
 */
using Newtonsoft.Json;
using Newtonsoft.Json.Serialization;
using System.ComponentModel;

namespace DalnoFen.Interfaces.Crm
{
    [JsonObject(MemberSerialization.OptIn, ItemNullValueHandling = NullValueHandling.Ignore, NamingStrategyType = typeof(CamelCaseNamingStrategy))]
    public interface ISyncAddress : ISyncable
    {
        [JsonProperty]
        string Company { get; set; }

        [JsonProperty]
        string Firstname { get; set; }

        [JsonProperty]
        string Lastname { get; set; }

        [JsonProperty]
        string Address { get; set; }

        [JsonProperty]
        string Zip { get; set; }

        [JsonProperty]
        string City { get; set; }

        /// <summary>
        /// The DefaultValue attribute does not assign "DE" to Country; Json.NET consults it only
        /// when a DefaultValueHandling setting asks it to.
        /// </summary>
        [JsonProperty]
        [DefaultValue("DE")]
        string Country { get; set; }

        [JsonProperty]
        string Phone { get; set; }

        [JsonProperty]
        string Email { get; set; }

        [JsonProperty]
        string Title { get; set; }

        [JsonProperty]
        string Salutation { get; set; }
    }
}
