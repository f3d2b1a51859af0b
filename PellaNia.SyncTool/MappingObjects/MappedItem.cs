/*
 * Copies one mapping entry from an IMapItem into a local object. Field, SourceName, Table, the two
 * Use flags and ValueProperty are fixed at construction. IndexName and Value start from the source
 * but may be reassigned. FileName, FileFormat, Timestamp and ReferenceId are not taken from the
 * source and stay at null, default or Guid.Empty until set.
 */
using DalnoFen.Interfaces.Pris;
using System;

namespace PellaNia.SyncTool.MappingObjects
{
    class MappedItem
    {
        public string Field { get; }

        public string IndexName { get; set; }

        public string SourceName { get; }

        public string Table { get; }

        public bool UseForTasks { get; }

        public bool UseForUpdate { get; }

        public string Value { get; set; }

        public string ValueProperty { get; }

        public string FileName { get; set; }

        public string FileFormat { get; set; }

        public DateTimeOffset Timestamp { get; set; }

        public Guid ReferenceId { get; set; }

        public MappedItem(IMapItem mi)
        {
            Field = mi.Field;
            IndexName = mi.IndexName;
            SourceName = mi.SourceName;
            Table = mi.Table;
            UseForUpdate = mi.UseForUpdate;
            UseForTasks = mi.UseForTasks;
            Value = mi.Value;
            ValueProperty = mi.ValueProperty;
        }
    }
}
