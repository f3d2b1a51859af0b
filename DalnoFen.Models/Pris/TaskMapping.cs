using System.Collections.Generic;
using System.Collections.ObjectModel;
using DalnoFen.Interfaces.Pris;
using Newtonsoft.Json;

namespace DalnoFen.Models.Pris
{
    /// <summary>
    /// Where a mapping's tasks live in the database: the table, its id field, the app name and the
    /// fields of the task properties and done items.
    /// </summary>
    public class TaskMapping : SyncableBase, ITaskMapping
    {
        private string appNameField;
        private string appNameValue;
        private string table;
        private string taskDetailDataHashValueField;
        private string taskIdField;
        private string taskMetaDataHashValueField;
        private string taskSynchronizedTimeField;
        private string taskDataField;

        public string AppNameField { get => appNameField; set => SetProperty(ref appNameField, value); }

        public string AppNameValue { get => appNameValue; set => SetProperty(ref appNameValue, value); }

        [JsonProperty(ItemConverterType = typeof(JsonInterfaceConverter<IDoneItem, DoneItem>))]
        public IList<IDoneItem> DoneItems { get; } = new ObservableCollection<IDoneItem>();

        /// <summary>
        /// A task table needs its id field; without a table there is nothing to check.
        /// </summary>
        public bool IsValid => string.IsNullOrEmpty(Table) || !string.IsNullOrEmpty(TaskIdField);

        public string Table { get => table; set { if (SetProperty(ref table, value)) OnPropertyChanged(nameof(IsValid)); } }

        public string TaskDetailDataHashValueField { get => taskDetailDataHashValueField; set => SetProperty(ref taskDetailDataHashValueField, value); }

        public string TaskIdField { get => taskIdField; set { if (SetProperty(ref taskIdField, value)) OnPropertyChanged(nameof(IsValid)); } }

        public string TaskMetaDataHashValueField { get => taskMetaDataHashValueField; set => SetProperty(ref taskMetaDataHashValueField, value); }

        [JsonProperty(ItemConverterType = typeof(JsonInterfaceConverter<ITaskProperty, TaskProperty>))]
        public IList<ITaskProperty> TaskProperties { get; } = new ObservableCollection<ITaskProperty>();

        public string TaskSynchronizedTimeField { get => taskSynchronizedTimeField; set => SetProperty(ref taskSynchronizedTimeField, value); }

        public string TaskDataField { get => taskDataField; set => SetProperty(ref taskDataField, value); }
    }
}
