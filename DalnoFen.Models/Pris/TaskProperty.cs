using DalnoFen.Interfaces.Pris;
using DalnoFen.Types;

namespace DalnoFen.Models.Pris
{
    /// <summary>
    /// The database field that holds one property of a task.
    /// </summary>
    public class TaskProperty : SyncableBase, ITaskProperty
    {
        private string field;
        private TaskPropertiesEnum name;

        public string Field { get => field; set { if (SetProperty(ref field, value)) OnPropertyChanged(nameof(IsValid)); } }

        public bool IsValid => !string.IsNullOrWhiteSpace(Field);

        public TaskPropertiesEnum Name { get => name; set => SetProperty(ref name, value); }
    }
}
