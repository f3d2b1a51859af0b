/*
 * Describes a database by its connection string, its tables and a flag marking whether it is an
 * OrgAnice database.
 */
using System.Collections.Generic;

namespace PellaNia.SyncTool.DatabaseObjects
{
    class Database
    {
        public string ConnectionString { get; }

        public List<Table> Tables { get; set; }

        public bool IsOrgAniceDatabase { get; set; }

        public Database(string connectionString)
        {
            ConnectionString = connectionString;
            // Starts with an empty table list, so callers can add tables without a null check.
            Tables = new List<Table>();
        }
    }
}
