/*
 * Validation states, serialized in JSON by name; Default is 0 and so an unset value.
 */
using Newtonsoft.Json;
using Newtonsoft.Json.Converters;

namespace DalnoFen.Types
{
    [JsonConverter(typeof(StringEnumConverter))]
    public enum ValidationStateEnum
    {
        Default, Faulty, Filled, Selected, Viewed
    }
}
