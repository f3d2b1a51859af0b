/*
 * Models one task as an observable object whose property setters skip unchanged values and
 * otherwise set IsChanged and raise PropertyChanged. The constructor subscribes ProofIsChanged to
 * the task's own PropertyChanged; for a fixed set of property names it also moves ModifiedAt to
 * the current time. The nested Location and Type objects pass their own PropertyChanged events to
 * ModificationHelper.ProofModification along with this task. Equals and the == and != operators
 * compare a chosen subset of fields plus the Data entries in order.
 */
using DalnoFen.Interfaces.Tasks;
using DalnoFen.Types;
using Newtonsoft.Json;
using System;
using System.Collections;
using System.Collections.Generic;
using System.Collections.ObjectModel;

namespace DalnoFen.Models.Tasks
{
    /// <summary>
    /// Each hand-written setter follows the same order: equality guard, store, IsChanged = true,
    /// then OnPropertyChanged, so handlers see the new value and the raised flag.
    /// </summary>
    public class Task : NotifyBase, ITask
    {
        #region Fields

        /// <summary>
        /// Backing fields are written only through their property setters; assigning a field
        /// directly skips IsChanged, ModifiedAt and any notification.
        /// </summary>
        private DateTimeOffset createdAt;
        private DateTimeOffset? deletedAt;
        private DateTimeOffset modifiedAt;
        private Guid? id;
        private bool allowCancelation;
        private byte[] appIcon;
        private Guid appId;
        private string appTitle;
        private DateTimeOffset deadLine;
        private string fileName;
        private string foreignKey;
        private string info;
        private bool isChanged;
        private bool isOpenProcess;
        private IWaypoint location;
        private string name;
        private Guid parentId;
        private Prio priority;
        private Guid referenceId;
        private State status;
        private DateTimeOffset timeStamp;
        private ITaskType type;
        private string user;
        private string version;
        private bool allowTaskReAssign;
        private Guid? taskMappingId;

        private DateTimeOffset? serverTimeStamp;
        private Guid? lastPosition;
        private Guid? syncId;
        private DateTimeOffset? startPersist;
        private DateTimeOffset? endPersist;
        #endregion

        #region Properties

        public DateTimeOffset CreatedAt
        {
            get => createdAt;
            set
            {
                // DateTimeOffset equality compares instants, so 12:00+02:00 and 10:00+00:00 count
                // as equal and the setter returns without raising anything.
                if (createdAt == value) return;
                createdAt = value;
                IsChanged = true;
                OnPropertyChanged(nameof(CreatedAt));
            }
        }

        public DateTimeOffset? DeletedAt
        {
            get => deletedAt;
            set
            {
                if (deletedAt == value) return;
                deletedAt = value;
                IsChanged = true;
                OnPropertyChanged(nameof(DeletedAt));
            }
        }

        public DateTimeOffset ModifiedAt
        {
            get => modifiedAt;
            set
            {
                if (modifiedAt == value) return;
                modifiedAt = value;
                IsChanged = true;
                OnPropertyChanged(nameof(ModifiedAt));
            }
        }

        public Guid? Id
        {
            get => id;
            set
            {
                if (id == value) return;
                id = value;
                IsChanged = true;
                OnPropertyChanged(nameof(Id));
            }
        }

        public bool AllowCancelation
        {
            get => allowCancelation;
            set
            {
                if (allowCancelation == value) return;
                allowCancelation = value;
                IsChanged = true;
                OnPropertyChanged(nameof(AllowCancelation));
            }
        }

        public byte[] AppIcon
        {
            get => appIcon;
            set
            {
                // Array comparison here is by reference, so assigning a new array with the same
                // bytes still counts as a change, while Equals compares icons byte by byte.
                if (appIcon == value) return;
                appIcon = value;
                IsChanged = true;
                OnPropertyChanged(nameof(AppIcon));
            }
        }

        public Guid AppId
        {
            get => appId;
            set
            {
                if (appId == value) return;
                appId = value;
                IsChanged = true;
                OnPropertyChanged(nameof(AppId));
            }
        }

        public string AppTitle
        {
            get => appTitle;
            set
            {
                // String comparison is ordinal by value, and null and an empty string count as
                // different.
                if (appTitle == value) return;
                appTitle = value;
                IsChanged = true;
                OnPropertyChanged(nameof(AppTitle));
            }
        }

        public DateTimeOffset DeadLine
        {
            get => deadLine;
            set
            {
                if (deadLine == value) return;
                deadLine = value;
                IsChanged = true;
                OnPropertyChanged(nameof(DeadLine));
            }
        }

        public string FileName
        {
            get => fileName;
            set
            {
                if (fileName == value) return;
                fileName = value;
                IsChanged = true;
                OnPropertyChanged(nameof(FileName));
            }
        }

        public string ForeignKey
        {
            get => foreignKey;
            set
            {
                if (foreignKey == value) return;
                foreignKey = value;
                IsChanged = true;
                OnPropertyChanged(nameof(ForeignKey));
            }
        }

        public string Info
        {
            get => info;
            set
            {
                if (info == value) return;
                info = value;
                IsChanged = true;
                OnPropertyChanged(nameof(Info));
            }
        }

        public bool IsChanged
        {
            get => isChanged;
            set
            {
                // This setter does not set itself again. The name IsChanged falls to the default
                // branch in ProofIsChanged, so setting the flag to false to clear it does not
                // touch ModifiedAt.
                if (isChanged == value) return;
                isChanged = value;
                OnPropertyChanged(nameof(IsChanged));
            }
        }

        public bool IsOpenProcess
        {
            get => isOpenProcess;
            set
            {
                if (isOpenProcess == value) return;
                isOpenProcess = value;
                IsChanged = true;
                OnPropertyChanged(nameof(IsOpenProcess));
            }
        }

        [JsonConverter(typeof(JsonInterfaceConverter<IWaypoint, Waypoint>))]
        [JsonProperty]
        public IWaypoint Location
        {
            get => location;
            set
            {
                // The old waypoint is unsubscribed before it is replaced, so later changes to it
                // no longer reach this task. Equals(object, object) also lets null to null return
                // early.
                if (Equals(location, value)) return;
                if (location != null) location.PropertyChanged -= ProofNestedModification;
                location = value;
                if (location != null) location.PropertyChanged += ProofNestedModification;
                IsChanged = true;
                OnPropertyChanged(nameof(Location));
            }
        }

        public string Name
        {
            get => name;
            set
            {
                if (name == value) return;
                name = value;
                IsChanged = true;
                OnPropertyChanged(nameof(Name));
            }
        }

        /// <summary> What is the parent for the current task</summary>
        public Guid ParentId
        {
            get => parentId;
            set
            {
                if (parentId == value) return;
                parentId = value;
                IsChanged = true;
                OnPropertyChanged(nameof(ParentId));
            }
        }

        public Prio Priority
        {
            get => priority;
            set
            {
                if (priority == value) return;
                priority = value;
                IsChanged = true;
                OnPropertyChanged(nameof(Priority));
            }
        }

        /// <summary> ID of the object that initiated this task </summary>
        public Guid ReferenceId
        {
            get => referenceId;
            set
            {
                if (referenceId == value) return;
                referenceId = value;
                IsChanged = true;
                OnPropertyChanged(nameof(ReferenceId));
            }
        }

        public State Status
        {
            get => status;
            set
            {
                if (status == value) return;
                status = value;
                IsChanged = true;
                OnPropertyChanged(nameof(Status));
            }
        }

        public DateTimeOffset TimeStamp
        {
            get => timeStamp;
            set
            {
                if (timeStamp == value) return;
                timeStamp = value;
                IsChanged = true;
                OnPropertyChanged(nameof(TimeStamp));
            }
        }

        public ITaskType Type
        {
            get => type;
            set
            {
                if (Equals(type, value)) return;
                // Same swap of subscriptions as Location: the handler is removed from the old type
                // and added to the new one, and a null value leaves nothing subscribed.
                if (type != null) type.PropertyChanged -= ProofNestedModification;
                type = value;
                if (type != null) type.PropertyChanged += ProofNestedModification;
                IsChanged = true;
                OnPropertyChanged(nameof(Type));
            }
        }

        public string User
        {
            get => user;
            set
            {
                if (user == value) return;
                user = value;
                IsChanged = true;
                OnPropertyChanged(nameof(User));
            }
        }

        public string Version
        {
            get => version;
            set
            {
                if (version == value) return;
                version = value;
                IsChanged = true;
                OnPropertyChanged(nameof(Version));
            }
        }

        public bool AllowTaskReAssign
        {
            get => allowTaskReAssign;
            set
            {
                if (allowTaskReAssign == value) return;
                allowTaskReAssign = value;
                IsChanged = true;
                OnPropertyChanged(nameof(AllowTaskReAssign));
            }
        }

        public Guid? TaskMappingId
        {
            get => taskMappingId;
            set
            {
                if (taskMappingId == value) return;
                taskMappingId = value;
                IsChanged = true;
                OnPropertyChanged(nameof(TaskMappingId));
            }
        }

        public DateTimeOffset? ServerTimeStamp
        {
            get => serverTimeStamp;
            set
            {
                if (serverTimeStamp == value) return;
                serverTimeStamp = value;
                IsChanged = true;
                OnPropertyChanged(nameof(ServerTimeStamp));
            }
        }

        public Guid? LastPosition
        {
            get => lastPosition;
            set
            {
                if (lastPosition == value) return;
                lastPosition = value;
                IsChanged = true;
                OnPropertyChanged(nameof(LastPosition));
            }
        }

        public Guid? SyncId
        {
            get => syncId;
            set
            {
                if (syncId == value) return;
                syncId = value;
                IsChanged = true;
                OnPropertyChanged(nameof(SyncId));
            }
        }

        /// <summary>
        /// The collection is created once and has no setter. No handler in this class listens to
        /// adding or removing entries.
        /// </summary>
        [JsonProperty(ItemConverterType = typeof(JsonInterfaceConverter<IDataEntry, DataEntry>))]
        public IList<IDataEntry> Data { get; } = new ObservableCollection<IDataEntry>();

        /// <summary>
        /// Excluded from JSON and from Equals.
        /// </summary>
        [JsonIgnore]
        public object PellaNiaPortalService { get; set; }

        /// <summary>
        /// Period in which the task is kept on the device.
        /// </summary>
        [JsonProperty]
        public DateTimeOffset? StartPersist { get => startPersist; set => SetProperty(ref startPersist, value); }

        [JsonProperty]
        public DateTimeOffset? EndPersist { get => endPersist; set => SetProperty(ref endPersist, value); }

        #endregion Properties

        /// <summary>
        /// A new task starts with IsChanged already true, because the CreatedAt setter sets it
        /// directly.
        /// </summary>
        public Task()
        {
            CreatedAt = DateTimeOffset.Now;
            // Copying CreatedAt makes both timestamps exactly the same instant.
            ModifiedAt = CreatedAt;

            // The subscription comes after the two timestamp assignments, so those assignments do
            // not pass through ProofIsChanged.
            PropertyChanged += ProofIsChanged;

            if (Location != null) Location.PropertyChanged += (sender, args) => ModificationHelper.ProofModification(sender, args, this);
            if (Type != null) Type.PropertyChanged += (sender, args) => ModificationHelper.ProofModification(sender, args, this);
        }

        /// <summary>
        /// Fields marked QM only, IsChanged, ReferenceId, ServerTimeStamp, the persistence period
        /// and PellaNiaPortalService are left out. For example, two tasks that differ only in
        /// ReferenceId compare equal.
        /// </summary>
        public bool Equals(Task other)
        {
            // `other != null` goes through operator !=, which settles
            // null without calling this method. The count check keeps the indexing in the loop
            // below within other.Data.
            var check = other != null &&
                AllowCancelation == other.AllowCancelation &&
                StructuralComparisons.StructuralEqualityComparer.Equals(AppIcon, other.AppIcon) &&
                AppTitle == other.AppTitle &&
                AppId == other.AppId &&
                // CreatedAt is QM only
                DeadLine == other.DeadLine &&
                FileName == other.FileName &&
                //DeletedAt           is QM only
                ForeignKey == other.ForeignKey &&
                Info == other.Info &&
                // IsChanged is not provable (is always unequal)
                IsOpenProcess == other.IsOpenProcess &&
                Location == other.Location &&
                Name == other.Name &&
                // ModifiedAt is QM only
                ParentId == other.ParentId &&
                Priority == other.Priority &&
                Status == other.Status &&
                // TimeStamp is QM only
                User == other.User &&
                Type == other.Type &&
                Version == other.Version &&
                AllowTaskReAssign == other.AllowTaskReAssign &&
                LastPosition == other.LastPosition &&
                SyncId == other.SyncId &&
                TaskMappingId == other.TaskMappingId &&
                Data.Count == other.Data.Count;

            // Returning here means the loop below runs only when both lists have the same number
            // of entries.
            if (!check)
                return false;

            // The comparison depends on order: the same entries in a different order make the
            // tasks unequal.
            for (var i = 0; i < Data.Count; i++)
            {
                // Each entry's own Equals decides. A null entry in this task's Data would throw
                // here.
                check = Data[i].Equals(other.Data[i]);
                if (check == false)
                    return false;
            }

            return true;
        }

        public static bool operator ==(Task obj1, Task obj2)
        {
            // Two nulls give true and one null gives false without calling Equals, so there is
            // no recursion.
            return ReferenceEquals(obj1, obj2) || (obj1 is { } && obj2 is { } && obj1.Equals(obj2));
        }

        /// <summary>
        /// Defined through == so the two operators can never disagree.
        /// </summary>
        public static bool operator !=(Task obj1, Task obj2)
        {
            return !(obj1 == obj2);
        }

        /// <summary>
        /// A named method rather than a lambda, so the same delegate can be removed with -= when
        /// Location or Type is replaced. A new lambda would not match the stored one.
        /// </summary>
        private void ProofNestedModification(object sender, System.ComponentModel.PropertyChangedEventArgs args)
        {
            ModificationHelper.ProofModification(sender, args, this);
        }

        /// <summary>
        /// Handles the task's own PropertyChanged events. Some property changes count as user
        /// modifications and also move ModifiedAt forward; others only mark the task changed or are
        /// ignored.
        /// </summary>
        private void ProofIsChanged(object sender, System.ComponentModel.PropertyChangedEventArgs e)
        {
            switch (e.PropertyName)
            {
                // For example, changing Name sets IsChanged, raises Name, and then runs this
                // branch, which sets ModifiedAt to the current time. Changing SyncId,
                // ServerTimeStamp or CreatedAt sets IsChanged through its setter, but ModifiedAt
                // stays unchanged because those names reach the default branch.
                case nameof(AllowCancelation):
                case nameof(AppIcon):
                case nameof(AppId):
                case nameof(AppTitle):
                case nameof(DeadLine):
                case nameof(DeletedAt):
                case nameof(FileName):
                case nameof(ForeignKey):
                case nameof(Info):
                case nameof(IsOpenProcess):
                case nameof(Location):
                case nameof(Name):
                case nameof(ParentId):
                case nameof(Priority):
                case nameof(ReferenceId):
                case nameof(Status):
                case nameof(TimeStamp):
                case nameof(Type):
                case nameof(User):
                case nameof(Version):
                case nameof(AllowTaskReAssign):
                case nameof(LastPosition):
                case nameof(TaskMappingId):
                // These names are not properties of Task. Any PropertyChanged raised on this task
                // with one of them is treated like a change to a task property.
                case "DataType":
                case "FormControl":
                case "FormControlId":
                case "ItemIndex":
                case "Value":
                case "Accuracy":
                case "Altitude":
                case "Latitude":
                case "LocationName":
                case "Longitude":
                case "Symbol":
                    IsChanged = true;
                    // Setting ModifiedAt raises its own PropertyChanged, which comes back into
                    // this handler through the ModifiedAt case below.
                    ModifiedAt = DateTimeOffset.Now;
                    break;

                // This branch stops recursion: it sets the flag but does not touch ModifiedAt
                // again, so the handler's own update ends after one round.
                case nameof(ModifiedAt):
                    IsChanged = true;
                    break;

                // Unlisted names, including IsChanged, change nothing here.
                default:
                    return;
            }
        }
    }
}
