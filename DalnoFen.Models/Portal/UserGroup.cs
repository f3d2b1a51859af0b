/*
 * Models a named, described group holding a list of domain users and a BriteNex list, with audit
 * timestamps. Setters skip unchanged values and raise notifications. ProofIsChanged refreshes
 * ModifiedAt for DeletedAt, Description and Name, and both observable lists route their changes
 * through ModificationHelper. A flag set by the OnDeserializing callback and cleared by
 * OnDeserialized makes both paths keep the ModifiedAt read from JSON. Equality compares
 * Description, Id, Name and both lists item by item in order.
 */
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.ComponentModel;
using System.Runtime.Serialization;
using DalnoFen.Interfaces.BriteNex;
using DalnoFen.Interfaces.Portal;
using DalnoFen.Models.BriteNex;
using Newtonsoft.Json;

namespace DalnoFen.Models.Portal
{
    public class UserGroup : NotifyBase, IUserGroup
    {
        private DateTimeOffset _createdAt;
        private DateTimeOffset? _deletedAt;
        private DateTimeOffset _modifiedAt;
        private Guid _referenceId;
        private Guid? _id;
        private string _description;
        private string _name;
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

        public string Description
        {
            get => _description;
            set
            {
                if (string.Equals(_description, value)) return;
                _description = value;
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

        /// <summary>
        /// Get-only: the list cannot be replaced, which keeps the CollectionChanged handler
        /// attached in the constructor in effect for the object's lifetime.
        /// </summary>
        [JsonProperty(ItemConverterType = typeof(JsonInterfaceConverter<IDomainUser, DomainUser>))]
        public IList<IDomainUser> Users { get; } = new ObservableCollection<IDomainUser>();

        [JsonProperty(ItemConverterType = typeof(JsonInterfaceConverter<ICApp, IxtaTo>))]
        public IList<ICApp> BriteNex { get; } = new ObservableCollection<ICApp>();

        public UserGroup()
        {
            CreatedAt = DateTimeOffset.Now;
            // Set before ProofIsChanged is attached, so the initial stamps stay equal.
            ModifiedAt = CreatedAt;
            // Once attached, setters run during JSON deserialization also reach ProofIsChanged,
            // which ignores them while deserializing so the stored ModifiedAt is kept.
            PropertyChanged += ProofIsChanged;
            // Json.NET fills get-only lists in place, so items added while deserializing also
            // raise CollectionChanged; the stored ModifiedAt is kept then too.
            if (Users is ObservableCollection<IDomainUser> users)
                users.CollectionChanged += (sender, args) =>
                {
                    // Captured before the helper runs so it can be put back while deserializing.
                    var modifiedAt = ModifiedAt;
                    ModificationHelper.CollectionChanged(sender, args, this);
                    if (_isDeserializing) ModifiedAt = modifiedAt;
                };
            // The BriteNex list gets the same handler as Users, with its own capture and restore
            // of ModifiedAt.
            if (BriteNex is ObservableCollection<ICApp> briteNex)
                briteNex.CollectionChanged += (sender, args) =>
                {
                    var modifiedAt = ModifiedAt;
                    ModificationHelper.CollectionChanged(sender, args, this);
                    if (_isDeserializing) ModifiedAt = modifiedAt;
                };
        }

        /// <summary>
        /// Unlike DataList, Id takes part: two groups with identical names, descriptions and lists
        /// but different Id values are unequal, and two null Ids compare equal. Users and BriteNex
        /// are compared position by position, so the same users in another order make the groups
        /// unequal; timestamps and ReferenceId are ignored.
        /// </summary>
        public bool Equals(UserGroup other)
        {
            var equal = other != null && Description == other.Description && Id == other.Id && Name == other.Name &&
                        Users.Count == other.Users.Count &&
                        BriteNex.Count == other.BriteNex.Count;

            // Each loop stops at the first mismatch because equal is part of its condition. The
            // counts were already checked, so indexing into other stays within range.
            for (var i = 0; equal && i < Users.Count; i++)
                equal = Users[i].Equals(other.Users[i]);
            for (var i = 0; equal && i < BriteNex.Count; i++)
                equal = BriteNex[i].Equals(other.BriteNex[i]);

            return equal;
        }

        /// <summary>
        /// Gives true for two nulls and false when only one side is null.
        /// </summary>
        public static bool operator ==(UserGroup obj1, UserGroup obj2) => ReferenceEquals(obj1, obj2) || (obj1 is { } && obj2 is { } && obj1.Equals(obj2));

        public static bool operator !=(UserGroup obj1, UserGroup obj2) => !(obj1 == obj2);

        /// <summary>
        /// Json.NET calls these around populating the object, so the flag is true while JSON values
        /// and list items are being applied.
        /// </summary>
        [OnDeserializing]
        private void OnDeserializingMethod(StreamingContext context) => _isDeserializing = true;

        [OnDeserialized]
        private void OnDeserializedMethod(StreamingContext context) => _isDeserializing = false;

        /// <summary>
        /// CreatedAt, ReferenceId, Id and ModifiedAt are not listed. Writing ModifiedAt here raises
        /// a notification that falls through the switch, so there is no recursion.
        /// </summary>
        private void ProofIsChanged(object sender, PropertyChangedEventArgs e)
        {
            if (_isDeserializing) return;
            switch (e.PropertyName)
            {
                case nameof(DeletedAt):
                case nameof(Description):
                case nameof(Name):
                    ModifiedAt = DateTimeOffset.Now;
                    break;
            }
        }
    }
}
