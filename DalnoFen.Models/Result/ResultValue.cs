namespace DalnoFen.Models.Result
{
    using System;
    using System.Collections.Generic;
    using DalnoFen.Interfaces;
    using DalnoFen.Interfaces.BriteNex;
    using DalnoFen.Interfaces.Results;
    using DalnoFen.Models.Tasks;
    using DalnoFen.Types;
    using Newtonsoft.Json;

    /// <summary>
    /// Beinhaltet und verwaltet Ergebnisse.
    /// </summary>
    public class ResultValue : NotifyBase, IResultValue, ISyncable, ICustomData
    {
        #region Fields

        private string content;
        private DateTimeOffset createdAt;
        private ResultDataTypeEnum dataType;
        private DateTimeOffset? deletedAt;
        private string fileFormat;
        private Guid formControlId;
        private Guid formControlReferenceId;
        private Guid? id;
        private bool isChanged;
        private bool isDeleted;
        private DateTimeOffset modifiedAt;
        private Guid? pathOfRessourceFile;
        private Guid referenceId;
        private DateTimeOffset? syncedAt;
        private DateTimeOffset timeStamp;
        private IFormControl parent;
        private IInputControl relation;
        private string customData;
        private bool isSelected;
        private int itemIndex;
        private bool defaultValue;
        private string calculationTarget;

        #endregion Fields

        #region public Properties

        /// <summary>
        /// The Content
        /// </summary>
        public string Content
        {
            get => this.content;
            set
            {
                // The early return means assigning an equal value neither raises PropertyChanged
                // nor marks the result as changed. The comparison is ordinal, so a change in
                // letter case counts as a change.
                if (string.Equals(this.content, value, StringComparison.Ordinal)) { return; }
                this.content = value;
                this.IsChanged = true;
                this.OnPropertyChanged(nameof(Content));
            }
        }

        /// <summary>
        /// The CreatedAt
        /// </summary>
        public DateTimeOffset CreatedAt
        {
            get => this.createdAt;
            set
            {
                // DateTimeOffset.Equals compares instants, so 12:00 +02:00 and 10:00 +00:00 count
                // as equal and the stored offset is kept.
                if (DateTimeOffset.Equals(this.createdAt, value)) { return; }
                this.createdAt = value;
                this.IsChanged = true;
                this.OnPropertyChanged(nameof(CreatedAt));
            }
        }

        /// <summary>
        /// The Datatype
        /// </summary>
        public ResultDataTypeEnum DataType
        {
            get => this.dataType;
            set
            {
                if (this.dataType == value) { return; }
                this.dataType = value;
                this.IsChanged = true;
                this.OnPropertyChanged(nameof(this.DataType));
            }
        }

        /// <summary>
        /// The DeletedAt
        /// </summary>
        public DateTimeOffset? DeletedAt
        {
            get => this.deletedAt;
            set
            {
                if (Nullable.Equals(this.deletedAt, value)) { return; }
                this.deletedAt = value;
                this.IsChanged = true;
                this.OnPropertyChanged(nameof(DeletedAt));
            }
        }

        /// <summary>
        /// The FileFormat
        /// </summary>
        public string FileFormat
        {
            get => this.fileFormat;
            set
            {
                if (string.Equals(this.fileFormat, value, StringComparison.Ordinal)) { return; }
                this.fileFormat = value;
                this.IsChanged = true;
                this.OnPropertyChanged(nameof(FileFormat));
            }
        }

        /// <summary>
        /// The FormControlId
        /// </summary>
        public Guid FormControlId
        {
            get => this.formControlId;
            set
            {
                if (this.formControlId == value) { return; }
                this.formControlId = value;
                this.IsChanged = true;
                this.OnPropertyChanged(nameof(FormControlId));
            }
        }

        /// <summary>
        /// The FormControlReferenceId
        /// </summary>
        public Guid FormControlReferenceId
        {
            get => this.formControlReferenceId;
            set
            {
                if (this.formControlReferenceId == value) { return; }
                this.formControlReferenceId = value;
                this.IsChanged = true;
                this.OnPropertyChanged(nameof(FormControlReferenceId));
            }
        }

        /// <summary>
        /// The Id
        /// </summary>
        public Guid? Id
        {
            get => this.id;
            set
            {
                if (Nullable.Equals(this.id, value)) { return; }
                this.id = value;
                this.IsChanged = true;
                this.OnPropertyChanged(nameof(Id));
            }
        }

        /// <summary>
        /// The IsChanged
        /// </summary>
        public bool IsChanged
        {
            get => this.isChanged;
            set
            {
                // This is the only setter that does not set IsChanged true. Nothing in this class
                // resets it to false, so clearing it is up to the caller.
                if (this.isChanged == value) { return; }
                this.isChanged = value;
                this.OnPropertyChanged(nameof(IsChanged));
            }
        }

        /// <summary>
        /// The IsDeleted
        /// </summary>
        [JsonIgnore]
        public bool IsDeleted
        {
            // IsDeleted is not serialized; only DeletedAt is written to JSON.
            get => this.isDeleted;
            set
            {
                if (this.isDeleted == value) { return; }
                this.isDeleted = value;
                this.IsChanged = true;
                this.OnPropertyChanged(nameof(IsDeleted));
            }
        }

        /// <summary>
        /// The ModifiedAt
        /// </summary>
        public DateTimeOffset ModifiedAt
        {
            get => this.modifiedAt;
            set
            {
                if (DateTimeOffset.Equals(this.modifiedAt, value)) { return; }
                this.modifiedAt = value;
                this.IsChanged = true;
                this.OnPropertyChanged(nameof(this.ModifiedAt));
            }
        }

        /// <summary>
        /// Path of a Resourcefile in the SignServerFileSystem
        /// </summary>
        [JsonIgnore]
        public Guid? PathOfRessourceFile
        {
            get => this.pathOfRessourceFile;
            set
            {
                if (Nullable.Equals(this.pathOfRessourceFile, value)) { return; }
                this.pathOfRessourceFile = value;
                this.IsChanged = true;
                this.OnPropertyChanged(nameof(this.PathOfRessourceFile));
            }
        }

        /// <summary>
        /// The ReferenceId
        /// </summary>
        public Guid ReferenceId
        {
            get => this.referenceId;
            set
            {
                if (this.referenceId == value) { return; }
                this.referenceId = value;
                this.IsChanged = true;
                this.OnPropertyChanged(nameof(ReferenceId));
            }
        }

        /// <summary>
        /// The SyncedAt
        /// </summary>
        public DateTimeOffset? SyncedAt
        {
            get => this.syncedAt;
            set
            {
                if (Nullable.Equals(this.syncedAt, value)) { return; }
                this.syncedAt = value;
                this.IsChanged = true;
                this.OnPropertyChanged(nameof(SyncedAt));
            }
        }

        /// <summary>
        /// The TimeStamp
        /// </summary>
        public DateTimeOffset TimeStamp
        {
            get => this.timeStamp;
            set
            {
                if (DateTimeOffset.Equals(this.timeStamp, value)) { return; }
                this.timeStamp = value;
                this.IsChanged = true;
                this.OnPropertyChanged(nameof(this.TimeStamp));
            }
        }

        /// <summary>
        /// The Parent
        /// </summary>
        [JsonIgnore]
        public IFormControl Parent
        {
            get => this.parent;
            set
            {
                // object.Equals uses an overridden Equals on the control if there is one,
                // otherwise it compares references.
                if (object.Equals(this.parent, value)) { return; }
                this.parent = value;
                this.IsChanged = true;
                this.OnPropertyChanged(nameof(Parent));
            }
        }

        /// <summary>
        /// The Relation
        /// </summary>
        [JsonIgnore]
        public IInputControl Relation
        {
            get => this.relation;
            set
            {
                if (object.Equals(this.relation, value)) { return; }
                this.relation = value;
                this.IsChanged = true;
                this.OnPropertyChanged(nameof(Relation));
            }
        }

        /// <inheritdoc/>
        public string CustomData
        {
            get => customData;
            set
            {
                if (string.Equals(this.customData, value, StringComparison.Ordinal)) { return; }

                this.customData = value;
                this.IsChanged = true;
                this.OnPropertyChanged(nameof(CustomData));
            }
        }

        /// <summary>
        /// Returns bool wether element is selected or not
        /// </summary>
        [JsonIgnore]
        public bool IsSelected
        {
            get => this.isSelected;
            set
            {
                // Selecting marks the result as changed, but IsSelected is not in ProofIsChanged's
                // list, so ModifiedAt stays.
                if (this.isSelected == value) { return; }
                this.isSelected = value;
                this.IsChanged = true;
                this.OnPropertyChanged(nameof(IsSelected));
            }
        }

        [JsonProperty(ItemConverterType = typeof(JsonInterfaceConverter<IInputControl, InputControl>))]
        public IList<IInputControl> InputFields { get; } = new System.Collections.ObjectModel.ObservableCollection<IInputControl>();

        public int ItemIndex { get => this.itemIndex; set => this.SetProperty(ref this.itemIndex, value); }

        public bool DefaultValue { get => this.defaultValue; set => this.SetProperty(ref this.defaultValue, value); }

        public string CalculationTarget { get => this.calculationTarget; set => this.SetProperty(ref this.calculationTarget, value); }

        #endregion public Properties

        #region Construktors

        /// <summary>
        /// Initializes a new instance of the <see cref="ResultValue"/> class.
        /// </summary>
        public ResultValue()
        {
            // CreatedAt is set before ProofIsChanged is attached, so construction does not run the
            // handler. The CreatedAt setter still sets IsChanged, so every new instance starts
            // with IsChanged true.
            this.CreatedAt = DateTimeOffset.Now;
            // ModifiedAt starts equal to CreatedAt.
            this.ModifiedAt = this.CreatedAt;
            this.PropertyChanged += ProofIsChanged;
        }

        /// <summary>
        /// Initializes a new instance of the <see cref="ResultValue"/> class.
        /// copy constructor
        /// </summary>
        /// <param name="val">The val.</param>
        public ResultValue(DalnoFen.Interfaces.Results.IResultValue val)
            : this()
        {
            // This runs after this(), so the handler is already attached and each copied value
            // that differs from its default also bumps ModifiedAt. Id, ReferenceId, SyncedAt,
            // DeletedAt, TimeStamp, Parent and Relation are not copied, and the copy keeps its own
            // new CreatedAt. val must not be null.
            this.Content = val.Content;
            this.DataType = val.DataType;
            this.FileFormat = val.FileFormat;
            this.FormControlId = val.FormControlId;
            this.FormControlReferenceId = val.FormControlReferenceId;
            this.IsDeleted = val.IsDeleted;
            this.PathOfRessourceFile = val.PathOfRessourceFile;
            // val must also implement ICustomData, otherwise this cast throws
            // InvalidCastException.
            this.CustomData = ((DalnoFen.Interfaces.ICustomData)val).CustomData;
        }

        #endregion Construktors

        #region Methods

        /// <summary>
        /// Determines whether this instance is equal to another <see cref="ResultValue"/>.
        /// Equality solemnly depends on the value of <see cref="Content"/>, <see cref="CustomData"/> and <see cref="PathOfRessourceFile"/>.
        /// </summary>
        /// <param name="other">The other.</param>
        /// <returns>
        ///   <c>true</c> if the content values are equal, otherwise <c>false</c>.
        /// </returns>
        public bool Equals(ResultValue other)
        {
            // Id, DataType, FileFormat and FormControlId are ignored, so results of different
            // controls with the same content compare equal. The string comparisons are ordinal,
            // and two null values count as equal. "other != null" goes through the overloaded
            // operator, which checks for null before calling Equals, so it does
            // not recurse.
            return other != null
                   && this.Content == other.Content
                   && this.CustomData == other.CustomData
                   && this.PathOfRessourceFile == other.PathOfRessourceFile;
        }

        /// <summary>
        /// Tests if the left result equals the right one
        /// </summary>
        /// <param name="obj1">first result to test</param>
        /// <param name="obj2">second result to test</param>
        /// <returns>true if they are equal
        /// </returns>
        public static bool operator ==(ResultValue obj1, ResultValue obj2)
        {
            // Both operands null gives true, and exactly one null gives false.
            return ReferenceEquals(obj1, obj2) || (obj1 is { } && obj2 is { } && obj1.Equals(obj2));
        }

        /// <summary>
        /// inequality comparer tests if the left result not equals the right one.
        /// </summary>
        /// <param name="obj1">first result</param>
        /// <param name="obj2">second result</param>
        /// <returns>true if they are not equal</returns>
        public static bool operator !=(ResultValue obj1, ResultValue obj2)
        {
            return !(obj1 == obj2);
        }

        /// <summary>
        /// Markiert den ResultValue als geändert und aktualisiert den Änderungszeitpunkt, wenn sich eine relevante Eigenschaft ändert.
        /// </summary>
        /// <param name="sender">sender Object</param>
        /// <param name="e">Event Arguments for the changed property</param>
        private void ProofIsChanged(object sender, System.ComponentModel.PropertyChangedEventArgs e)
        {
            // Only these content properties bump ModifiedAt. Ids, sync times, CreatedAt, Parent,
            // Relation and IsSelected set IsChanged through their setters but leave ModifiedAt as
            // it was.
            switch (e.PropertyName)
            {
                case nameof(Content):
                case nameof(DataType):
                case nameof(DeletedAt):
                case nameof(FileFormat):
                case nameof(IsDeleted):
                case nameof(PathOfRessourceFile):
                case nameof(TimeStamp):
                case nameof(CustomData):
                    this.IsChanged = true;
                    // ModifiedAt is not in the list above, so its own PropertyChanged falls to
                    // default and does not loop back here.
                    this.ModifiedAt = DateTimeOffset.Now;
                    break;

                default:
                    break;
            }
        }

        /// <summary>
        /// Gets the waypoint.
        /// </summary>
        /// <returns>The WayPoint.</returns>
        public Waypoint GetAsWaypoint()
        {
            // Null, empty or whitespace-only content returns null without attempting
            // deserialization.
            if (string.IsNullOrWhiteSpace(this.Content))
            {
                return null;
            }

            // Malformed JSON throws from JsonConvert here, and nothing is caught, unlike
            // GetAsByteArray. Content "null" yields null.
            return this.GetAsType<Waypoint>();
        }

        /// <summary>
        /// Gets the signature image.
        /// </summary>
        /// <returns>The Signature Image</returns>
        public SignatureImage GetAsSignatureImage()
        {
            if (string.IsNullOrWhiteSpace(this.Content))
            {
                return null;
            }

            return this.GetAsType<SignatureImage>();
        }

        /// <summary>
        /// Gets the loaded image.
        /// </summary>
        /// <returns>The Loaded Image</returns>
        public byte[] GetAsByteArray()
        {
            if (string.IsNullOrWhiteSpace(this.Content))
            {
                return null;
            }

            try
            {
                // Content must be Base64; for example "AQID" gives the bytes {1, 2, 3}.
                byte[] loadedImage = Convert.FromBase64String(this.Content);

                return loadedImage;
            }
            catch (Exception)
            {
            }

            // This is reached when decoding throws, so null means either no content or content
            // that is not valid Base64.
            return null;
        }

        /// <summary>
        /// The as type.
        /// </summary>
        /// <typeparam name="T">type.</typeparam>
        /// <returns>The deserialized content.</returns>
        private T GetAsType<T>()
        {
            object obj = JsonConvert.DeserializeObject(this.Content, typeof(T));
            // When the JSON is the literal null, obj is null and the cast returns null for
            // reference types.
            return (T)obj;
        }

        #endregion Methods
    }
}
