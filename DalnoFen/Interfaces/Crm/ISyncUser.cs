/*
 * A user identity record for CRM sync; its four string members are serialized in camel case, and
 * any left null are omitted from the JSON.
 */
using Newtonsoft.Json;
using Newtonsoft.Json.Serialization;

namespace DalnoFen.Interfaces.Crm
{
    [JsonObject(MemberSerialization.OptIn, ItemNullValueHandling = NullValueHandling.Ignore, NamingStrategyType = typeof(CamelCaseNamingStrategy))]
        public interface ISyncUser : ISyncable
        {
            [JsonProperty]
            string Username { get; set; }
            
            [JsonProperty]
            string Firstname { get; set; }
             
            [JsonProperty]
            string Lastname { get; set; }
           
            [JsonProperty]
            string Email { get; set; }
        }
    }
