/*
 * Priority levels, serialized to JSON by name; the attribute marks Normal as the default.
 */
using Newtonsoft.Json;
using Newtonsoft.Json.Converters;
using System.ComponentModel;


namespace DalnoFen.Types
{
    [DefaultValue(Prio.Normal)]
    [JsonConverter(typeof(StringEnumConverter))]
    public enum Prio
    {
        Low,
        Normal,
        High,
    }
}
