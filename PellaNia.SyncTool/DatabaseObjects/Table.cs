/*
 * Describes a table as a name plus an ordered list of its columns.
 */
using System.Collections.Generic;

namespace PellaNia.SyncTool.DatabaseObjects
{
    class Table
    {
        public string Name { get; set; }

        public List<Column> Columns { get; set; }

        public Table()
        {
            // Starts with an empty column list, so columns can be appended at once.
            Columns = new List<Column>();
        }
    }
}
