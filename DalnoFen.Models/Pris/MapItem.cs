using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Text;
using DalnoFen.Interfaces;
using DalnoFen.Interfaces.Pris;
using DalnoFen.Types;

namespace DalnoFen.Models.Pris
{
    /// <inheritdoc
    ///     cref="IMapItem" />
    public class MapItem : NotifyBase, IMapItem, IDataErrorInfo
    {
        #region Properties

        /// <inheritdoc />
        public DateTimeOffset CreatedAt
        {
            get => createdAt;
            set => SetProperty(ref createdAt, value);
        }

        /// <inheritdoc />
        public DateTimeOffset? DeletedAt
        {
            get => deletedAt;
            set => SetProperty(ref deletedAt, value);
        }

        /// <inheritdoc />
        public string Field
        {
            get => field;
            set
            {
                if (string.Equals(field, value, StringComparison.Ordinal))
                    return;
                field = value;
                OnPropertyChanged("Item");
                OnPropertyChanged(nameof(IsValid));
                OnPropertyChanged(nameof(Field));
            }
        }

        /// <inheritdoc />
        public Guid? Id
        {
            get => id;
            set => SetProperty(ref id, value);
        }

        /// <inheritdoc />
        public string IndexName
        {
            get => indexName;
            set
            {
                if (string.Equals(indexName, value, StringComparison.Ordinal))
                    return;
                indexName = value;
                OnPropertyChanged("Item");
                OnPropertyChanged(nameof(IsValid));
                OnPropertyChanged(nameof(IndexName));
            }
        }

        /// <inheritdoc />
        public DateTimeOffset ModifiedAt
        {
            get => modifiedAt;
            set => SetProperty(ref modifiedAt, value);
        }

        /// <inheritdoc />
        public Guid ReferenceId
        {
            get => referenceId;
            set => SetProperty(ref referenceId, value);
        }

        /// <inheritdoc />
        public string SourceName
        {
            get => sourceName;
            set
            {
                if (string.Equals(sourceName, value, StringComparison.Ordinal))
                    return;
                sourceName = value;
                OnPropertyChanged("Item");
                OnPropertyChanged(nameof(IsValid));
                OnPropertyChanged(nameof(SourceName));
            }
        }

        /// <inheritdoc />
        public string Table
        {
            get => table;
            set
            {
                if (string.Equals(table, value, StringComparison.Ordinal))
                    return;
                table = value;
                OnPropertyChanged("Item");
                OnPropertyChanged(nameof(IsValid));
                OnPropertyChanged(nameof(Table));
            }
        }

        /// <inheritdoc />
        public bool UseForTasks
        {
            get => useForTasks;
            set => SetProperty(ref useForTasks, value);
        }

        /// <inheritdoc />
        public bool UseForUpdate
        {
            get => useForUpdate;
            set => SetProperty(ref useForUpdate, value);
        }

        /// <inheritdoc />
        public string ValueProperty
        {
            get => valueProperty;
            set
            {
                if (string.Equals(valueProperty, value, StringComparison.Ordinal))
                    return;
                valueProperty = value;
                OnPropertyChanged("Item");
                OnPropertyChanged(nameof(IsValid));
                OnPropertyChanged(nameof(ValueProperty));
            }
        }

        /// <inheritdoc />
        public string Value
        {
            get => value;
            set
            {
                if (string.Equals(this.value, value, StringComparison.Ordinal))
                    return;
                this.value = value;
                OnPropertyChanged("Item");
                OnPropertyChanged(nameof(IsValid));
                OnPropertyChanged(nameof(Value));
            }
        }

        /// <inheritdoc />
        public object Parent
        {
            get => parent;
            set => SetProperty(ref parent, value);
        }

        public string ControlType
        {
            get => controlType;
            set
            {
                if (string.Equals(controlType, value, StringComparison.Ordinal))
                    return;
                controlType = value;
                OnPropertyChanged("Item");
                OnPropertyChanged(nameof(IsValid));
                OnPropertyChanged(nameof(ControlType));
            }
        }
        #endregion
        #region Data

        private DateTimeOffset createdAt;
        private DateTimeOffset? deletedAt;
        private string field;
        private Guid? id;
        private string indexName;
        private DateTimeOffset modifiedAt;
        private Guid referenceId;
        private string sourceName;
        private string table;
        private bool useForTasks;
        private bool useForUpdate;
        private string valueProperty;
        private string value;
        private object parent;
        private string controlType;
        #endregion

        #region Constructors

        public MapItem()
        {
            CreatedAt = DateTimeOffset.Now;
            ModifiedAt = CreatedAt;
            PropertyChanged += ProofIsChanged;
        }
        #endregion

        #region IDataErrorInfo

        /// <inheritdoc cref="INotifyDataErrorInfo" />
        public event EventHandler<DataErrorsChangedEventArgs> ErrorsChanged;
        #endregion
        #region Methods

        public bool Equals(MapItem other)
        {
            return other != null && Field == other.Field && IndexName == other.IndexName && SourceName == other.SourceName &&
                   Table == other.Table &&
                   UseForTasks == other.UseForTasks && UseForUpdate == other.UseForUpdate &&
                   ValueProperty == other.ValueProperty;
        }

        public static bool operator ==(MapItem obj1, MapItem obj2)
        {
            return ReferenceEquals(obj1, obj2) || (obj1 is { } && obj2 is { } && obj1.Equals(obj2));
        }

        public static bool operator !=(MapItem obj1, MapItem obj2)
        {
            return !(obj1 == obj2);
        }

        /// <summary>
        /// Prüft, welche Eigenschaft geändert wurde und stempelt entsprechend das geänderte Datum ab
        /// </summary>
        /// <param name="sender">Objekt welches die Eigenschaft geändert hat</param>
        /// <param name="e">Informationen welche Eigenschaft geändert wurde</param>
        private void ProofIsChanged(object sender, PropertyChangedEventArgs e)
        {
            switch (e.PropertyName)
            {
                case nameof(Field):
                case nameof(IndexName):
                case nameof(SourceName):
                case nameof(Table):
                case nameof(UseForTasks):
                case nameof(UseForUpdate):
                case nameof(ValueProperty):
                case nameof(Value):
                case nameof(DeletedAt):
                    ModifiedAt = DateTimeOffset.Now;
                    break;
            }
        }
        #endregion
        #region IDataErrorInfo

        /// <inheritdoc />
        public string this[string property] => GetValidationError(property);

        private string GetValidationError(string propertyName)
        {
            var sb = new StringBuilder();
            switch (propertyName)
            {
                case nameof(SourceName):
                    if (!string.IsNullOrEmpty(Table) && !string.IsNullOrEmpty(Field) && string.IsNullOrEmpty(SourceName) && string.IsNullOrEmpty(Value) && string.IsNullOrEmpty(ValueProperty))
                        sb.AppendLine($"Geben Sie einen Baustein an.");
                    break;
                case nameof(IndexName):
                    if (ControlType == FormControlType.Checkbox.ToString() && !string.IsNullOrEmpty(Table) && !string.IsNullOrEmpty(Field) && string.IsNullOrEmpty(IndexName))
                        sb.AppendLine("Geben Sie für den Kontrollkästchen-Baustein einen Index an.");
                    break;
                case nameof(Field):
                    if (string.IsNullOrEmpty(Field) && !string.IsNullOrEmpty(Table))
                        sb.AppendLine($"Geben Sie eine Datenbank-Spalte an.");
                    if (string.IsNullOrEmpty(SourceName) && string.IsNullOrEmpty(Table) && string.IsNullOrEmpty(Field) && string.IsNullOrEmpty(Value) &&
                        !string.IsNullOrEmpty(ValueProperty))
                        sb.AppendLine($"Geben Sie eine Datenbank-Spalte an.");
                    if (string.IsNullOrEmpty(SourceName) && string.IsNullOrEmpty(Table) && string.IsNullOrEmpty(Field) && !string.IsNullOrEmpty(Value) &&
                        string.IsNullOrEmpty(ValueProperty))
                        sb.AppendLine($"Geben Sie eine Datenbank-Spalte an.");
                    break;
                case nameof(Table):
                    if (string.IsNullOrEmpty(Table) && !string.IsNullOrEmpty(Field))
                        sb.AppendLine($"Geben Sie eine Datenbank-Tabelle an.");
                    if (string.IsNullOrEmpty(SourceName) && string.IsNullOrEmpty(Table) && string.IsNullOrEmpty(Field) && string.IsNullOrEmpty(Value) &&
                        !string.IsNullOrEmpty(ValueProperty))
                        sb.AppendLine($"Geben Sie eine Datenbank-Tabelle an.");
                    if (string.IsNullOrEmpty(SourceName) && string.IsNullOrEmpty(Table) && string.IsNullOrEmpty(Field) && !string.IsNullOrEmpty(Value) &&
                        string.IsNullOrEmpty(ValueProperty))
                        sb.AppendLine($"Geben Sie eine Datenbank-Tabelle an.");
                    break;
                case nameof(Value):
                    if (string.IsNullOrEmpty(SourceName) && !string.IsNullOrEmpty(Table) && !string.IsNullOrEmpty(Field) && string.IsNullOrEmpty(Value) &&
                        string.IsNullOrEmpty(ValueProperty))
                        sb.AppendLine($"Geben Sie einen Wert an.");
                    break;
                case nameof(ValueProperty):
                    if (string.IsNullOrEmpty(SourceName) && !string.IsNullOrEmpty(Table) && !string.IsNullOrEmpty(Field) && string.IsNullOrEmpty(SourceName) && string.IsNullOrEmpty(Value) &&
                        string.IsNullOrEmpty(ValueProperty))
                        sb.AppendLine($"Geben Sie eine Werteigenschaft an.");
                    if (ControlType == FormControlType.Gps.ToString() && !string.IsNullOrEmpty(Table) && !string.IsNullOrEmpty(Field) &&
                        string.IsNullOrEmpty(ValueProperty))
                        sb.AppendLine("Geben Sie für den GPS-Baustein eine Werteigenschaft an.");
                    break;
            }
            return sb.ToString();
        }

        // Die einzelnen CheckProperties
        private readonly string[] ValidatedProperties = { nameof(SourceName), nameof(IndexName), nameof(Field), nameof(Table), nameof(Value), nameof(ValueProperty) };

        /// <inheritdoc />
        public string Error => string.Empty;

        /// <inheritdoc />
        public bool IsValid
        {
            get
            {
                foreach (var _ in ValidatedProperties)
                {
#if DEBUG
// Über einen Haltepunkt auf _error ist die Reaktionszeit bis zum Erreichen
// nach einer veränderung viel zu gering zum setzen des Haltepunktes.
// Deshalaeb wird die Variable hier eingefügt.
                    var _error = GetValidationError(_);
                    if (!string.IsNullOrEmpty(_error))
#else
                    if (!string.IsNullOrEmpty(GetValidationError(_)))
#endif
                        return false;
                }
                return true;
            }
        }
        #endregion
    }
}
