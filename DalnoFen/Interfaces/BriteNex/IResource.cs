/*
 * A keyed binary resource for sync; under the opt-in camel-case contract all three members are
 * written, and null ones are skipped.
 */
using Newtonsoft.Json;
using Newtonsoft.Json.Serialization;
using System.ComponentModel;

namespace DalnoFen.Interfaces.BriteNex
{
    [JsonObject(MemberSerialization.OptIn, ItemNullValueHandling = NullValueHandling.Ignore, NamingStrategyType = typeof(CamelCaseNamingStrategy))]
        public interface IResource : ISyncable, INotifyPropertyChanged
        {
            [JsonProperty]
            string FileFormat { get; set; }
            
            [JsonProperty]
            string Key { get; set; }
            
            /// <summary>
            /// Json.NET writes a byte array as a Base64 string.
            /// </summary>
            [JsonProperty]
            byte[] Value { get; set; }
        }
    }
