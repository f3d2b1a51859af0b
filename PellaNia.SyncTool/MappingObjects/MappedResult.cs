/*
 * Forms a tree of mapping results: each node holds its mapped items and nested child results, both
 * stored as the given lists.
 */
using System.Collections.Generic;

namespace PellaNia.SyncTool.MappingObjects
{
    class MappedResult
    {
        public List<MappedItem> MappedItems { get; private set; }

        public List<MappedResult> MappedResults { get; private set; }

        public MappedResult(List<MappedItem> mappedItems, List<MappedResult> mappedResults)
        {
            MappedItems = mappedItems;
            MappedResults = mappedResults;
        }

    }
}
