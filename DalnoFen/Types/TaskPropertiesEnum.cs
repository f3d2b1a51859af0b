/*
 * Task property names, serialized as strings; their implicit numbers shift if members are inserted
 * mid-list.
 */
using Newtonsoft.Json;
using Newtonsoft.Json.Converters;


namespace DalnoFen.Types
{
    [JsonConverter(typeof(StringEnumConverter))]
    public enum TaskPropertiesEnum
    {
        Name, ForeignKey, Version, ParentId, Status, DeadLine, Location, Priority, User, Info, LinkedRecordTable, LinkedRecordId
    }
}
