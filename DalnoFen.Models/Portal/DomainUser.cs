/*
 * Models a portal user account whose settable properties notify listeners when they change and
 * keep a modification timestamp current. Every constructor stamps CreatedAt and ModifiedAt, then
 * subscribes ProofIsChanged to the object's own PropertyChanged event, so a change to any account
 * or contact property moves ModifiedAt forward. The credential constructors go through
 * SaveCredentials, which stores username and password and splits the username at '@' into UserId
 * and Domain, throwing UnauthorizedAccessException on blank or malformed input. Equality compares
 * content fields rather than identity or timestamps.
 */
using System;
using System.Collections.Generic;
using DalnoFen.Interfaces.Portal;
using Newtonsoft.Json;

namespace DalnoFen.Models.Portal
{
    public class DomainUser : NotifyBase, IDomainUser
    {
        #region Private Members

        private DateTimeOffset m_CreatedAt;
        private DateTimeOffset? m_DeletedAt;
        private DateTimeOffset m_ModifiedAt;
        private Guid m_ReferenceId;
        private Guid? m_Id;
        private IAddress m_Address;
        private bool m_Agb;
        private string m_Company;
        private string m_Domain;
        private string m_Email;
        private string m_Firstname;
        private string m_IpAddress;
        private string m_Name;
        private string m_Password;
        private string m_Phone;
        private string m_UserId;
        private string m_Username;
        private string m_UstId;
        /// <summary>
        /// Starts as an empty list, so a new user never has a null BriteNex; adding to the list
        /// raises nothing, only assigning a different list instance through the setter does.
        /// </summary>
        private IList<Guid> m_BriteNex = new List<Guid>();
        private string m_CustomInformation;

        #endregion

        #region Public Properties

        public DateTimeOffset CreatedAt
        {
            get { return m_CreatedAt; }
            set
            {
                if (m_CreatedAt == value) return;
                m_CreatedAt = value;
                OnPropertyChanged();
            }
        }

        public DateTimeOffset? DeletedAt
        {
            get { return m_DeletedAt; }
            set
            {
                if (Nullable.Equals(m_DeletedAt, value)) return;
                m_DeletedAt = value;
                OnPropertyChanged();
            }
        }

        public DateTimeOffset ModifiedAt
        {
            get { return m_ModifiedAt; }
            set
            {
                if (m_ModifiedAt == value) return;
                m_ModifiedAt = value;
                OnPropertyChanged();
            }
        }

        public Guid ReferenceId
        {
            get { return m_ReferenceId; }
            set
            {
                if (m_ReferenceId == value) return;
                m_ReferenceId = value;
                OnPropertyChanged();
            }
        }

        public Guid? Id
        {
            get { return m_Id; }
            set
            {
                if (Nullable.Equals(m_Id, value)) return;
                m_Id = value;
                OnPropertyChanged();
            }
        }

        /// <summary>
        /// Address is typed as an interface, which Json.NET cannot instantiate on its own; the
        /// attribute hands it to a converter parameterised with the concrete Address type.
        /// </summary>
        [JsonProperty]
        [JsonConverter(typeof(JsonInterfaceConverter<IAddress, Address>))]
        public IAddress Address
        {
            get { return m_Address; }
            set
            {
                if (Equals(m_Address, value)) return;
                m_Address = value;
                OnPropertyChanged();
            }
        }

        public bool Agb
        {
            get { return m_Agb; }
            set
            {
                if (m_Agb == value) return;
                m_Agb = value;
                OnPropertyChanged();
            }
        }

        public string Company
        {
            get { return m_Company; }
            set
            {
                if (string.Equals(m_Company, value, StringComparison.Ordinal)) return;
                m_Company = value;
                OnPropertyChanged();
            }
        }

        public string Domain 
        {
            get { return m_Domain; }
            set
            {
                if (string.Equals(m_Domain, value, StringComparison.Ordinal)) return;
                m_Domain = value;
                OnPropertyChanged(); 
            }
        }

        public string Email
        {
            get { return m_Email; }
            set
            {
                if (string.Equals(m_Email, value, StringComparison.Ordinal)) return;
                m_Email = value;
                OnPropertyChanged();
            }
        }

        public string Firstname
        {
            get { return m_Firstname; }
            set
            {
                if (m_Firstname == value) return;
                m_Firstname = value;
                OnPropertyChanged();
                // UsernameLabel has no backing field and is computed from Firstname and Name, so
                // its name is raised here to tell bound listeners the combined label changed too.
                OnPropertyChanged("UsernameLabel");
            }
        }

        public string IpAddress
        {
            get { return m_IpAddress; }
            set
            {
                if (string.Equals(m_IpAddress, value, StringComparison.Ordinal)) return;
                m_IpAddress = value;
                OnPropertyChanged();
            }
        }

        public string Name
        {
            get { return m_Name; }
            set
            {
                if (m_Name == value) return;
                m_Name = value;
                OnPropertyChanged();
                OnPropertyChanged("UsernameLabel");
            }
        }

        public string Password
        {
            get { return m_Password; }
            // The setter is private, so a password can only be set through SaveCredentials
            // together with the username check.
            private set
            {
                if (string.Equals(m_Password, value, StringComparison.Ordinal)) return;
                m_Password = value;
                OnPropertyChanged();
            }
        }

        public string Phone
        {
            get { return m_Phone; }
            set
            {
                if (string.Equals(m_Phone, value, StringComparison.Ordinal)) return;
                m_Phone = value;
                OnPropertyChanged();
            }
        }

        public string UserId
        {
            get { return m_UserId; }
            set
            {
                if (string.Equals(m_UserId, value, StringComparison.Ordinal)) return;
                m_UserId = value;
                OnPropertyChanged();
            }
        }

        public string Username
        {
            get { return m_Username; }
            set
            {
                if (string.Equals(m_Username, value, StringComparison.Ordinal)) return;
                m_Username = value;
                OnPropertyChanged();
            }
        }

        public string UsernameLabel
        {
            get
            {
                // Example: Firstname "X" and Name "Y" give "X Y"; only Firstname "X" gives "X "
                // with a trailing space; only Name "Y" gives "Y"; both null or blank give "".
                var usernameLabel = "";

                if (string.IsNullOrWhiteSpace(Firstname) && string.IsNullOrWhiteSpace(Name)) return usernameLabel;

                if (!string.IsNullOrWhiteSpace(Firstname))
                {
                    usernameLabel += $"{Firstname} ";
                }

                if (!string.IsNullOrWhiteSpace(Name))
                {
                    usernameLabel += $"{Name}";
                }
                return usernameLabel;
            }
        }

        public string UstId
        {
            get { return m_UstId; }
            set
            {
                if (string.Equals(m_UstId, value, StringComparison.Ordinal)) return;
                m_UstId = value;
                OnPropertyChanged();
            }
        }

        [JsonProperty]
        public IList<Guid> BriteNex
        {
            get { return m_BriteNex; }
            set
            {
                if (Equals(m_BriteNex, value)) return;
                m_BriteNex = value;
                OnPropertyChanged();
            }
        }

        public string CustomInformation
        {
            get { return m_CustomInformation; }
            set
            {
                if (string.Equals(m_CustomInformation, value, StringComparison.Ordinal)) return;
                m_CustomInformation = value;
                OnPropertyChanged();
            }
        }

        #endregion

        #region Construktor

        public DomainUser()
        {
            // ModifiedAt starts equal to CreatedAt; the handler is attached only afterwards, and
            // neither timestamp is in its list, so these assignments never trigger it.
            CreatedAt = DateTimeOffset.Now;
            ModifiedAt = CreatedAt;
            PropertyChanged += ProofIsChanged;
        }

        public DomainUser(string userName, string pw)
            : this()
        {
            // The chained this() runs first, so timestamps and the ModifiedAt handler are already
            // in place when the credentials are stored.
            SaveCredentials(userName, pw);
        }

        public DomainUser(int id, string domainName, string pw)
            : this()
        {
            // Example: id 42 and domainName "d" give "42@d", which SetAuthenticationData splits
            // back into UserId "42" and Domain "d"; a domainName containing '@' yields three parts
            // and throws.
            var userName = id + "@" + domainName;
            SaveCredentials(userName, pw);
        }

        #endregion

        #region Public Methods

        public void SaveCredentials(string userName, string password)
        {
            // A null, empty or whitespace-only value for either argument throws without touching
            // any property.
            if (!string.IsNullOrWhiteSpace(userName) && !string.IsNullOrWhiteSpace(password))
            {
                // These are stored before the '@' check in SetAuthenticationData, so an exception
                // from that check leaves the new Username and Password in place.
                Username = userName;
                Password = password;
                SetAuthenticationData();
            }
            else
            {
                throw new UnauthorizedAccessException("Username oder Passwort sind nicht korrekt.");
            }
        }

        /// <summary>
        /// Builds "Firstname Name", a line break, space padding, then "(Username)"; a null
        /// Firstname or Name contributes nothing to the concatenation.
        /// </summary>
        public override string ToString()
        {
            var label = "";
            label += Firstname + " ";
            label += Name + Environment.NewLine;
            // The bound is recomputed from the growing label on each pass, so it rises by one for
            // every two spaces added; a 20-character label with a 4-character Username gets 11
            // spaces, and a negative bound adds none.
            for (var i = 0; i < (label.Length - Username.Length) / 2-2; i++)
			    {
                    label += " ";
                }
            label += "(" + Username + ")";
            return label;
        }
        #endregion

        #region Private Methods

        /// <summary>
        /// Only the listed content properties move ModifiedAt; Id, ReferenceId, CreatedAt,
        /// ModifiedAt and BriteNex are absent, so the PropertyChanged raised by setting ModifiedAt
        /// here falls through the switch instead of recursing.
        /// </summary>
        private void ProofIsChanged(object sender, System.ComponentModel.PropertyChangedEventArgs e)
        {
            switch (e.PropertyName)
            {
                case nameof(Address):
                case nameof(Agb):
                case nameof(Company):
                case nameof(DeletedAt):
                case nameof(Domain):
                case nameof(Email):
                case nameof(Firstname):
                case nameof(IpAddress):
                case nameof(Name):
                case nameof(Password):
                case nameof(Phone):
                case nameof(UserId):
                case nameof(Username):
                case nameof(UsernameLabel):
                case nameof(CustomInformation):
                case nameof(UstId):
                    // A Firstname or Name change raises two names, UsernameLabel among them, so
                    // ModifiedAt is set twice and keeps the later clock reading.
                    ModifiedAt = DateTimeOffset.Now;
                    break;
            }
        }

        private void SetAuthenticationData()
        {
            // Exactly one '@' is required: "42@d" gives two parts, while "42" gives one and
            // "a@b@c" gives three, both of which throw; "@d" still passes with an empty UserId.
            var data = Username.Split('@');
            if (data.Length == 2)
            {
                UserId = data[0];
                Domain = data[1];
            }
            else
                throw new UnauthorizedAccessException("Username oder Passwort sind nicht korrekt.");
        }

        /// <summary>
        /// Compares account and contact content only. Id, ReferenceId, the timestamps, DeletedAt
        /// and BriteNex are ignored. Strings are compared with ==, which is ordinal.
        /// </summary>
        public bool Equals(DomainUser other)
        {
            return other != null &&
                   Equals(Address, other.Address) &&
                   Agb == other.Agb &&
                   Company == other.Company &&
                   Domain == other.Domain &&
                   Email == other.Email &&
                   Firstname == other.Firstname &&
                   IpAddress == other.IpAddress &&
                   Name == other.Name &&
                   Password == other.Password &&
                   Phone == other.Phone &&
                   UserId == other.UserId &&
                   Username == other.Username &&
                   UsernameLabel == other.UsernameLabel &&
                   CustomInformation == other.CustomInformation &&
                   UstId == other.UstId;
        }

        public static bool operator ==(DomainUser obj1, DomainUser obj2)
        {
            // ReferenceEquals returns true for two nulls or the same instance; `is { }` is a
            // non-null pattern, so a single null yields false before the content comparison in
            // Equals(DomainUser) runs.
            return ReferenceEquals(obj1, obj2) || (obj1 is { } && obj2 is { } && obj1.Equals(obj2));
        }

        public static bool operator !=(DomainUser obj1, DomainUser obj2)
        {
            // Defined as the negation of == so the two operators can never disagree.
            return !(obj1 == obj2);
        }
        #endregion
    }
}
