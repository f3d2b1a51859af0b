/*
 * Lists the barcode symbologies that can be chosen. Values are written by name, so renaming a
 * member changes the JSON.
 */
using Newtonsoft.Json;
using Newtonsoft.Json.Converters;

namespace DalnoFen.Types
{
    [JsonConverter(typeof(StringEnumConverter))]
    public enum BarcodeTypesEnum
    {
        QRCode,
        DataMatrix,
        CodaBar,
        UPCA,
        EAN8,
        EAN13,
        Code39,
        Code128,
        ITF,
        Plessey,
        MSI,
        PDF417,
        Aztec
    }
}
