using System;
using Newtonsoft.Json;

namespace DalnoFen.Models
{
    public class JsonInterfaceConverter<I,T> : Newtonsoft.Json.JsonConverter
    {
        /// <summary>
        /// With CanWrite false, Json.NET never calls WriteJson and serializes values its default
        /// way.
        /// </summary>
        public override bool CanWrite => false;
        public override bool CanRead => true;

        public override bool CanConvert(Type objectType)
        {
            return objectType == typeof(I);
        }

        public override void WriteJson(JsonWriter writer, object value, JsonSerializer serializer)
        {
            throw new InvalidOperationException("Use default serialization.");
        }

        public override object ReadJson(JsonReader reader, Type objectType, object existingValue, JsonSerializer serializer)
        {
            return serializer.Deserialize(reader, typeof(T));
        }
    }
}
