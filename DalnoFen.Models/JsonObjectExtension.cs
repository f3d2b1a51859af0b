/*
 * Thin Json.NET helpers for converting objects to and from JSON text.
 */
using Newtonsoft.Json;

namespace DalnoFen.Models
{
    public static class JsonObjectExtension
    {
        /// <summary>
        /// The instance is ignored and serves only to infer T, so the caller must use the returned
        /// object.
        /// </summary>
        public static T FromJson<T>(this T self, string json)
        {
            return JsonConvert.DeserializeObject<T>(json);
        }

        public static string ToJson(this object self)
        {
            return JsonConvert.SerializeObject(self);
        }

            
    }
}
