/*
 * Describes how tasks map onto a table: the table name, a fixed app-name value, and the columns
 * for the app name, task id, sync time, hash values and task data. Members marked JsonProperty are
 * written with camelCase names, and null values are skipped. DoneItems and TaskProperties have no
 * JsonProperty, so this opt-in contract does not write them.
 */
using System.Collections.Generic;
using System.ComponentModel;
using System.Xml.Serialization;
using Newtonsoft.Json;
using Newtonsoft.Json.Converters;
using Newtonsoft.Json.Serialization;

namespace DalnoFen.Interfaces.Pris
{
    [JsonObject(MemberSerialization.OptIn, ItemNullValueHandling = NullValueHandling.Ignore, NamingStrategyType = typeof(CamelCaseNamingStrategy))]
    public interface ITaskMapping : ISyncable, INotifyPropertyChanged
    {
        [JsonProperty]
        string AppNameField
		{
			get;
			set;
		}

        [JsonProperty]
        string AppNameValue
        {
            get;
            set;
        }

        /// <summary>
        /// Get-only, so callers add to the list the implementation supplies instead of assigning a
        /// new one; TaskProperties works the same way.
        /// </summary>
        IList<IDoneItem> DoneItems
        {
            get;
        }

        [JsonProperty]
        string Table
        {
            get;
            set;
        }

        [JsonProperty]
        string TaskIdField
        {
            get;
            set;
        }

        IList<ITaskProperty> TaskProperties
        {
            get;
        }

        /// <summary>
        /// Excluded from the JSON and cannot be set, so it reflects whatever the implementation
        /// computes from the other members.
        /// </summary>
        [JsonIgnore]
        bool IsValid
        {
            get;
        }
        
        [JsonProperty]
        string TaskSynchronizedTimeField
		{
		    get;
		    set;
		}
        
        [JsonProperty]
        string TaskMetaDataHashValueField
        {
            get;
            set;
        }
        
        [JsonProperty]
        string TaskDetailDataHashValueField
        {
            get;
            set;
        }

        /// <summary>
        /// Column that holds the task data of a task record.
        /// </summary>
        [JsonProperty]
        string TaskDataField
        {
            get;
            set;
        }
    }
}
