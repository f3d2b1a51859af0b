/*
 * Adds a free-form CustomData string written as a JSON property.
 */
using Newtonsoft.Json;

namespace DalnoFen.Interfaces
{
    public interface ICustomData
    {
        [JsonProperty]
        string CustomData { get; set; }
    }
}
