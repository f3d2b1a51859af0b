/*
 * Bit flags for report actions; combined values serialize as comma-separated names, e.g.
 * "SendEMail, Store" for 5.
 */
using Newtonsoft.Json;
using Newtonsoft.Json.Converters;
using System;

namespace DalnoFen.Types
{
    [Flags]
    [JsonConverter(typeof(StringEnumConverter))]
    public enum ReportActionTypeEnum
    {
        SendEMail = 0x0001,
        HttpPost = 0x0002,
        Store = 0x0004
    }
}
