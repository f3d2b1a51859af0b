/*
 * Holds one data entry: a string value with its data type, the form control it belongs to, its
 * index, a parent identifier, file format, custom data, delete and read-only flags and an optional
 * time stamp, along with creation, modification and deletion times. Each setter returns early when
 * the new value equals the current one and otherwise reports the property name through
 * OnPropertyChanged. The constructor subscribes ProofIsChanged to the class's own PropertyChanged
 * event, and that handler sets ModifiedAt to the current time whenever one of the listed content
 * properties changes. Equality and the == and != operators compare content fields and leave out
 * identifiers and record times.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using DalnoFen.Interfaces;
using DalnoFen.Interfaces.Tasks;
using DalnoFen.Types;

namespace DalnoFen.Models.Tasks
{
    public class DataEntry : NotifyBase, IDataEntry
    {
        private DateTimeOffset _createdAt;
        private DateTimeOffset? _deletedAt;
        private string _formControl;
        private Guid _formControlId;
        private Guid? _id;
        private int _itemIndex;
        private DateTimeOffset _modifiedAt;
        private Guid _parentId;
        private Guid _referenceId;
        private string _value;
        private string _fileFormat;
        private string _customData;
        private bool? _canDelete;
        private bool? _isReadOnly;
        private DateTimeOffset? _timeStamp;

        /// <summary>
        /// CreatedAt and ModifiedAt are set before the handler is attached, so a new entry starts
        /// with both times equal and is not stamped as modified. ModifiedAt is not on the handler's
        /// list, which is why setting it from the handler does not start the handler again.
        /// </summary>
        public DataEntry()
        {
            CreatedAt = DateTimeOffset.Now;
            ModifiedAt = CreatedAt;
            PropertyChanged += ProofIsChanged;
        }

        public DateTimeOffset CreatedAt
        {
            get => _createdAt;
            set
            {
                if (_createdAt == value)
                    return;

                _createdAt = value;
                OnPropertyChanged(nameof(CreatedAt));
            }
        }

        /// <summary>
        /// A new entry reports String as its data type until another value is assigned. Because the
        /// setter skips equal values, assigning String to a fresh entry raises no notification and
        /// leaves ModifiedAt unchanged.
        /// </summary>
        private ResultDataTypeEnum _dataType = ResultDataTypeEnum.String;
        public ResultDataTypeEnum DataType
        {
            get => _dataType;
            set
            {
                if (_dataType == value)
                    return;

                _dataType = value;
                OnPropertyChanged(nameof(DataType));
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
                OnPropertyChanged(nameof(DeletedAt));
            }
        }

        public string FormControl
        {
            get => _formControl;
            set
            {
                if (_formControl == value)
                    return;

                _formControl = value;
                OnPropertyChanged(nameof(FormControl));
            }
        }

        public Guid FormControlId
        {
            get => _formControlId;
            set
            {
                if (_formControlId == value)
                    return;

                _formControlId = value;
                OnPropertyChanged(nameof(FormControlId));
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
                OnPropertyChanged(nameof(Id));
            }
        }

        public int ItemIndex
        {
            get => _itemIndex;
            set
            {
                if (_itemIndex == value)
                    return;

                _itemIndex = value;
                OnPropertyChanged(nameof(ItemIndex));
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
                OnPropertyChanged(nameof(ModifiedAt));
            }
        }

        public Guid ParentId
        {
            get => _parentId;
            set
            {
                if (_parentId == value)
                    return;

                _parentId = value;
                OnPropertyChanged(nameof(ParentId));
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
                OnPropertyChanged(nameof(ReferenceId));
            }
        }

        public string Value
        {
            get => _value;
            set
            {
                // Strings are compared by value, so assigning the same text again, or null over
                // null, changes nothing and does not restamp ModifiedAt.
                if (_value == value)
                    return;

                _value = value;
                OnPropertyChanged(nameof(Value));
            }
        }

        public string FileFormat
        {
            get => _fileFormat;
            set
            {
                if (_fileFormat == value)
                    return;

                _fileFormat = value;
                OnPropertyChanged(nameof(FileFormat));
            }
        }

        public string CustomData
        {
            get => _customData;
            set
            {
                if (_customData == value)
                    return;

                _customData = value;
                OnPropertyChanged(nameof(CustomData));
            }
        }

        public bool? CanDelete
        {
            get => _canDelete;
            set
            {
                if (_canDelete == value)
                    return;

                _canDelete = value;
                OnPropertyChanged(nameof(CanDelete));
            }
        }

        public bool? IsReadOnly
        {
            get => _isReadOnly;
            set
            {
                if (_isReadOnly == value)
                    return;

                _isReadOnly = value;
                OnPropertyChanged(nameof(IsReadOnly));
            }
        }

        /// <summary>
        /// This is a separate value stored on the entry. Changing it counts as a content change and
        /// moves ModifiedAt.
        /// </summary>
        public DateTimeOffset? TimeStamp
        {
            get => _timeStamp;
            set
            {
                if (_timeStamp == value)
                    return;

                _timeStamp = value;
                OnPropertyChanged(nameof(TimeStamp));
            }
        }
        
        /// <summary>
        /// Compares DataType, FormControl, FormControlId, ItemIndex, ParentId, FileFormat,
        /// CustomData, CanDelete, IsReadOnly, TimeStamp and Value. Id, ReferenceId, CreatedAt,
        /// ModifiedAt and DeletedAt are left out, so two entries with different identifiers but the
        /// same content are equal. String and nullable members match when both are null, and a null
        /// other gives false.
        /// </summary>
        public bool Equals(DataEntry other)
            => other is { } &&
               DataType == other.DataType &&
               FormControl == other.FormControl &&
               FormControlId == other.FormControlId &&
               ItemIndex == other.ItemIndex &&
               ParentId == other.ParentId &&
               FileFormat == other.FileFormat &&
               CustomData == other.CustomData &&
               CanDelete == other.CanDelete &&
               IsReadOnly == other.IsReadOnly &&
               TimeStamp == other.TimeStamp &&
               Value == other.Value;

        /// <summary>
        /// ReferenceEquals makes two nulls equal. A null on only one side gives false before Equals
        /// is called, so no null instance is ever used for the call.
        /// </summary>
        public static bool operator ==(DataEntry obj1, DataEntry obj2)
            => ReferenceEquals(obj1, obj2) || (obj1 is { } && obj2 is { } && obj1.Equals(obj2));

        public static bool operator !=(DataEntry obj1, DataEntry obj2)
            => !(obj1 == obj2);

        /// <summary>
        /// Acts on the property name carried by each change notification and updates ModifiedAt in
        /// place.
        /// </summary>
        private void ProofIsChanged(object sender, PropertyChangedEventArgs e)
        {
            switch (e.PropertyName)
            {
                // These names cause a restamp. CreatedAt, Id, ModifiedAt, ParentId and ReferenceId
                // are not listed, so changing them leaves ModifiedAt as it was, even though
                // ParentId still takes part in Equals. DeletedAt is listed, so marking an entry
                // deleted also moves ModifiedAt.
                case nameof(DataType):
                case nameof(DeletedAt):
                case nameof(FormControl):
                case nameof(FormControlId):
                case nameof(ItemIndex):
                case nameof(Value):
                case nameof(FileFormat):
                case nameof(CustomData):
                case nameof(CanDelete):
                case nameof(IsReadOnly):
                case nameof(TimeStamp):
                    ModifiedAt = DateTimeOffset.Now;
                    break;
                // Any other property name, including ModifiedAt raised by the assignment above,
                // falls through here without further action.
                default:
                    break;
            }
        }
    }
}
