/*
 * Photo size choices, serialized by name; @fixed escapes the keyword and appears in JSON as
 * "fixed".
 */
using Newtonsoft.Json;
using Newtonsoft.Json.Converters;
using System.ComponentModel;


namespace DalnoFen.Types
{
    [DefaultValue(PhotoResolution.medium)]
    [JsonConverter(typeof(StringEnumConverter))]
    public enum PhotoResolution
    {
        small, medium, large, full, custom, @fixed
    }
}
