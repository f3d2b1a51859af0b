/*
 * Repeat display modes, Inline or Popup, serialized in JSON by member name.
 */
using Newtonsoft.Json;
using Newtonsoft.Json.Converters;


namespace DalnoFen.Types
{
    [JsonConverter(typeof(StringEnumConverter))]
    public enum RepeatModeEnum
    {
        Inline, Popup
    }
}
