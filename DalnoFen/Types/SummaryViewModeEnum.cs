/*
 * Summary view modes, OnlyFaulty, Always or Never, serialized in JSON by member name.
 */
using Newtonsoft.Json;
using Newtonsoft.Json.Converters;

namespace DalnoFen.Types
{
    [JsonConverter(typeof(StringEnumConverter))]
    public enum SummaryViewModeEnum
    {
        OnlyFaulty, Always, Never
    }
}
