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
        private DateTimeOffset Backing_CreatedAt;
        private DateTimeOffset? Backing_DeletedAt;
        private DateTimeOffset Backing_ModifiedAt;
        private Guid Backing_ReferenceId;
        private Guid? Backing_Id;
        private string Backing_Name;
        private string Backing_HashValue;
        private bool Backing_IsDeserializing;

        public DateTimeOffset CreatedAt
        {
            get => Backing_CreatedAt;
            set
            {
                if (DateTimeOffset.Equals(Backing_CreatedAt, value)) return;
                Backing_CreatedAt = value;
                OnPropertyChanged();
            }
        }

        public DateTimeOffset? DeletedAt
        {
            get => Backing_DeletedAt;
            set
            {
                if (Nullable.Equals(Backing_DeletedAt, value)) return;
                Backing_DeletedAt = value;
                OnPropertyChanged();
            }
        }

        public DateTimeOffset ModifiedAt
        {
            get => Backing_ModifiedAt;
            set
            {
                if (DateTimeOffset.Equals(Backing_ModifiedAt, value)) return;
                Backing_ModifiedAt = value;
                OnPropertyChanged();
            }
        }

        public Guid ReferenceId
        {
            get => Backing_ReferenceId;
            set
            {
                if (Backing_ReferenceId == value) return;
                Backing_ReferenceId = value;
                OnPropertyChanged();
            }
        }

        public Guid? Id
        {
            get => Backing_Id;
            set
            {
                if (Nullable.Equals(Backing_Id, value)) return;
                Backing_Id = value;
                OnPropertyChanged();
            }
        }


        public string Name
        {
            get => Backing_Name;
            set
            {
                if (string.Equals(Backing_Name, value)) return;
                Backing_Name = value;
                OnPropertyChanged();
            }
        }

        /// <summary>
        /// Not listed in ProofIsChanged, so changing the hash leaves ModifiedAt as it was.
        /// </summary>
        public string HashValue
        {
            get => Backing_HashValue;
            set
            {
                if (string.Equals(Backing_HashValue, value)) return;
                Backing_HashValue = value;
                OnPropertyChanged();
            }
        }

        [JsonProperty(ItemConverterType = typeof(JsonInterfaceConverter<IValue, Value>))]
        public IList<IValue> Items { get; } = new ObservableCollection<IValue>();

        [JsonIgnore]
        public bool IsDemoList { get; set; }

        [JsonIgnore]
        public bool IsTemplateList { get; set; }

        [JsonIgnore]
        public bool IsChanged { get; set; }

        public DataList()
        {
            // Assigned before the handler is attached, so construction does not bump ModifiedAt,
            // which starts equal to CreatedAt.
            CreatedAt = DateTimeOffset.Now;
            ModifiedAt = CreatedAt;
            PropertyChanged += ProofIsChanged;
            // Json.NET fills this get-only list in place, so items read from JSON also raise
            // CollectionChanged; while deserializing, the stored ModifiedAt is kept.
            if (Items is ObservableCollection<IValue> items)
                items.CollectionChanged += (sender, args) =>
                {
                    var modifiedAt = ModifiedAt;
                    ModificationHelper.CollectionChanged(sender, args, this);
                    if (Backing_IsDeserializing) ModifiedAt = modifiedAt;
                };
        }

        public bool Equals(DataList other)
        {
            // Only Name and the items, compared position by position, take part. Id, HashValue and
            // timestamps are ignored, and [a, b] and [b, a] are unequal.
            var equal = other != null && Name == other.Name && Items.Count == other.Items.Count;

            for (var i = 0; equal && i < Items.Count; i++)
                equal = Items[i].Equals(other.Items[i]);

            return equal;
        }

        public static bool operator ==(DataList obj1, DataList obj2) => ReferenceEquals(obj1, obj2) || (obj1 is { } && obj2 is { } && obj1.Equals(obj2));

        public static bool operator !=(DataList obj1, DataList obj2) => !(obj1 == obj2);

        [OnDeserializing]
        private void OnDeserializing(StreamingContext context) => Backing_IsDeserializing = true;

        [OnDeserialized]
        private void OnDeserialized(StreamingContext context) => Backing_IsDeserializing = false;

        private void ProofIsChanged(object sender, PropertyChangedEventArgs e)
        {
            if (Backing_IsDeserializing) return;
            switch (e.PropertyName)
            {
                // Only DeletedAt or Name bumps ModifiedAt. Id, ReferenceId and HashValue changes
                // do not, and the ModifiedAt assignment passes through here without recursion.
                case nameof(DeletedAt):
                case nameof(Name):
                    ModifiedAt = DateTimeOffset.Now;
                    break;
            }
        }
    }
}
