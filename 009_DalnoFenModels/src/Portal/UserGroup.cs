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
        private DateTimeOffset Backing_CreatedAt;
        private DateTimeOffset? Backing_DeletedAt;
        private DateTimeOffset Backing_ModifiedAt;
        private Guid Backing_ReferenceId;
        private Guid? Backing_Id;
        private string Backing_Description;
        private string Backing_Name;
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

        public string Description
        {
            get => Backing_Description;
            set
            {
                if (string.Equals(Backing_Description, value)) return;
                Backing_Description = value;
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

        [JsonProperty(ItemConverterType = typeof(JsonInterfaceConverter<IDomainUser, DomainUser>))]
        public IList<IDomainUser> Users { get; } = new ObservableCollection<IDomainUser>();

        [JsonProperty(ItemConverterType = typeof(JsonInterfaceConverter<ICApp, IxtaTo>))]
        public IList<ICApp> BriteNex { get; } = new ObservableCollection<ICApp>();

        public UserGroup()
        {
            // Assigned before the handler is attached, so construction never bumps ModifiedAt,
            // which starts equal to CreatedAt.
            CreatedAt = DateTimeOffset.Now;
            ModifiedAt = CreatedAt;
            // Once attached, setters run during JSON deserialization also reach ProofIsChanged,
            // which ignores them while deserializing so the stored ModifiedAt is kept.
            PropertyChanged += ProofIsChanged;
            // Json.NET fills get-only lists in place, so items added while deserializing also
            // raise CollectionChanged; the stored ModifiedAt is kept then too.
            if (Users is ObservableCollection<IDomainUser> users)
                users.CollectionChanged += (sender, args) =>
                {
                    var modifiedAt = ModifiedAt;
                    ModificationHelper.CollectionChanged(sender, args, this);
                    if (Backing_IsDeserializing) ModifiedAt = modifiedAt;
                };
            if (BriteNex is ObservableCollection<ICApp> briteNex)
                briteNex.CollectionChanged += (sender, args) =>
                {
                    var modifiedAt = ModifiedAt;
                    ModificationHelper.CollectionChanged(sender, args, this);
                    if (Backing_IsDeserializing) ModifiedAt = modifiedAt;
                };
        }

        public bool Equals(UserGroup other)
        {
            // Compares Description, Id, Name and both lists position by position. Timestamps and
            // ReferenceId are ignored, and the same items in a different order compare unequal.
            var equal = other != null && Description == other.Description && Id == other.Id && Name == other.Name &&
                        Users.Count == other.Users.Count &&
                        BriteNex.Count == other.BriteNex.Count;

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

        [OnDeserializing]
        private void OnDeserializingMethod(StreamingContext context) => Backing_IsDeserializing = true;

        [OnDeserialized]
        private void OnDeserializedMethod(StreamingContext context) => Backing_IsDeserializing = false;

        private void ProofIsChanged(object sender, PropertyChangedEventArgs e)
        {
            if (Backing_IsDeserializing) return;
            // Only these names bump ModifiedAt. ModifiedAt is not listed, so its own assignment
            // re-enters this handler without looping. Id, ReferenceId and CreatedAt changes leave
            // it untouched.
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
