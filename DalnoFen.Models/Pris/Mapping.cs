/*
 * Holds one mapping definition and tracks changes to it. Most setters skip an unchanged value;
 * otherwise they store it, mark IsChanged and raise PropertyChanged. The instance listens to its
 * own notifications in ProofIsChanged, so edits to the main definition fields restamp ModifiedAt,
 * and that ModifiedAt change in turn re-raises IsValidated. Child objects and the five observable
 * collections report their changes to ModificationHelper, with this mapping passed as the owner.
 * The definition moves in and out as JSON through MappingJson, while the database settings go
 * separately through MappingSettingsBase64. IsValidated recomputes validity from the database,
 * tables, map items and task mapping only while IsValidatedEnabled is set.
 */
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.ComponentModel;
using System.Linq;
using System.Runtime.CompilerServices;
using DalnoFen.Interfaces.BriteNex;
using DalnoFen.Interfaces.Pris;
using DalnoFen.Types;
using Newtonsoft.Json;

namespace DalnoFen.Models.Pris
{
    public class Mapping : NotifyBase, IMapping
    {
        #region Class Properties

        /// <summary>
        /// CreatedAt, DeletedAt, ModifiedAt, Id, ReferenceId and ServerTimeStamp mark IsChanged
        /// when set, but only DeletedAt and ModifiedAt are handled in ProofIsChanged, so the others
        /// never restamp ModifiedAt.
        /// </summary>
        private DateTimeOffset _createdAt;
        private DateTimeOffset? _deletedAt;
        private DateTimeOffset _modifiedAt;
        private Guid? _id;
        private Guid _appId;
        private string _appName;
        private string _appVersion;
        private IDatabase _database;
        private bool _isChanged;
        private bool _isTaskMapping;
        private MappingTypes _mappingType;
        private string _name;
        private Guid _referenceId;
        private ITaskMapping _taskMapping;
        private IDataListMapping _dataListMapping;
        private string _xmlVersion;
        private DateTimeOffset? _serverTimeStamp;
        /// <summary>
        /// Cached validity. The IsValidated getter overwrites it only when IsValidatedEnabled is
        /// set and MappingType is Result, Task or WorkflowAndCaseExport; in every other case the
        /// last stored value is returned.
        /// </summary>
        private bool _isvalidated;
        private CreationTypes _creationType;
        /// <summary>
        /// New mappings start enabled, and Equals compares this flag.
        /// </summary>
        private bool _isEnabled = true;
        private bool _historicalResults;
        private bool _filterActive;
        private MappingCondition _mappingCondition;

        public DateTimeOffset CreatedAt
        {
            get => _createdAt;
            set
            {
                if (_createdAt.Equals(value))
                    return;
                _createdAt = value;
                IsChanged = true;
                OnPropertyChanged();
            }
        }


        public DateTimeOffset? DeletedAt
        {
            get => _deletedAt;
            set
            {
                if (_deletedAt.Equals(value))
                    return;
                _deletedAt = value;
                IsChanged = true;
                OnPropertyChanged();
            }
        }



        public DateTimeOffset ModifiedAt
        {
            get => _modifiedAt;
            set
            {
                if (_modifiedAt.Equals(value))
                    return;
                _modifiedAt = value;
                IsChanged = true;
                OnPropertyChanged();
            }
        }



        /// <summary>
        /// Neither Id nor ReferenceId takes part in Equals, so two mappings that differ only in
        /// these compare equal.
        /// </summary>
        public Guid? Id
        {
            get => _id;
            set
            {
                if (_id.Equals(value))
                    return;
                _id = value;
                IsChanged = true;
                OnPropertyChanged();
            }
        }

        public Guid AppId
        {
            get => _appId;
            set
            {
                if (_appId.Equals(value))
                    return;
                _appId = value;
                IsChanged = true;
                OnPropertyChanged();
            }
        }

        public string AppName
        {
            get => _appName;
            set
            {
                if (string.Equals(_appName, value, StringComparison.Ordinal))
                    return;
                _appName = value;
                IsChanged = true;
                OnPropertyChanged();
            }
        }

        public string AppVersion
        {
            get => _appVersion;
            set
            {
                if (string.Equals(_appVersion, value, StringComparison.Ordinal))
                    return;
                _appVersion = value;
                IsChanged = true;
                OnPropertyChanged();
            }
        }

        /// <summary>
        /// Deserialized through the concrete Database type. The setter also raises IsValidated,
        /// because validity reads Database.IsValid; ProofIsChanged then subscribes to the new
        /// instance's own notifications.
        /// </summary>
        [JsonConverter(typeof(JsonInterfaceConverter<IDatabase, Database>))]
        [JsonProperty]
        public IDatabase Database
        {
            get => _database;
            set
            {
                if (Equals(_database, value))
                    return;
                _database = value;
                IsChanged = true;
                OnPropertyChanged(nameof(IsValidated));
                OnPropertyChanged();
            }
        }

        /// <summary>
        /// Raises only its own notification and marks nothing else, so setting it back to false is
        /// not undone by this setter itself.
        /// </summary>
        public bool IsChanged
        {
            get => _isChanged;
            set
            {
                if (_isChanged == value)
                    return;
                _isChanged = value;
                OnPropertyChanged();
            }
        }

        [JsonProperty]
        public bool IsTaskMapping
        {
            get => _isTaskMapping;
            set
            {
                // Runs after the equality guard, so assigning the current flag value leaves
                // MappingType alone even if it is WorkflowAndCaseExport.
                if (value == _isTaskMapping)
                    return;
                _isTaskMapping = value;
                IsChanged = true;
                OnPropertyChanged();

                // MappingType follows this flag: true gives Task and false gives Result.
                // Setting the flag therefore overwrites any other type, such as
                // WorkflowAndCaseExport.
                if (_isTaskMapping)
                    MappingType = MappingTypes.Task;
                else
                    MappingType = MappingTypes.Result;
            }
        }

        /// <summary>
        /// Raises IsValidated as well, because the branch the IsValidated getter takes depends on
        /// this value.
        /// </summary>
        public MappingTypes MappingType
        {
            get => _mappingType;
            set
            {
                if (_mappingType == value)
                    return;
                _mappingType = value;
                IsChanged = true;
                OnPropertyChanged(nameof(IsValidated));
                OnPropertyChanged();
            }
        }

        public string Name
        {
            get => _name;
            set
            {
                if (string.Equals(_name, value, StringComparison.Ordinal))
                    return;
                _name = value;
                IsChanged = true;
                OnPropertyChanged();
            }
        }

        public Guid ReferenceId
        {
            get => _referenceId;
            set
            {
                if (_referenceId.Equals(value))
                    return;
                _referenceId = value;
                IsChanged = true;
                OnPropertyChanged();
            }
        }

        [JsonProperty]
        [JsonConverter(typeof(JsonInterfaceConverter<ITaskMapping, TaskMapping>))]
        public ITaskMapping TaskMapping
        {
            get => _taskMapping;
            set
            {
                if (Equals(_taskMapping, value))
                    return;
                _taskMapping = value;
                IsChanged = true;
                OnPropertyChanged(nameof(IsValidated));
                OnPropertyChanged();
            }
        }

        /// <summary>
        /// Unlike Database and TaskMapping, this setter raises no IsValidated notification; the
        /// IsValidated getter never reads DataListMapping.
        /// </summary>
        [JsonProperty]
        [JsonConverter(typeof(JsonInterfaceConverter<IDataListMapping, DataListMapping>))]
        public IDataListMapping DataListMapping
        {
            get => _dataListMapping;
            set
            {
                if (Equals(_dataListMapping, value))
                    return;
                _dataListMapping = value;
                IsChanged = true;
                OnPropertyChanged();
            }
        }

        public string XmlVersion
        {
            get => _xmlVersion;
            set
            {
                if (string.Equals(_xmlVersion, value, StringComparison.Ordinal))
                    return;
                _xmlVersion = value;
                IsChanged = true;
                OnPropertyChanged();
            }
        }
        public DateTimeOffset? ServerTimeStamp
        {
            get => _serverTimeStamp;
            set
            {
                if (_serverTimeStamp.Equals(value))
                    return;
                _serverTimeStamp = value;
                IsChanged = true;
                OnPropertyChanged();
            }
        }

        public bool IsValidated
        {
            get
            {
                // With IsValidatedEnabled false, the getter returns whatever was last stored,
                // either by the setter or by an earlier computation.
                if (IsValidatedEnabled)
                {
                    // If type = Data
                    if (MappingType == MappingTypes.Result)
                    {
                        // Database must be non-null here. An empty Tables or MapItems counts as
                        // valid, because All is true on an empty sequence. Example: a valid
                        // database, two valid tables and no map items give true.
                        _isvalidated = Database.IsValid
                                       && Tables.All(x => x.IsValid)
                                       && MapItems.All(x => x.IsValid);
                    }
                    // If type = Task
                    else if (MappingType == MappingTypes.Task)
                    {
                        // Task mappings add checks on TaskMapping, its properties and its done
                        // items, so TaskMapping must be non-null as well.
                        _isvalidated = Database.IsValid
                                       && Tables.All(x => x.IsValid)
                                       && MapItems.All(x => x.IsValid)
                                       && TaskMapping.IsValid
                                       && TaskMapping.TaskProperties.All(x => x.IsValid)
                                       && TaskMapping.DoneItems.All(x => x.IsValid);
                    }
                    // If type = Export
                    else if (MappingType == MappingTypes.WorkflowAndCaseExport)
                    {
                        // Export mappings need only a valid database; tables and map items are not
                        // examined.
                        _isvalidated = Database.IsValid;
                    }
                }

                // The computed value is written to the field without raising a notification, so
                // observers learn of it only through the IsValidated notifications raised
                // elsewhere.
                return _isvalidated;
            }
            // An explicit set marks IsChanged and notifies, but while IsValidatedEnabled is set
            // the next read can recompute and replace it.
            set
            {
                if (_isvalidated == value)
                    return;
                _isvalidated = value;
                IsChanged = true;
                OnPropertyChanged();
            }
        }

        /// <summary>
        /// A plain property: switching it raises nothing, so bound views see the changed validity
        /// only at the next IsValidated notification.
        /// </summary>
        public bool IsValidatedEnabled { get; set; }

        public bool IsEnabled
        {
            get => _isEnabled;
            set
            {
                if (_isEnabled == value)
                    return;
                _isEnabled = value;
                IsChanged = true;
                OnPropertyChanged();
            }
        }

        public CreationTypes CreationType
        {
            get => _creationType;
            set
            {
                if (_creationType == value)
                    return;
                _creationType = value;
                IsChanged = true;
                OnPropertyChanged();
            }
        }

        /// <summary>
        /// The collections are get-only and created here, so deserialization fills these same
        /// instances. The CollectionChanged handlers attached once in the constructor therefore
        /// stay attached.
        /// </summary>
        [JsonProperty(ItemConverterType = typeof(JsonInterfaceConverter<IMapItem, MapItem>))]
        public IList<IMapItem> MapItems { get; } = new ObservableCollection<IMapItem>();

        [JsonProperty(ItemConverterType = typeof(JsonInterfaceConverter<IRelation, Relation>))]
        public IList<IRelation> Relations { get; } = new ObservableCollection<IRelation>();

        [JsonProperty(ItemConverterType = typeof(JsonInterfaceConverter<IStateMapping, StateMapping>))]
        public IList<IStateMapping> StateMappings { get; } = new ObservableCollection<IStateMapping>();

        [JsonProperty(ItemConverterType = typeof(JsonInterfaceConverter<ITable, Table>))]
        public IList<ITable> Tables { get; } = new ObservableCollection<ITable>();

        [JsonProperty(ItemConverterType = typeof(JsonInterfaceConverter<IUserMapping, UserMapping>))]
        public IList<IUserMapping> UserMappings { get; } = new ObservableCollection<IUserMapping>();

        /// <summary>
        /// Excluded from JSON, so neither MappingJson nor MappingSettingsBase64 carries it.
        /// </summary>
        [JsonIgnore]
        public object PellaNiaPortalService { get; set; }

        /// <summary>
        /// The mapping's definition as JSON, without the database connection, which travels in
        /// MappingSettingsBase64. Setting it replaces the definition of this instance.
        /// </summary>
        [JsonIgnore]
        public string MappingJson
        {
            get
            {
                // Serializes the whole object, collections included, then drops the top-level
                // property named database and returns compact JSON.
                var json = Newtonsoft.Json.Linq.JObject.FromObject(this);
                json.Remove("database");
                return json.ToString(Formatting.None);
            }
            set
            {
                // Database is saved before population and assigned back afterwards, so the mapping
                // keeps its current connection whatever the JSON contains.
                var database = Database;
                // PopulateObject adds to existing lists rather than replacing them, so these five
                // are emptied first to avoid stale items. Each Clear raises CollectionChanged,
                // which reaches ModificationHelper.
                MapItems.Clear();
                Relations.Clear();
                StateMappings.Clear();
                Tables.Clear();
                UserMappings.Clear();
                JsonConvert.PopulateObject(value, this);
                // If population left the saved instance in place, the setter's equality guard
                // makes this a no-op. Otherwise it reinstates the saved instance and raises the
                // Database and IsValidated notifications.
                Database = database;
            }
        }

        /// <summary>
        /// The database connection settings as Base64 of their JSON.
        /// </summary>
        [JsonIgnore]
        public string MappingSettingsBase64
        {
            // Encoding chain: JSON, then UTF-8 bytes, then Base64. A null Database serializes to
            // the JSON text null.
            get => Convert.ToBase64String(System.Text.Encoding.UTF8.GetBytes(JsonConvert.SerializeObject(Database)));
            // The reverse chain ends in the concrete Database type. Input that is not valid Base64
            // makes Convert throw before Database is touched.
            set => Database = JsonConvert.DeserializeObject<Database>(System.Text.Encoding.UTF8.GetString(Convert.FromBase64String(value)));
        }

        /// <summary>
        /// Results of every app version are taken, not only of AppVersion.
        /// </summary>
        [JsonProperty]
        public bool HistoricalResults { get => _historicalResults; set => SetProperty(ref _historicalResults, value); }

        /// <summary>
        /// When set, a result is taken only if every filter expression holds for its input fields.
        /// </summary>
        [JsonProperty]
        public bool FilterActive { get => _filterActive; set => SetProperty(ref _filterActive, value); }

        /// <summary>
        /// HistoricalResults, FilterActive, mappingCondition and this list are left out of
        /// ProofIsChanged's switch and out of Equals, and the constructor attaches no
        /// CollectionChanged handler to this list.
        /// </summary>
        [JsonProperty(ItemConverterType = typeof(JsonInterfaceConverter<ICondition, BriteNex.Condition>))]
        public IList<ICondition> FilterExpressions { get; } = new ObservableCollection<ICondition>();

        /// <summary>
        /// Date range of the task records read from the database.
        /// </summary>
        [JsonProperty]
        public MappingCondition mappingCondition { get => _mappingCondition; set => SetProperty(ref _mappingCondition, value); }

        #endregion

        #region Constructors

        public Mapping()
        {
            // These run before ProofIsChanged is attached, so they do not restamp ModifiedAt. The
            // CreatedAt setter still marks IsChanged, so a new mapping starts with IsChanged true.
            CreatedAt = DateTimeOffset.Now;
            ModifiedAt = CreatedAt;
            // From here on, every notification this instance raises goes through ProofIsChanged.
            PropertyChanged += ProofIsChanged;

            if (Database != null)
                Database.PropertyChanged += (sender, args) => ModificationHelper.ProofModification(sender, args, this);

            if (TaskMapping != null)
                TaskMapping.PropertyChanged += (sender, args) => ModificationHelper.ProofModification(sender, args, this);

            // The collections are always ObservableCollection instances at this point, so each
            // check succeeds and attaches one handler; later additions and removals reach
            // ModificationHelper with this mapping.
            if (MapItems is ObservableCollection<IMapItem> mapItems)
                mapItems.CollectionChanged += (sender, args) => ModificationHelper.CollectionChanged(sender, args, this);

            if (Relations is ObservableCollection<IRelation> relations)
                relations.CollectionChanged += (sender, args) => ModificationHelper.CollectionChanged(sender, args, this);

            if (StateMappings is ObservableCollection<IStateMapping> stateMappings)
                stateMappings.CollectionChanged += (sender, args) => ModificationHelper.CollectionChanged(sender, args, this);

            if (Tables is ObservableCollection<ITable> tables)
                tables.CollectionChanged += (sender, args) => ModificationHelper.CollectionChanged(sender, args, this);

            if (UserMappings is ObservableCollection<IUserMapping> userMappings)
                userMappings.CollectionChanged += (sender, args) => ModificationHelper.CollectionChanged(sender, args, this);
        }

        #endregion

        #region Equality

        /// <summary>
        /// Compares app identity, the type flags, database, task mapping, enabled state, creation
        /// type and the five collections; Name, Id and the dates are not compared. Counts are
        /// checked first, so the indexer on other is reached only with matching sizes. Elements are
        /// matched by position, so the same items in another order make the mappings unequal.
        /// </summary>
        public bool Equals(Mapping other)
        {
            return other != null
                   && AppId == other.AppId
                   && AppName == other.AppName
                   && AppVersion == other.AppVersion
                   && Equals(Database, other.Database)
                   && IsTaskMapping == other.IsTaskMapping
                   && MappingType == other.MappingType
                   && Equals(TaskMapping, other.TaskMapping)
                   && MapItems.Count == other.MapItems.Count
                   && Relations.Count == other.Relations.Count
                   && StateMappings.Count == other.StateMappings.Count
                   && Tables.Count == other.Tables.Count
                   && IsEnabled == other.IsEnabled
                   && CreationType == other.CreationType
                   && UserMappings.Count == other.UserMappings.Count
                   && MapItems.Select((t, i) => t.Equals(other.MapItems[i])).All(x => x)
                   && Relations.Select((t, i) => t.Equals(other.Relations[i])).All(x => x)
                   && StateMappings.Select((t, i) => t.Equals(other.StateMappings[i])).All(x => x)
                   && Tables.Select((t, i) => t.Equals(other.Tables[i])).All(x => x)
                   && UserMappings.Select((t, i) => t.Equals(other.UserMappings[i])).All(x => x);
        }

        public static bool operator ==(Mapping obj1, Mapping obj2)
        {
            // The default comparer returns true for two nulls and false when exactly one side is
            // null, before any instance comparison runs.
            return EqualityComparer<Mapping>.Default.Equals(obj1, obj2);
        }

        public static bool operator !=(Mapping obj1, Mapping obj2)
        {
            return !(obj1 == obj2);
        }
        #endregion

        #region Private methods

        /// <summary>
        /// Reacts to this instance's own notifications. Changes to definition fields restamp
        /// ModifiedAt. For Database, TaskMapping and DataListMapping, a newly assigned non-null
        /// child is also subscribed, so its inner changes reach ModificationHelper.
        /// </summary>
        private void ProofIsChanged(object sender, PropertyChangedEventArgs e)
        {
            switch (e.PropertyName)
            {
                case nameof(AppId):
                case nameof(AppName):
                case nameof(AppVersion):
                case nameof(DeletedAt):
                case nameof(IsTaskMapping):
                case nameof(MappingType):
                case nameof(Name):
                case nameof(XmlVersion):
                case nameof(IsEnabled):
                case nameof(CreationType):
                    UpdateModificationFlag(e);
                    break;
                case nameof(Database):
                    UpdateModificationFlag(e);
                    // A handler is added on each assignment of a non-null instance; assigning null
                    // only restamps.
                    if (Database != null)
                    {
                        Database.PropertyChanged += (databaseSender, args) => ModificationHelper.ProofModification(databaseSender, args, this);
                    }

                    break;
                case nameof(TaskMapping):
                    UpdateModificationFlag(e);
                    if (TaskMapping != null)
                    {
                        TaskMapping.PropertyChanged += (taskMappingSender, args) => ModificationHelper.ProofModification(taskMappingSender, args, this);
                    }

                    break;
                case nameof(DataListMapping):
                    UpdateModificationFlag(e);
                    if (DataListMapping != null)
                    {
                        DataListMapping.PropertyChanged += (dataListMappingSender, args) =>
                            ModificationHelper.ProofModification(dataListMappingSender, args, this);
                    }

                    break;
                // Receives the ModifiedAt notification raised by UpdateModificationFlag, and does
                // not write ModifiedAt again, so the chain stops here. Example: setting Name
                // raises Name, this handler sets ModifiedAt, that raises ModifiedAt, and this
                // branch marks IsChanged and re-raises IsValidated.
                case nameof(ModifiedAt):
                    IsChanged = true;
                    OnPropertyChanged(nameof(IsValidated));
                    break;
            }
        }

        /// <summary>
        /// If two changes fall on the same clock value, the ModifiedAt setter returns early and
        /// raises nothing further.
        /// </summary>
        private void UpdateModificationFlag(PropertyChangedEventArgs e)
        {
            IsChanged = true;
            ModifiedAt = DateTimeOffset.Now;
        }

        #endregion
    }
}
