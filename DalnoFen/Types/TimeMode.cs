/*
 * Time modes from None up to TimeStamp, serialized in JSON by member name.
 */
using Newtonsoft.Json;
using Newtonsoft.Json.Converters;


namespace DalnoFen.Types
{
    [JsonConverter(typeof(StringEnumConverter))]
    public enum TimeMode
    {
        None, Time, Date, DateTime, TimeStamp
    }
}
