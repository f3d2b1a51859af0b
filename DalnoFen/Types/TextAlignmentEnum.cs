/*
 * Horizontal text alignment options, serialized in JSON by member name.
 */
using Newtonsoft.Json;
using Newtonsoft.Json.Converters;


namespace DalnoFen.Types
{
    [JsonConverter(typeof(StringEnumConverter))]
    public enum TextAlignmentEnum
    {
        Left, Center, Right
    }
}
