/*
 * Output formats for results, carried in JSON by member name.
 */
using Newtonsoft.Json;
using Newtonsoft.Json.Converters;


namespace DalnoFen.Types
{
    [JsonConverter(typeof(StringEnumConverter))]
    public enum ResultFormat
    {
        Original, CSV, Excel, PDF
    }
}
