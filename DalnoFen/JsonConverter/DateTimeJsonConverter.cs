/*
 * Reads a parsed JSON date as a DateTimeOffset and writes a DateTimeOffset in sortable form.
 */
using Newtonsoft.Json;
using Newtonsoft.Json.Converters;
using System;

namespace DalnoFen.JsonConverter
{
    public class DateTimeJsonConverter : DateTimeConverterBase
    {
        public override object ReadJson(JsonReader reader, Type objectType, object existingValue, JsonSerializer serializer)
        {
            var readValue = reader.Value;
            if (readValue is DateTime date)
            {
                // Mapped directly because converting MinValue applies the local offset, which
                // throws when that offset is positive.
                if (date == DateTime.MinValue)
                {
                    return DateTimeOffset.MinValue;
                }
                return new DateTimeOffset(date);
            }

            return reader.Value;
        }

        public override void WriteJson(JsonWriter writer, object value, JsonSerializer serializer)
        {
            // The "s" format carries no offset and no fractional seconds.
            writer.WriteValue(((DateTimeOffset)value).ToString("s"));
        }
    }
}
