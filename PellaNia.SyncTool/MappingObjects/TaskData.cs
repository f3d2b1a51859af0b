/*
 * Carries one task's reference id, hashes, sync time and two lists of task properties. It can also
 * turn either list into a single byte array.
 */
using System.Collections.Generic;
using System.Linq;
using System.Text;

namespace PellaNia.SyncTool.MappingObjects
{
    class TaskData
    {
        public string ReferenceId { get; set; }

        public string MetaHash { get; set; }

        public string DetailHash { get; set; }

        public string SyncTime { get; set; }

        public List<TaskProperty> TaskProperties { get; set; }

        public List<TaskProperty> TaskDataEntries { get; set; }

        public TaskData()
        {
            TaskProperties = new List<TaskProperty>();
            TaskDataEntries = new List<TaskProperty>();
        }

        public byte[] GetTaskPropertiesBytes()
        {
            // An empty list gives null rather than an empty array.
            if (TaskProperties.Count == 0)
            {
                return null;
            }

            // The UTF-8 bytes of all values are joined in list order with no separator, so the
            // values "ab","c" and "a","bc" give the same bytes.
            return TaskProperties.SelectMany(p => Encoding.UTF8.GetBytes(p.Value)).ToArray();
        }

        public byte[] GetTaskDataEntriesBytes()
        {
            if (TaskDataEntries.Count == 0)
            {
                return null;
            }

            return TaskDataEntries.SelectMany(p => Encoding.UTF8.GetBytes(p.Value)).ToArray();
        }
    }
}
