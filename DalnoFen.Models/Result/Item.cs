/*
 * Models one result item that reports property changes and keeps its own modification time. Each
 * setter stores a value and raises a change only when it differs. The constructor subscribes the
 * item to its own PropertyChanged, so edits to a tracked set of properties move ModifiedAt to now,
 * and it hands changes of the initial input-field list to ModificationHelper. Equality, also
 * behind == and !=, compares index, title, state, CanDelete and the input fields in order.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Collections.ObjectModel;
using System.ComponentModel;
using Newtonsoft.Json;
using DalnoFen.Types;
using DalnoFen.Interfaces.Results;
using IItem = DalnoFen.Interfaces.Results.IItem;
using DalnoFen.Interfaces.BriteNex;

namespace DalnoFen.Models.Result
{
    public class Item : NotifyBase, IItem
    {
        /// <summary>
        /// Must start as an ObservableCollection for the constructor to attach its handler; a list
        /// assigned later through InputFields gets none.
        /// </summary>
        private IList<IInputControl> _inputFields = new ObservableCollection<IInputControl>();
        private DateTimeOffset _createdAt;
        private DateTimeOffset? _deletedAt;
        private Guid _formControlId;
        private Guid _formControlReferenceId;
        private Guid? _id;
        private int _itemIndex;
        private string _itemTitle;
        private DateTimeOffset _modifiedAt;
        private Guid _referenceId;
        private ValidationStateEnum _state;
        private DateTimeOffset _timeStamp;
        private IFormControl _parent;
        private IInputControl _relation;
        private IList<IFormControl> _toBeShownResults;
        private bool? _showDeleteRemark;
        private bool _isVisible = true;

        public Item()
        {
            CreatedAt = DateTimeOffset.Now;
            // Copied from CreatedAt rather than read from the clock a second time, so both start
            // at the same instant.
            ModifiedAt = CreatedAt;

            // Subscribed after the timestamps are set, so initialization does not pass through
            // ProofIsChanged.
            this.PropertyChanged += ProofIsChanged;
            if (this.InputFields is ObservableCollection<IInputControl> collection)
            {
                collection.CollectionChanged += (sender, args) =>
                {
                    ModificationHelper.CollectionChanged(sender, args, this);
                };
            }
        }

        /// <summary>
        /// Copies Id, both form-control ids, index, state and timestamp, and wraps each input field
        /// in a new InputControl; title, CanDelete, ReferenceId and DeletedAt are not copied.
        /// this() has already attached the handlers, so a copied State, ItemIndex or TimeStamp that
        /// differs from the default moves ModifiedAt to now. The argument must not be null.
        /// </summary>
        public Item(IItem item) : this()
        {
            Id = item.Id;
            FormControlId = item.FormControlId;
            FormControlReferenceId = item.FormControlReferenceId;
            ItemIndex = item.ItemIndex;
            State = item.State;
            TimeStamp = item.TimeStamp;
            // A null source list leaves the copy with an empty list.
            if (item.InputFields != null)
            {
                foreach (var i in item.InputFields)
                {
                    this.InputFields.Add(new InputControl(i));
                }
            }
        }

        public event EventHandler NewItemSaved;

        public DateTimeOffset CreatedAt
        {
            get => _createdAt;
            set
            {
                // Skipping unchanged values keeps a repeated assignment from touching ModifiedAt;
                // every setter below does the same.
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

        public Guid FormControlId
        {
            get => _formControlId;
            set
            {
                if (_formControlId == value)
                    return;

                _formControlId = value;
                OnPropertyChanged();
            }
        }

        public Guid FormControlReferenceId
        {
            get => _formControlReferenceId;
            set
            {
                if (_formControlReferenceId == value)
                    return;

                _formControlReferenceId = value;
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

        /// <summary>
        /// The converter is applied to each element of the list, not to the list itself.
        /// </summary>
        [JsonProperty(ItemConverterType = typeof(JsonInterfaceConverter<IInputControl, InputControl>))]
        public IList<IInputControl> InputFields
        {
            get => _inputFields;
            set
            {
                // For the usual list types Equals compares instances, so a different list with
                // equal contents still raises a change.
                if (Equals(_inputFields, value))
                    return;

                _inputFields = value;
                OnPropertyChanged();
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
                OnPropertyChanged();
            }
        }

        public string ItemTitle
        {
            get => _itemTitle;
            set
            {
                if (string.Equals(_itemTitle, value, StringComparison.Ordinal))
                    return;

                _itemTitle = value;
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

        public ValidationStateEnum State
        {
            get => _state;
            set
            {
                if (_state == value)
                    return;

                _state = value;
                OnPropertyChanged();
            }
        }

        public DateTimeOffset TimeStamp
        {
            get => _timeStamp;
            set
            {
                // DateTimeOffset == compares instants: assigning 10:00+02:00 over a stored
                // 08:00+00:00 returns early and keeps the old offset.
                if (_timeStamp == value)
                    return;

                _timeStamp = value;
                OnPropertyChanged();
            }
        }

        /// <summary>
        /// Parent, Relation, ToBeShownResults and IsVisible are left out of JSON, so a deserialized
        /// item has them unset, with IsVisible true.
        /// </summary>
        [JsonIgnore]
        public IFormControl Parent
        {
            get => _parent;
            set
            {
                if (Equals(_parent, value))
                    return;

                _parent = value;
                OnPropertyChanged();
            }
        }

        [JsonIgnore]
        public IInputControl Relation
        {
            get => _relation;
            set
            {
                if (Equals(_relation, value))
                    return;

                _relation = value;
                OnPropertyChanged();
            }
        }

        [JsonIgnore]
        public IList<IFormControl> ToBeShownResults
        {
            get => _toBeShownResults;
            set
            {
                if (Equals(_toBeShownResults, value))
                    return;

                _toBeShownResults = value;
                OnPropertyChanged();
            }
        }

        public bool? CanDelete
        {
            get => _showDeleteRemark;
            set
            {
                if (_showDeleteRemark == value)
                    return;

                _showDeleteRemark = value;
                OnPropertyChanged();
            }
        }

        [JsonIgnore]
        public bool IsVisible
        {
            get => _isVisible;
            set
            {
                if (_isVisible == value)
                    return;

                _isVisible = value;
                OnPropertyChanged();
            }
        }

        /// <summary>
        /// Compares the listed scalars, then the input fields pairwise by position; ids, DeletedAt
        /// and timestamps are ignored. Example: two items with index 1, title "A" and fields [x, y]
        /// are equal even with different Ids, while [y, x] makes them unequal. Throws if an
        /// InputFields list or a field of this item is null.
        /// </summary>
        public bool Equals(Item other)
        {
            // other == null uses the operator below with a null second argument, which returns
            // without calling back into Equals.
            if (other == null ||
                this.ItemIndex != other.ItemIndex ||
                this.ItemTitle != other.ItemTitle ||
                this.State != other.State ||
                this.CanDelete != other.CanDelete ||
                this.InputFields.Count() != other.InputFields.Count())
            {
                return false;
            }

            for (var i = 0; i < this.InputFields.Count(); i++)
            {
                if (!this.InputFields.ElementAt(i).Equals(other.InputFields.ElementAt(i)))
                {
                    return false;
                }
            }

            return true;
        }

        public static bool operator ==(Item obj1, Item obj2)
        {
            return ReferenceEquals(obj1, obj2) || (obj1 is { } && obj2 is { } && obj1.Equals(obj2));
        }

        public static bool operator !=(Item obj1, Item obj2)
        {
            return !(obj1 == obj2);
        }

        /// <summary>
        /// Setting ModifiedAt raises its own change, which re-enters this handler, but it is not a
        /// case here, so there is no loop. Id, CreatedAt, ReferenceId and the ignored view
        /// properties never update it.
        /// </summary>
        private void ProofIsChanged(object sender, PropertyChangedEventArgs e)
        {
            switch (e.PropertyName)
            {
                case nameof(DeletedAt):
                case nameof(ItemIndex):
                case nameof(ItemTitle):
                case nameof(State):
                case nameof(CanDelete):
                case nameof(TimeStamp):
                    ModifiedAt = DateTimeOffset.Now;
                    break;
            }
        }

        /// <summary>
        /// Raises NewItemSaved with the caller's sender, not this item; does nothing without
        /// handlers.
        /// </summary>
        public virtual void OnNewItemSaved(object sender, EventArgs e)
        {
            NewItemSaved?.Invoke(sender, e);
        }
    }
}
