/*
 * Kinds of data a result value can hold, serialized in JSON by member name.
 */
using Newtonsoft.Json;
using Newtonsoft.Json.Converters;


namespace DalnoFen.Types
{
    [JsonConverter(typeof(StringEnumConverter))]
    public enum ResultDataTypeEnum
    {
        /// <summary>
        /// Values run from 0 to 0x11 without gaps; Barcode is 0, so an unset field of this type
        /// holds Barcode.
        /// </summary>
        Barcode = 0x0000,
        String = 0x0001,
        Base64Binary = 0x0002,
        Boolean = 0x0003,
        Time = 0x0004,
        Date = 0x0005,
        DateTime = 0x0006,
        Gps = 0x0007,
        RepeatList = 0x0008,
        Signature = 0x0009,
        Int = 0x000a,
        Double = 0x000b,
        True = 0x000c,
        False = 0x000d,
        StringCollection = 0x000e,
        TimeSpan = 0x000f,
        Detail = 0x0010,
        Calculation = 0x0011,
    }
}
