/*
 * Bit flags for server operations; one value can combine several, e.g. Add | Get is 3.
 */
using Newtonsoft.Json;
using Newtonsoft.Json.Converters;
using System;

namespace DalnoFen.Types
{
    [Flags]
    [JsonConverter(typeof(StringEnumConverter))]
    public enum ServerAction
    {
        Add = 0x0001,
        Get = 0x0002,
        Update = 0x0004,
        Delete = 0x0008,
        GetAll = 0x0010
    }
}
