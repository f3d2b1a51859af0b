/*
 * Lists Data Matrix sizes, Auto or a fixed 10x10, written by name.
 */
using Newtonsoft.Json;
using Newtonsoft.Json.Converters;

namespace DalnoFen.Types
{
    [JsonConverter(typeof(StringEnumConverter))]
    public enum DataMatrixSizeEnum
    {
        Auto,
        Size10x10
    }
}
