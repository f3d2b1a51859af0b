/*
 * Holds one column's name, data type and maximum character length, each stored as a string.
 */
namespace PellaNia.SyncTool.DatabaseObjects
{
    class Column
    {
        public string Name { get; set; }

        public string DataType { get; set; }

        public string CharMaxLen { get; set; }
    }
}
