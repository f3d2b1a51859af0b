/*
 * Input modes for a textbox, carried in JSON by name; IsSingleLine is 0 and so the default value.
 */
using Newtonsoft.Json;
using Newtonsoft.Json.Converters;


namespace DalnoFen.Types
{
    [JsonConverter(typeof(StringEnumConverter))]
    public enum TextboxMode
    {
        IsSingleLine, IsMultiLine, IsMailInput, IsNumber, IsNumeric, IsDouble, IsPhoneNumber, IsUrl, IsCapsOnly, IsCurrency, IsMasked, IsPassword
    }
}
