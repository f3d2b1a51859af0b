/*
 * Models a named list of values with audit timestamps and a hash string, raising change
 * notifications from its setters and from its observable Items collection. ProofIsChanged
 * refreshes ModifiedAt when Name or DeletedAt changes, and collection changes go through
 * ModificationHelper. During Json.NET deserialization, bracketed by the OnDeserializing and
 * OnDeserialized callbacks, both paths keep the ModifiedAt read from JSON. Equality compares Name
 * and the items in order.
 */
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.ComponentModel;
using System.Runtime.Serialization;
using DalnoFen.Interfaces.BriteNex;
using DalnoFen.Interfaces.Designer;
using DalnoFen.Models.BriteNex;
using Newtonsoft.Json;

namespace DalnoFen.Models.Designer
{
    public class DataList : NotifyBase, IDataList
    {
        private DateTimeOffset _createdAt;
        private DateTimeOffset? _deletedAt;
        private DateTimeOffset _modifiedAt;
        private Guid _referenceId;
        private Guid? _id;
        private string _name;
        private string _hashValue;
        private bool _isDeserializing;

        public DateTimeOffset CreatedAt
        {
            get => _createdAt;
            set
            {
                if (DateTimeOffset.Equals(_createdAt, value)) return;
                _createdAt = value;
                OnPropertyChanged();
            }
        }

        public DateTimeOffset? DeletedAt
        {
            get => _deletedAt;
            set
            {
                if (Nullable.Equals(_deletedAt, value)) return;
                _deletedAt = value;
                OnPropertyChanged();
            }
        }

        public DateTimeOffset ModifiedAt
        {
            get => _modifiedAt;
            set
            {
                if (DateTimeOffset.Equals(_modifiedAt, value)) return;
                _modifiedAt = value;
                OnPropertyChanged();
            }
        }

        public Guid ReferenceId
        {
            get => _referenceId;
            set
            {
                if (_referenceId == value) return;
                _referenceId = value;
                OnPropertyChanged();
            }
        }

        public Guid? Id
        {
            get => _id;
            set
            {
                if (Nullable.Equals(_id, value)) return;
                _id = value;
                OnPropertyChanged();
            }
        }


        public string Name
        {
            get => _name;
            set
            {
                if (string.Equals(_name, value)) return;
                _name = value;
                OnPropertyChanged();
            }
        }

        public string HashValue
        {
            get => _hashValue;
            set
            {
                if (string.Equals(_hashValue, value)) return;
                _hashValue = value;
                OnPropertyChanged();
            }
        }

        /// <summary>
        /// Get-only, so the same collection instance lives for the whole object and the
        /// CollectionChanged handler attached in the constructor stays in effect.
        /// </summary>
        [JsonProperty(ItemConverterType = typeof(JsonInterfaceConverter<IValue, Value>))]
        public IList<IValue> Items { get; } = new ObservableCollection<IValue>();

        [JsonIgnore]
        public bool IsDemoList { get; set; }

        [JsonIgnore]
        public bool IsTemplateList { get; set; }

        /// <summary>
        /// Plain auto-property: it is not written to JSON and raises no change notification.
        /// </summary>
        [JsonIgnore]
        public bool IsChanged { get; set; }

        public DataList()
        {
            CreatedAt = DateTimeOffset.Now;
            ModifiedAt = CreatedAt;
            PropertyChanged += ProofIsChanged;
            // Json.NET fills this get-only list in place, so items read from JSON also raise
            // CollectionChanged; while deserializing, the stored ModifiedAt is kept.
            if (Items is ObservableCollection<IValue> items)
                items.CollectionChanged += (sender, args) =>
                {
                    // ModifiedAt is captured first so it can be restored when the helper runs
                    // during deserialization; outside deserialization the helper's effect stands.
                    var modifiedAt = ModifiedAt;
                    ModificationHelper.CollectionChanged(sender, args, this);
                    if (_isDeserializing) ModifiedAt = modifiedAt;
                };
        }

        /// <summary>
        /// Order-sensitive, and it ignores Id, ReferenceId, HashValue and the timestamps: with the
        /// same Name, lists [a, b] and [b, a] differ, while two lists differing only in HashValue
        /// are equal. The other != null check goes through the operator below, which returns false
        /// for a null without calling Equals.
        /// </summary>
        public bool Equals(DataList other)
        {
            var equal = other != null && Name == other.Name && Items.Count == other.Items.Count;

            for (var i = 0; equal && i < Items.Count; i++)
                equal = Items[i].Equals(other.Items[i]);

            return equal;
        }

        /// <summary>
        /// Two nulls are equal and a single null is not; otherwise value equality through
        /// Equals(DataList) decides.
        /// </summary>
        public static bool operator ==(DataList obj1, DataList obj2) => ReferenceEquals(obj1, obj2) || (obj1 is { } && obj2 is { } && obj1.Equals(obj2));

        public static bool operator !=(DataList obj1, DataList obj2) => !(obj1 == obj2);

        [OnDeserializing]
        private void OnDeserializing(StreamingContext context) => _isDeserializing = true;

        [OnDeserialized]
        private void OnDeserialized(StreamingContext context) => _isDeserializing = false;

        private void ProofIsChanged(object sender, PropertyChangedEventArgs e)
        {
            // Setters run by the deserializer would otherwise stamp the current time over the
            // ModifiedAt loaded from JSON.
            if (_isDeserializing) return;
            // HashValue, Id and ReferenceId are not listed, so changing them leaves ModifiedAt as
            // it is.
            switch (e.PropertyName)
            {
                case nameof(DeletedAt):
                case nameof(Name):
                    ModifiedAt = DateTimeOffset.Now;
                    break;
            }
        }
    }
}
