/*
 * QR code size options, carried in JSON as their member names.
 */
using Newtonsoft.Json;
using Newtonsoft.Json.Converters;


namespace DalnoFen.Types
{
    [JsonConverter(typeof(StringEnumConverter))]
    public enum QRCodeSizeEnum
    {
        Version01, Version02
    }
}
