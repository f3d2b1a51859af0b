/*
 * Holds a task type's name and raises PropertyChanged when it changes. A Task subscribes to that
 * event, so renaming an assigned type reaches the task's modification handling.
 */
using DalnoFen.Interfaces.Tasks;
using System;

namespace DalnoFen.Models.Tasks
{
    public class TaskType : NotifyBase, ITaskType
    {
        #region Fields

        private string name;

        #endregion Fields

        #region Properties

        public String Name
        {
            get => name;
            set
            {
                if (name == value) return;
                name = value;
                OnPropertyChanged(nameof(Name));
            }
        }

        #endregion Properties
    }
}
