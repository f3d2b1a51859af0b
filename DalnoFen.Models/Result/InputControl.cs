/*
 * Holds one result input as a change-notifying model: scalar metadata, an Items list and a Values
 * list. Each hand-written setter skips equal values and raises PropertyChanged only on a real
 * change. The constructor stamps CreatedAt and ModifiedAt, then routes the object's own
 * PropertyChanged events into ProofIsChanged, which refreshes ModifiedAt when DataType, DeletedAt,
 * InputName, State or TimeStamp change. Changes to the Items and Values collections are handed to
 * ModificationHelper.CollectionChanged together with this instance. The copy constructor rebuilds
 * both lists from another IInputControl by wrapping each element in a new Item or ResultValue.
 */
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.ComponentModel;
using System.Linq;
using DalnoFen.Interfaces.BriteNex;
using DalnoFen.Interfaces.Results;
using DalnoFen.Types;
using Newtonsoft.Json;

namespace DalnoFen.Models.Result
{
    public class InputControl : NotifyBase, IInputControl
    {
        private DateTimeOffset _createdAt;

        public DateTimeOffset CreatedAt
        {
            get { return _createdAt; }
            set
            {
                // DateTimeOffset.Equals compares the UTC instant, so the same moment with another
                // offset counts as equal: holding 08:00+00:00 and assigning 10:00+02:00 raises no
                // event and keeps the stored offset.
                if (DateTimeOffset.Equals(_createdAt, value)) return;
                _createdAt = value;
                OnPropertyChanged();
            }
        }

        private ResultDataTypeEnum _dataType;

        public ResultDataTypeEnum DataType
        {
            get { return _dataType; }
            set
            {
                if (_dataType == value) return;
                _dataType = value;
                OnPropertyChanged();
            }
        }

        private DateTimeOffset? _deletedAt;

        public DateTimeOffset? DeletedAt
        {
            get { return _deletedAt; }
            set
            {
                // Nullable.Equals treats two nulls as equal and null against a value as unequal,
                // so clearing an already cleared DeletedAt raises nothing.
                if (Nullable.Equals(_deletedAt, value)) return;
                _deletedAt = value;
                OnPropertyChanged();
            }
        }

        private Guid _formControlId;

        public Guid FormControlId
        {
            get { return _formControlId; }
            set
            {
                if (_formControlId == value) return;
                _formControlId = value;
                OnPropertyChanged();
            }
        }

        private Guid _formControlReferenceId;

        public Guid FormControlReferenceId
        {
            get { return _formControlReferenceId; }
            set
            {
                if (_formControlReferenceId == value) return;
                _formControlReferenceId = value;
                OnPropertyChanged();
            }
        }

        private Guid? _id;

        public Guid? Id
        {
            get { return _id; }
            set
            {
                if (Nullable.Equals(_id, value)) return;
                _id = value;
                OnPropertyChanged();
            }
        }

        private string _inputName;

        public string InputName
        {
            get { return _inputName; }
            set
            {
                // The comparison is ordinal and case-sensitive, so "Name" to "name" counts as a
                // change, and so does null to an empty string.
                if (string.Equals(_inputName, value, StringComparison.Ordinal)) return;
                _inputName = value;
                OnPropertyChanged();
            }
        }

        /// <summary>
        /// Starts as an ObservableCollection so the parameterless constructor has a collection to
        /// attach its change handler to; Items is therefore never null on a new instance.
        /// </summary>
        private IList<IItem> _items = new ObservableCollection<IItem>();

        /// <summary>
        /// Items is typed by interface, so each element is read through JsonInterfaceConverter with
        /// Item given as the concrete type.
        /// </summary>
        [JsonProperty(ItemConverterType = typeof(JsonInterfaceConverter<IItem, Item>))]
        public IList<IItem> Items
        {
            get { return _items; }
            set
            {
                // For list types that don't override Equals this is a reference check: assigning a
                // different list with the same contents still replaces it and raises the event.
                if (Equals(_items, value)) return;
                _items = value;
                OnPropertyChanged();
            }
        }

        private DateTimeOffset _modifiedAt;

        public DateTimeOffset ModifiedAt
        {
            get { return _modifiedAt; }
            set
            {
                if (DateTimeOffset.Equals(_modifiedAt, value)) return;
                _modifiedAt = value;
                OnPropertyChanged();
            }
        }

        private Guid _referenceId;

        public Guid ReferenceId
        {
            get { return _referenceId; }
            set
            {
                if (_referenceId == value) return;
                _referenceId = value;
                OnPropertyChanged();
            }
        }

        private ValidationStateEnum _state;

        /// <summary>
        /// State is left out of JSON, so a deserialized control holds the enum's default until it
        /// is set; the copy constructor copies it directly.
        /// </summary>
        [JsonIgnore]
        public ValidationStateEnum State
        {
            get { return _state; }
            set
            {
                if (_state == value) return;
                _state = value;
                OnPropertyChanged();
            }
        }

        private DateTimeOffset _timeStamp;

        public DateTimeOffset TimeStamp
        {
            get { return _timeStamp; }
            set
            {
                if (DateTimeOffset.Equals(_timeStamp, value)) return;
                _timeStamp = value;
                OnPropertyChanged();
            }
        }

        private IList<IResultValue> _values = new ObservableCollection<IResultValue>();

        [JsonProperty(ItemConverterType = typeof(JsonInterfaceConverter<IResultValue, ResultValue>))]
        public IList<IResultValue> Values
        {
            get { return _values; }
            set
            {
                if (Equals(_values, value)) return;
                _values = value;
                OnPropertyChanged();
            }
        }

        private IFormControl _parent;

        /// <summary>
        /// Parent and Relation are neither serialized nor copied by the copy constructor, so after
        /// either path they stay null until assigned.
        /// </summary>
        [JsonIgnore]
        public IFormControl Parent
        {
            get { return _parent; }
            set
            {
                if (Equals(_parent, value)) return;
                _parent = value;
                OnPropertyChanged();
            }
        }

        private IItem _relation;

        [JsonIgnore]
        public IItem Relation
        {
            get { return _relation; }
            set
            {
                if (Equals(_relation, value)) return;
                _relation = value;
                OnPropertyChanged();
            }
        }

        private bool _excludeFromResult;

        /// <summary>
        /// Goes through the base SetProperty and is not in ProofIsChanged's list, so changing it
        /// leaves ModifiedAt alone.
        /// </summary>
        public bool ExcludeFromResult { get => _excludeFromResult; set => SetProperty(ref _excludeFromResult, value); }

        private List<string> _isVisibilityInitializedForInputFieldName = new List<string>();

        /// <summary>
        /// A plain List raises nothing when strings are added or removed; only assigning a whole
        /// new list raises PropertyChanged. The copy constructor does not copy it.
        /// </summary>
        public List<string> IsVisibilityInitializedForInputFieldName
        {
            get { return _isVisibilityInitializedForInputFieldName; }
            set
            {
                if (Equals(_isVisibilityInitializedForInputFieldName, value)) return;
                _isVisibilityInitializedForInputFieldName = value;
                OnPropertyChanged();
            }
        }

        /// <summary>
        /// Initializes a new instance of the <see cref="T:DalnoFen.Models.Result.InputControl" /> class.
        /// </summary>
        public InputControl()
        {
            CreatedAt = DateTimeOffset.Now;
            ModifiedAt = CreatedAt;

            // Subscribe to proof ChangedState-Event
            PropertyChanged += ProofIsChanged;

            // Subscribe to CollectionChangedEvent of ItemsCollection
            if (Items is ObservableCollection<IItem> items)
            {
                // These handlers are bound to the collections created by the field initializers. A
                // list assigned later through Items or Values gets no handler from here; the copy
                // constructor attaches its own.
                items.CollectionChanged += (sender, args) =>
                {
                    // The lambda captures this, so the helper receives the owning control with
                    // each collection change.
                    ModificationHelper.CollectionChanged(sender, args, this);
                };
            }

            // Subscribe to CollectionChangedEvent of ValuesCollection
            if (Values is ObservableCollection<IResultValue> values)
            {
                values.CollectionChanged += (sender, args) =>
                {
                    ModificationHelper.CollectionChanged(sender, args, this);
                };
            }
        }

        /// <summary>
        /// Initializes a new instance of the <see cref="T:DalnoFen.Models.Result.InputControl" /> class.
        /// </summary>
        /// <param name="input">Result input control.</param>
        public InputControl(IInputControl input) : this()
        {
            // Only these fields and the two lists are copied; CreatedAt, ModifiedAt, DeletedAt,
            // ReferenceId and ExcludeFromResult keep their new-instance values. ProofIsChanged is
            // already subscribed, so any of DataType, InputName, State or TimeStamp that differs
            // from its default moves ModifiedAt to the copy time.
            Id = input.Id;
            DataType = input.DataType;
            FormControlId = input.FormControlId;
            FormControlReferenceId = input.FormControlReferenceId;
            InputName = input.InputName;
            State = input.State;
            TimeStamp = input.TimeStamp;

            if (input.Items != null)
            {
                var items = new ObservableCollection<IItem>();
                // Replacing Items drops the initializer's collection along with its handler. The
                // new collection gets its handler only after the loop, so copying the elements
                // sends nothing to ModificationHelper. When input.Items is null, the empty
                // initializer collection and its handler stay.
                Items = items;
                foreach (IItem item in input.Items)
                    Items.Add(new Item(item));
                items.CollectionChanged += (sender, args) => ModificationHelper.CollectionChanged(sender, args, this);
            }

            if (input.Values != null)
            {
                var values = new ObservableCollection<IResultValue>();
                Values = values;
                // Same pattern as Items: each value is wrapped in a new ResultValue, and the
                // handler below is attached only after the list is filled.
                foreach (IResultValue value in input.Values) Values.Add(new ResultValue(value));
                values.CollectionChanged += (sender, args) => ModificationHelper.CollectionChanged(sender, args, this);
            }
        }

        #region Equality

        /// <summary>
        /// Checks if two input controls are equal.
        /// </summary>
        /// <returns>Returns true or false.</returns>
        /// <param name="other">Input control to compare to.</param>
        public bool Equals(InputControl other)
        {
            // Check if the result is the same.
            bool isEqual = other != null &&
                                    DataType == other.DataType &&
                                    InputName == other.InputName &&
                                    State == other.State &&
                                    Items.Count == other.Items.Count &&
                                    Values.Count == other.Values.Count;

            // Check if the item list is the same
            for (int i = 0; isEqual && i < Items.Count; i++)
                isEqual = Items.ElementAt(i).Equals(other.Items.ElementAt(i));

            // Check if the values list is the same
            for (int i = 0; isEqual && i < Values.Count; i++)
                isEqual = Values.ElementAt(i).Equals(other.Values.ElementAt(i));

            // isEqual holds only when DataType, InputName and State match and both lists pair up
            // element by element in the same order; Id, the Guids, the timestamps and DeletedAt
            // are ignored. Items [A, B] against [B, A] is unequal even though the counts match,
            // and each loop stops at the first mismatch.
            return isEqual;
        }

        /// <summary>
        /// Equality comparer.
        /// </summary>
        /// <returns>Returns true or false.</returns>
        /// <param name="obj1">Input control.</param>
        /// <param name="obj2">Input control.</param>
        public static bool operator ==(InputControl obj1, InputControl obj2)
        {
            // ReferenceEquals settles null operands without calling this operator again.
            // Two nulls are equal and one null is unequal.
            return ReferenceEquals(obj1, obj2) || (obj1 is { } && obj2 is { } && obj1.Equals(obj2));
        }

        /// <summary>
        /// Not Equal comparer.
        /// </summary>
        /// <returns>Returns true or false.</returns>
        /// <param name="obj1">Input control.</param>
        /// <param name="obj2">Input control.</param>
        public static bool operator !=(InputControl obj1, InputControl obj2)
        {
            return !(obj1 == obj2);
        }

        #endregion Equality

        /// <summary>
        /// Runs for every PropertyChanged this instance raises. Setting ModifiedAt here raises
        /// another event that re-enters this method, but ModifiedAt falls to the default case, so
        /// there is no loop. Reassigning Id, the Guids, Items or Values does not refresh ModifiedAt
        /// here.
        /// </summary>
        private void ProofIsChanged(object sender, PropertyChangedEventArgs e)
        {
            switch (e.PropertyName)
            {
                // These are string literals, so renaming one of these properties without updating
                // its case silently stops it from refreshing ModifiedAt.
                case "DataType":
                case "DeletedAt":
                case "InputName":
                case "State":
                case "TimeStamp":
                    ModifiedAt = DateTimeOffset.Now;
                    break;
                default:
                    break;
            }
        }
    }
}
