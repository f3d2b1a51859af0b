/*
 * Models a task result carrying app and user details, state, sync ids and timestamps, plus input
 * fields and result values. Setters raise a property change only when the value differs. The
 * constructor subscribes the result to its own PropertyChanged, so edits to a tracked set of
 * properties move ModifiedAt to now, and changes to the initial input-field list go to
 * ModificationHelper with this result. Equality, used by == and !=, compares a different set of
 * properties than the one that updates ModifiedAt.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Collections.ObjectModel;
using System.ComponentModel;
using Newtonsoft.Json;
using DalnoFen.Types;
using IResult = DalnoFen.Interfaces.Results.IResult;
using IResultValue = DalnoFen.Interfaces.Results.IResultValue;
using IInputControl = DalnoFen.Interfaces.Results.IInputControl;

namespace DalnoFen.Models.Result
{
    public class Result : NotifyBase, IResult
    {
        private DateTimeOffset _createdAt;
        private DateTimeOffset? _deletedAt;
        private DateTimeOffset _modifiedAt;
        /// <summary>
        /// Starts as an ObservableCollection so the constructor can attach its handler; a list
        /// assigned later gets none.
        /// </summary>
        private IList<IInputControl> _inputFields = new ObservableCollection<IInputControl>();
        private Guid? _id;
        private Guid _appId;
        private string _appName;
        private string _appVersion;
        private string _creatorAppVersion;
        private DateTimeOffset _doneStamp;
        private string _doneUserId;
        private string _doneUserName;
        private string _doneUserFullName;
        private bool _isSend;
        private Guid _referenceId;
        private State _stateOfTask;
        private DateTimeOffset? _syncedAt;
        private Guid? _taskId;
        private DateTimeOffset _timeStamp;
        private string _xmlVersion;
        private Guid? _taskMappingId;
        private string _identValue;
        private Guid? _syncId;

        public Result()
        {
            CreatedAt = DateTimeOffset.Now;
            // Same instant as CreatedAt, not a second read of the clock.
            ModifiedAt = CreatedAt;

            // Attached after the timestamps are set, so initialization does not pass through
            // ProofIsChanged.
            this.PropertyChanged += ProofIsChanged;
            // Checked once, against the list from the field initializer; Results is not hooked to
            // ModificationHelper.
            if (this.InputFields is ObservableCollection<IInputControl> collection)
            {
                collection.CollectionChanged += (sender, args) =>
                {
                    ModificationHelper.CollectionChanged(sender, args, this);
                };
            }
        }

        public DateTimeOffset CreatedAt
        {
            get => _createdAt;
            set
            {
                // Each setter returns early on an unchanged value, so a repeated assignment raises
                // nothing and leaves ModifiedAt as it is.
                if (_createdAt == value)
                    return;

                _createdAt = value;
                OnPropertyChanged();
            }
        }

        public DateTimeOffset? DeletedAt
        {
            get => _deletedAt;
            set
            {
                if (_deletedAt == value)
                    return;

                _deletedAt = value;
                OnPropertyChanged();
            }
        }

        public DateTimeOffset ModifiedAt
        {
            get => _modifiedAt;
            set
            {
                if (_modifiedAt == value)
                    return;

                _modifiedAt = value;
                OnPropertyChanged();
            }
        }

        public Guid? Id
        {
            get => _id;
            set
            {
                if (_id == value)
                    return;

                _id = value;
                OnPropertyChanged();
            }
        }

        public Guid AppId
        {
            get => _appId;
            set
            {
                if (_appId == value)
                    return;

                _appId = value;
                OnPropertyChanged();
            }
        }

        public string AppName
        {
            get => _appName;
            set
            {
                // Ordinal comparison, so values differing only in case are stored and raise a
                // change.
                if (string.Equals(_appName, value, StringComparison.Ordinal))
                    return;

                _appName = value;
                OnPropertyChanged();
            }
        }

        public string AppVersion
        {
            get => _appVersion;
            set
            {
                if (string.Equals(_appVersion, value, StringComparison.Ordinal))
                    return;

                _appVersion = value;
                OnPropertyChanged();
            }
        }

        public string CreatorAppVersion
        {
            get => _creatorAppVersion;
            set
            {
                if (string.Equals(_creatorAppVersion, value, StringComparison.Ordinal))
                    return;

                _creatorAppVersion = value;
                OnPropertyChanged();
            }
        }

        public DateTimeOffset DoneStamp
        {
            get => _doneStamp;
            set
            {
                // DateTimeOffset == compares instants, so 10:00+02:00 over a stored 08:00+00:00 is
                // ignored and the old offset is kept.
                if (_doneStamp == value)
                    return;

                _doneStamp = value;
                OnPropertyChanged();
            }
        }

        public string DoneUserId
        {
            get => _doneUserId;
            set
            {
                if (string.Equals(_doneUserId, value, StringComparison.Ordinal))
                    return;

                _doneUserId = value;
                OnPropertyChanged();
            }
        }

        public string DoneUserName
        {
            get => _doneUserName;
            set
            {
                if (string.Equals(_doneUserName, value, StringComparison.Ordinal))
                    return;

                _doneUserName = value;
                OnPropertyChanged();
            }
        }

        public string DoneUserFullName
        {
            get => _doneUserFullName;
            set
            {
                if (string.Equals(_doneUserFullName, value, StringComparison.Ordinal))
                    return;

                _doneUserFullName = value;
                OnPropertyChanged();
            }
        }

        /// <summary>
        /// Newtonsoft applies this converter to each element of the list rather than to the list.
        /// </summary>
        [JsonProperty(ItemConverterType = typeof(JsonInterfaceConverter<IInputControl, InputControl>))]
        public IList<IInputControl> InputFields
        {
            get => _inputFields;
            set
            {
                // For the usual list types Equals compares instances, so only a different list
                // instance raises a change.
                if (Equals(_inputFields, value))
                    return;

                _inputFields = value;
                OnPropertyChanged();
            }
        }

        /// <summary>
        /// Changes to IsSend move ModifiedAt but do not take part in Equals.
        /// </summary>
        public bool IsSend
        {
            get => _isSend;
            set
            {
                if (_isSend == value)
                    return;

                _isSend = value;
                OnPropertyChanged();
            }
        }

        public Guid ReferenceId
        {
            get => _referenceId;
            set
            {
                if (_referenceId == value)
                    return;

                _referenceId = value;
                OnPropertyChanged();
            }
        }

        public State StateOfTask
        {
            get => _stateOfTask;
            set
            {
                if (_stateOfTask == value)
                    return;

                _stateOfTask = value;
                OnPropertyChanged();
            }
        }

        /// <summary>
        /// SyncedAt neither moves ModifiedAt nor affects equality.
        /// </summary>
        public DateTimeOffset? SyncedAt
        {
            get => _syncedAt;
            set
            {
                if (_syncedAt == value)
                    return;

                _syncedAt = value;
                OnPropertyChanged();
            }
        }

        /// <summary>
        /// TaskId, TaskMappingId and StateOfTask are both tracked for ModifiedAt and compared in
        /// Equals.
        /// </summary>
        public Guid? TaskId
        {
            get => _taskId;
            set
            {
                if (_taskId == value)
                    return;

                _taskId = value;
                OnPropertyChanged();
            }
        }

        public DateTimeOffset TimeStamp
        {
            get => _timeStamp;
            set
            {
                if (_timeStamp == value)
                    return;

                _timeStamp = value;
                OnPropertyChanged();
            }
        }

        public string XmlVersion
        {
            get => _xmlVersion;
            set
            {
                if (string.Equals(_xmlVersion, value, StringComparison.Ordinal))
                    return;

                _xmlVersion = value;
                OnPropertyChanged();
            }
        }

        public Guid? TaskMappingId
        {
            get
            {
                return _taskMappingId;
            }
            set
            {
                if (_taskMappingId == value)
                    return;

                _taskMappingId = value;
                OnPropertyChanged();
            }
        }

        public string IdentValue
        {
            get
            {
                return _identValue;
            }
            set
            {
                if (string.Equals(_identValue, value, StringComparison.Ordinal))
                    return;

                _identValue = value;
                OnPropertyChanged();
            }
        }

        /// <summary>
        /// SyncId and IdentValue take part in Equals but are not cases in ProofIsChanged, so
        /// changing them leaves ModifiedAt unchanged.
        /// </summary>
        public Guid? SyncId
        {
            get
            {
                return _syncId;
            }
            set
            {
                if (_syncId == value)
                    return;

                _syncId = value;
                OnPropertyChanged();
            }
        }

        /// <summary>
        /// Get-only and initialized here, so callers and the serializer fill this one collection;
        /// it is not compared in Equals, and its changes do not touch ModifiedAt.
        /// </summary>
        [JsonProperty(ItemConverterType = typeof(JsonInterfaceConverter<IResultValue, ResultValue>))]
        public IList<IResultValue> Results { get; } = new ObservableCollection<IResultValue>();

        /// <summary>
        /// Moves ModifiedAt to now when one of the listed properties reports a change.
        /// DoneUserName, DoneUserFullName, IdentValue, SyncId, SyncedAt, Id, ReferenceId and
        /// InputFields are not cases. The ModifiedAt change raised here re-enters the handler but
        /// matches no case, so it ends there.
        /// </summary>
        private void ProofIsChanged(object sender, PropertyChangedEventArgs e)
        {
            switch (e.PropertyName)
            {
                case nameof(AppId):
                case nameof(AppName):
                case nameof(AppVersion):
                case nameof(CreatorAppVersion):
                case nameof(DeletedAt):
                case nameof(DoneStamp):
                case nameof(DoneUserId):
                case nameof(IsSend):
                case nameof(StateOfTask):
                case nameof(TaskId):
                case nameof(TaskMappingId):
                case nameof(TimeStamp):
                case nameof(XmlVersion):
                    ModifiedAt = DateTimeOffset.Now;
                    break;
            }
        }

        /// <summary>
        /// Returns false at the first differing compared property, then checks the input fields
        /// pairwise by position. IsSend, DeletedAt, SyncedAt, TimeStamp, both user names, Id,
        /// ReferenceId and Results are not compared. Example: two results alike except for SyncedAt
        /// are equal, while two alike except for SyncId are not. Throws if an InputFields list or a
        /// field of this result is null.
        /// </summary>
        public bool Equals(Result other)
        {
            // other == null goes through the operator below, which returns without calling back
            // into Equals when the second argument is null.
            if (other == null ||
                this.AppId != other.AppId ||
                this.AppName != other.AppName ||
                this.AppVersion != other.AppVersion ||
                this.CreatorAppVersion != other.CreatorAppVersion ||
                this.DoneStamp != other.DoneStamp ||
                this.DoneUserId != other.DoneUserId ||
                this.StateOfTask != other.StateOfTask ||
                this.TaskId != other.TaskId ||
                this.SyncId != other.SyncId ||
                this.IdentValue != other.IdentValue ||
                this.XmlVersion != other.XmlVersion ||
                this.TaskMappingId != other.TaskMappingId ||
                this.InputFields.Count() != other.InputFields.Count())
            {
                return false;
            }
            // Field order counts: [a, b] and [b, a] differ even when they hold the same fields.
            for (var i = 0; i < this.InputFields.Count(); i++)
            {
                if (!this.InputFields.ElementAt(i).Equals(other.InputFields.ElementAt(i)))
                {
                    return false;
                }
            }

            return true;
        }

        public static bool operator ==(Result obj1, Result obj2)
        {
            // Two nulls are equal through ReferenceEquals; a single null gives false before Equals
            // runs.
            return ReferenceEquals(obj1, obj2) || (obj1 is { } && obj2 is { } && obj1.Equals(obj2));
        }

        public static bool operator !=(Result obj1, Result obj2)
        {
            // Defined as the negation of ==, so the two operators never disagree.
            return !(obj1 == obj2);
        }
    }
}
