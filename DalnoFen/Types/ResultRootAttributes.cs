/*
 * Attribute names for the root of a result, serialized by name rather than by number.
 */
using Newtonsoft.Json;
using Newtonsoft.Json.Converters;

namespace DalnoFen.Types
{
    [JsonConverter(typeof(StringEnumConverter))]
    public enum ResultRootAttributes
    {
        Id, TimeStamp, AppId, AppName, AppVersion, CreatorAppVersion, XMLVersion, DoneUserId
    }
}
