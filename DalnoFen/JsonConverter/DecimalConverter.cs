/*
 * Reads double and double? values from JSON numbers or from strings in German number format.
 * Writing is left to the serializer, because CanWrite is false and Json.NET then never calls
 * WriteJson.
 */
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;
using System;
using System.Globalization;

namespace DalnoFen.JsonConverter
{
    public class DecimalConverter : Newtonsoft.Json.JsonConverter
    {
        public override bool CanWrite => false;

        public override bool CanRead => true;

        public override bool CanConvert(Type objectType)
        {
            return objectType == typeof(double) || objectType == typeof(double?);
        }

        public override object ReadJson(JsonReader reader, Type objectType, object existingValue, JsonSerializer serializer)
        {
            var item = JToken.Load(reader);

            if (item.Type == JTokenType.Float || item.Type == JTokenType.Integer)
            {
                return item.ToObject<double>();
            }

            if (item.Type == JTokenType.String)
            {
                // de-DE uses a comma for decimals and a dot for grouping, so "1.234,5" gives
                // 1234.5 and "3.5" gives 35.
                return double.Parse(item.ToString(), CultureInfo.GetCultureInfo("de-DE"));
            }

            // A null token is accepted only for double?; for double, a null and any other token
            // type fall through to the exception.
            if (item.Type == JTokenType.Null && objectType == typeof(double?))
            {
                return null;
            }
            throw new JsonSerializationException($"Unexpected token type: {item.Type}");
        }

        public override void WriteJson(JsonWriter writer, object value, JsonSerializer serializer)
        {
            throw new NotSupportedException();
        }
    }
}
