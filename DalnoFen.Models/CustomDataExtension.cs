/*
 * Treats the CustomData string as a JSON dictionary keyed by CustomDataEnum and reads or edits one
 * entry at a time. Each call parses the whole string again, and Set and Remove write the whole
 * dictionary back. Unparsable text counts as holding no entries. Most parse failures are swallowed
 * instead of being reported.
 */
using System;
using DalnoFen.Interfaces;
using DalnoFen.Types;
using Newtonsoft.Json;

namespace DalnoFen.Models
{
    public static class CustomDataExtension
    {
        public static void RemoveCustomData(this ICustomData self, CustomDataEnum custom)
        {
            // Any failure, such as text that will not parse, is swallowed and leaves CustomData as
            // it was.
            try
            {
                var data = JsonConvert.DeserializeObject<System.Collections.Generic.Dictionary<CustomDataEnum, string>>(self.CustomData);
                // CustomData is rewritten only when the key was present, so removing a missing key
                // changes nothing.
                if (data.ContainsKey(custom))
                {
                    data.Remove(custom);
                    self.CustomData = JsonConvert.SerializeObject(data);
                }
            }
            catch (Exception) { }

        }

        public static bool HasCustomData(this ICustomData self, CustomDataEnum custom)
        {
            if (string.IsNullOrWhiteSpace(self.CustomData))
            {
                return false;
            }

            try
            {
                return JsonConvert.DeserializeObject<System.Collections.Generic.Dictionary<CustomDataEnum, string>>(self.CustomData).ContainsKey(custom);
            }
            catch (Exception) { }
            return false;
        }

        public static void SetCustomData(this ICustomData self, CustomDataEnum custom, string value)
        {
            var data = new System.Collections.Generic.Dictionary<CustomDataEnum, string>();
            // If the stored text will not parse, data stays empty and the rewrite below discards
            // all earlier entries, keeping only this key.
            try
            {
                if (!string.IsNullOrWhiteSpace(self.CustomData))
                {
                    data = JsonConvert.DeserializeObject<System.Collections.Generic.Dictionary<CustomDataEnum, string>>(self.CustomData);
                }
            }
            catch (Exception) { }
            if (!data.ContainsKey(custom))
            {
                data.Add(custom, "");
            }
            data[custom] = value;
            self.CustomData = JsonConvert.SerializeObject(data);
        }

        /// <summary>
        /// Returns null both when the key is absent and when the text cannot be parsed, so callers
        /// cannot tell these apart.
        /// </summary>
        public static string GetCustomData(this ICustomData self, CustomDataEnum custom)
        {
            if (string.IsNullOrWhiteSpace(self.CustomData))
            {
                return null;
            }
            try
            {
                var data = JsonConvert.DeserializeObject<System.Collections.Generic.Dictionary<CustomDataEnum, string>>(self.CustomData);
                if (data.ContainsKey(custom))
                {
                    return data[custom];
                }
            }
            catch (Exception) { }
            return null;
        }


    }
}
