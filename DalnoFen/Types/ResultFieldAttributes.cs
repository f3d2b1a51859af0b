/*
 * Attribute names for result fields, TimeStamp and Guid, serialized as their member names.
 */
using Newtonsoft.Json;
using Newtonsoft.Json.Converters;
using System;

namespace DalnoFen.Types
{
    [JsonConverter(typeof(StringEnumConverter))]
    public enum ResultFieldAttributes
    {
        TimeStamp,
        Guid,
    }
}
