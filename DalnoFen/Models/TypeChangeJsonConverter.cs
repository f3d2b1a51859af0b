/*
 * Base for converters that store a value of type T in JSON as a TResult. Writing converts T to
 * TResult and serializes it, while reading loads the token and converts it back through Create.
 */
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;
using System;

namespace DalnoFen.Models
{
    public abstract class TypeChangeJsonConverter<T, TResult> : Newtonsoft.Json.JsonConverter
    {
        protected abstract TResult Convert(T value);
        protected abstract T Convert(TResult value);

        public override object ReadJson(JsonReader reader, Type objectType, object existingValue, JsonSerializer serializer)
        {
            JToken token = JToken.Load(reader);
            var obj = Create(objectType, token);
            var type = obj?.GetType();

            // When the created value is a class other than string and the token is an object or
            // array, the serializer fills its members from the token.
            if (type != null && type.IsClass && type != typeof(string) && token is JContainer)
            {
                serializer.Populate(token.CreateReader(), obj);
            }

            return obj;
        }

        public override void WriteJson(JsonWriter writer, object value, JsonSerializer serializer)
        {
            var v = Convert((T)value);
            serializer.Serialize(writer, v);
        }

        public override bool CanConvert(Type objectType)
        {
            // Only an exact type match counts, so a nullable T is a different Type and is not
            // matched.
            return typeof(T) == objectType;
        }

        protected virtual T Create(Type type, JToken token)
        {
            // For a class TResult, unless T is string, the token is read with ToObject; otherwise
            // it is read with Value<TResult>.
            if (typeof(TResult).IsClass && typeof(T) != typeof(string))
            {
                // Deserialize the single object
                return Convert(token.ToObject<TResult>());
            }

            // Just one item
            return Convert(token.Value<TResult>());
        }
    }
}
