/*
 * Adds an IsEnabled flag declared with a default of true.
 */
using Newtonsoft.Json;
using System.ComponentModel;

namespace DalnoFen.Interfaces
{
    public interface IEnabled
    {
        [JsonProperty]
        [DefaultValue(true)]
        bool IsEnabled { get; set; }
    }
}
