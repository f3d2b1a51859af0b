/*
 * Text size steps from Smaller to Larger, serialized by member name.
 */
using Newtonsoft.Json;
using Newtonsoft.Json.Converters;


namespace DalnoFen.Types
{
    [JsonConverter(typeof(StringEnumConverter))]
    public enum TextSizeEnum
    {
        Smaller, Small, Normal, Large, Larger
    }
}
