/*
 * State values, serialized in JSON by name, with New marked as the default by the attribute.
 */
using Newtonsoft.Json;
using Newtonsoft.Json.Converters;
using System.ComponentModel;

namespace DalnoFen.Types
{
    [DefaultValue(State.New)]
    [JsonConverter(typeof(StringEnumConverter))]
    public enum State
    {
        /// <summary>
        /// Numbers are set explicitly and not in declaration order, so reordering members keeps
        /// them; New is 0.
        /// </summary>
        Canceled = 9,
        Done = 3,
        InProgress = 2,
        New = 0,
        NewMessage = 10,
        OpenProcess = 6,
        Problem = 11,
        Warning = 12,
        Error = 13,
        Received = 1,
        Sended = 5,
        Sending = 4,
        Unsynced = 7,
        Waiting = 8,
        Conflict = 14,
        None = 90,
        Pris = 91,
    }
}
