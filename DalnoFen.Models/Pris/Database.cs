using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Text;
using DalnoFen.Interfaces;
using DalnoFen.Interfaces.BriteNex;
using DalnoFen.Interfaces.Pris;

namespace DalnoFen.Models.Pris
{
    /// <summary>
    /// Beinhaltet die Verbindungsdaten einer Datenbank.
    /// </summary>
    public class Database : NotifyBase, IDatabase, ISyncable, IParentable, IDataErrorInfo
    {
        #region Fields

        private string connectionString;
        private DateTimeOffset createdAt;
        private DateTimeOffset? deletedAt;
        private Guid? id;
        private DateTimeOffset modifiedAt;
        private Guid referenceId;
        private string type;
        private object parent;
        private string serverName;
        private string databaseName;
        private string userName;
        private string password;
        private string parameter;
        private bool isDatabaseOrganice;

        #endregion Fields

        #region Properties

        /// <summary>
        /// Gets or sets the Connectionstring
        /// </summary>
        public string ConnectionString
        {
            get => this.connectionString;
            set
            {
                if (string.Equals(this.connectionString, value, StringComparison.Ordinal)) { return; }
                this.connectionString = value;
                this.OnPropertyChanged(nameof(ConnectionString));
            }
        }

        /// <summary>
        /// Gets or sets the CreatedAt
        /// </summary>
        public DateTimeOffset CreatedAt
        {
            get => this.createdAt;
            set
            {
                if (DateTimeOffset.Equals(this.createdAt, value)) { return; }
                this.createdAt = value;
                this.OnPropertyChanged(nameof(CreatedAt));
            }
        }

        /// <summary>
        /// Gets or sets the DeletedAt
        /// </summary>
        public DateTimeOffset? DeletedAt
        {
            get => this.deletedAt;
            set
            {
                if (Nullable.Equals(this.deletedAt, value)) { return; }
                this.deletedAt = value;
                this.OnPropertyChanged(nameof(DeletedAt));
            }
        }

        /// <summary>
        /// Gets or sets the Id
        /// </summary>
        public Guid? Id
        {
            get => this.id;
            set
            {
                if (Nullable.Equals(this.id, value)) { return; }
                this.id = value;
                this.OnPropertyChanged(nameof(Id));
            }
        }

        /// <summary>
        /// Gets or sets the ModifiedAt
        /// </summary>
        public DateTimeOffset ModifiedAt
        {
            get => this.modifiedAt;
            set
            {
                if (DateTimeOffset.Equals(this.modifiedAt, value)) { return; }
                this.modifiedAt = value;
                this.OnPropertyChanged(nameof(ModifiedAt));
            }
        }

        /// <summary>
        /// Gets or sets the ReferenceId
        /// </summary>
        public Guid ReferenceId
        {
            get => this.referenceId;
            set
            {
                if (this.referenceId == value) { return; }
                this.referenceId = value;
                this.OnPropertyChanged(nameof(ReferenceId));
            }
        }

        /// <summary>
        /// Gets or sets the Type
        /// </summary>
        public string Type
        {
            get => this.type;
            set
            {
                if (string.Equals(this.type, value, StringComparison.Ordinal)) { return; }
                this.type = value;
                this.OnPropertyChanged(nameof(Type));
            }
        }

        /// <summary>
        /// Gets or sets the Parent
        /// </summary>
        public object Parent
        {
            get => this.parent;
            set
            {
                if (Equals(this.parent, value)) { return; }
                this.parent = value;
                this.OnPropertyChanged(nameof(Parent));
            }
        }

        /// <summary>
        /// Gets or sets the ServerName
        /// </summary>
        public string ServerName
        {
            get => this.serverName;
            set
            {
                if (string.Equals(this.serverName, value, StringComparison.Ordinal)) { return; }
                this.serverName = value;
                // "Item" is the name C# gives the indexer this[string]. Raising it together with
                // "Error" and "IsValid" makes listeners re-read the validation that depends on
                // this value.
                this.OnPropertyChanged("Item");
                this.OnPropertyChanged("Error");
                this.OnPropertyChanged("IsValid");
                this.OnPropertyChanged(nameof(ServerName));
            }
        }

        /// <summary>
        /// Gets or sets the DatabaseName
        /// </summary>
        public string DatabaseName
        {
            get => this.databaseName;
            set
            {
                if (string.Equals(this.databaseName, value, StringComparison.Ordinal)) { return; }
                this.databaseName = value;
                this.OnPropertyChanged("Item");
                this.OnPropertyChanged("Error");
                this.OnPropertyChanged("IsValid");
                this.OnPropertyChanged(nameof(DatabaseName));
            }
        }

        /// <summary>
        /// Gets or sets the AuthenticationMode
        /// </summary>
        public string AuthenticationMode
        {
            // The default here is "Windows-Authentifizierung", set by the field initializer, which
            // runs before the constructor body.
            get => this.authenticationMode;
            set
            {
                if (string.Equals(this.authenticationMode, value, StringComparison.Ordinal)) { return; }
                this.authenticationMode = value;
                // UserName's rule depends on AuthenticationMode, so changing the mode must
                // re-raise the validation notifications even though the mode has no rule of its
                // own.
                this.OnPropertyChanged("Item");
                this.OnPropertyChanged("Error");
                this.OnPropertyChanged("IsValid");
                this.OnPropertyChanged(nameof(AuthenticationMode));
            }
        }

        /// <summary>
        /// Gets or sets the UserName
        /// </summary>
        public string UserName
        {
            get => this.userName;
            set
            {
                if (string.Equals(this.userName, value, StringComparison.Ordinal)) { return; }
                this.userName = value;
                this.OnPropertyChanged("Item");
                this.OnPropertyChanged("Error");
                this.OnPropertyChanged("IsValid");
                this.OnPropertyChanged(nameof(UserName));
            }
        }

        /// <summary>
        /// Gets or sets the Password
        /// </summary>
        public string Password
        {
            get => this.password;
            set
            {
                if (string.Equals(this.password, value, StringComparison.Ordinal)) { return; }
                this.password = value;
                // Password and Parameter are not validated, do not take part in equality and do
                // not bump ModifiedAt.
                this.OnPropertyChanged(nameof(Password));
            }
        }

        /// <summary>
        /// Gets or sets the Parameter
        /// </summary>
        public string Parameter
        {
            get => this.parameter;
            set
            {
                if (string.Equals(this.parameter, value, StringComparison.Ordinal)) { return; }
                this.parameter = value;
                this.OnPropertyChanged(nameof(Parameter));
            }
        }

        /// <summary>
        /// whether the database is an OrganiceDB
        /// </summary>
        public bool IsDatabaseOrganice
        {
            get => this.isDatabaseOrganice;
            set
            {
                if (this.isDatabaseOrganice == value) { return; }
                this.isDatabaseOrganice = value;
                this.OnPropertyChanged(nameof(IsDatabaseOrganice));
            }
        }

        #endregion Properties

        #region Initializations

        /// <summary>
        /// The Authentication Mode.
        /// </summary>
        private string authenticationMode = "Windows-Authentifizierung";

        /// <summary>
        /// Initializes a new instance of the <see cref="Database"/> class.
        /// </summary>
        public Database()
        {
            // CreatedAt and ModifiedAt are set before the handler is attached, so both start
            // identical.
            this.CreatedAt = DateTimeOffset.Now;
            this.ModifiedAt = this.CreatedAt;
            this.PropertyChanged += this.ProofIsChanged;
        }

        #endregion Initializations

        #region Methods

        /// <summary>
        /// Equalizing operationsister. Determines whether the specified object is equal to this one.
        /// </summary>
        /// <param name="other">Other Database object.</param>
        /// <returns>Whether the specified object is equal to this one.</returns>
        public bool Equals(Database other)
        {
            // Only ConnectionString counts, compared ordinally. Two instances with different
            // ServerName values but both with a null ConnectionString compare equal.
            return other != null && this.ConnectionString == other.ConnectionString;
        }

        /// <summary>
        /// Determines whether the specified object is equal to this one.
        /// </summary>
        /// <param name="obj1">First Database object.</param>
        /// <param name="obj2">Second Database object.</param>
        /// <returns>Whether the specified object is equal to this one.</returns>
        public static bool operator ==(Database obj1, Database obj2)
        {
            // Both operands null gives true, and exactly one null gives false.
            return ReferenceEquals(obj1, obj2) || (obj1 is { } && obj2 is { } && obj1.Equals(obj2));
        }

        /// <summary>
        /// Determines whether the specified object is not equal to this one.
        /// </summary>
        /// <param name="obj1">First Database object.</param>
        /// <param name="obj2">Second Database object.</param>
        /// <returns>Whether the specified object is not equal to this one.</returns>
        public static bool operator !=(Database obj1, Database obj2)
        {
            return !(obj1 == obj2);
        }

        /// <summary>
        /// Proofs the is changed.
        /// </summary>
        /// <param name="sender">The sender.</param>
        /// <param name="e">The <see cref="PropertyChangedEventArgs"/> instance containing the event data.</param>
        private void ProofIsChanged(object sender, PropertyChangedEventArgs e)
        {
            // Only these three properties bump ModifiedAt. ServerName, DatabaseName, UserName,
            // Password, Parameter and AuthenticationMode leave it unchanged, and this class has no
            // IsChanged flag.
            switch (e.PropertyName)
            {
                case nameof(ConnectionString):
                case nameof(DeletedAt):
                case nameof(Type):
                    this.ModifiedAt = DateTimeOffset.Now;
                    break;

                default:
                    break;
            }
        }

        #endregion Methods

        #region DataError

        /// <summary>
        /// validation error handling
        /// </summary>
        /// <param name="property">the error property name</param>
        /// <returns>
        /// The error message for the property. The default is an empty string ("").
        /// </returns>
        public string this[string property]
        {
            get
            {
                // This is the IDataErrorInfo lookup; an empty string means the property has no
                // error.
                return this.GetValidationError(property);
            }
        }

        /// <summary>
        /// validate properties
        /// </summary>
        /// <param name="propertyName">the error property name</param>
        /// <returns> a string with all concated error messages </returns>
        private string GetValidationError(string propertyName)
        {
            StringBuilder Errors = new StringBuilder();

            // Null or unknown property names reach default and yield an empty string.
            switch (propertyName)
            {
                case nameof(this.ServerName):
                    if (string.IsNullOrEmpty(this.ServerName))
                    {
                        // AppendLine adds a line terminator, so messages end with a newline.
                        // Callers should test for emptiness rather than exact text.
                        Errors.AppendLine("Der Servername darf nicht leer sein.");

                        break;
                    }

                    break;

                case nameof(this.DatabaseName):
                    if (string.IsNullOrEmpty(this.DatabaseName))
                    {
                        Errors.AppendLine("Der Datenbankname darf nicht leer sein.");

                        break;
                    }

                    break;

                case nameof(this.UserName):
                    // The mode test is exact and case-sensitive. In any other mode, including the
                    // default Windows mode, an empty user name is allowed.
                    if (this.AuthenticationMode == "SQL Server-Authentifizierung" && string.IsNullOrEmpty(this.UserName))
                    {
                        Errors.AppendLine("Der Benutzername darf nicht leer sein. IDataError");
                    }

                    break;
                default:
                    break;
            }

            return Errors.ToString();
        }

        /// <summary>
        /// Model validation message
        /// </summary>
        public string Error
        {
            get
            {
                return this[null];
            }
        }

        /// <summary>
        /// contains all properties that need to be validated
        /// </summary>
        private readonly string[] ValidatedProperties =
        {
            nameof(ServerName),
            nameof(DatabaseName),
            nameof(UserName)
        };

        /// <summary>
        /// checks if the database object is valid
        /// </summary>
        public bool IsValid
        {
            get
            {
                // The three names are validated again on every read. The object is valid only if
                // each one produces an empty message.
                foreach (string property in ValidatedProperties)
                {
                    if (!string.IsNullOrEmpty(this.GetValidationError(property)))
                        return false;
                }

                return true;
            }
        }

        #endregion DataError
    }
}
