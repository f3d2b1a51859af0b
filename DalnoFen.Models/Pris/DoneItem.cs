using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Text;
using DalnoFen.Interfaces;
using DalnoFen.Interfaces.Pris;

namespace DalnoFen.Models.Pris
{
    /// <inheritdoc
    ///     cref="IDoneItem" />
    public class DoneItem : NotifyBase, IDoneItem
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
                // Löst nach einer Änderung bei einem bestimmten Property weitere Events auf bestimmte andere Property's aus
                // https://docs.microsoft.com/de-de/dotnet/desktop-wpf/data/how-to-implement-property-change-notification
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
        public string Value
        {
            get => value;
            set
            {
                if (string.Equals(this.value, value, StringComparison.Ordinal))
                    return;
                this.value = value;
                // Löst nach einer Änderung bei einem bestimmten Property weitere Events auf bestimmte andere Property's aus
                // https://docs.microsoft.com/de-de/dotnet/desktop-wpf/data/how-to-implement-property-change-notification
                OnPropertyChanged("Item");
                OnPropertyChanged(nameof(IsValid));
                OnPropertyChanged(nameof(Value));
            }
        }

        /// <inheritdoc />
        public object Parent
        {
            get => parent;
            set
            {
                if (Equals(parent, value))
                    return;
                parent = value;
                // Löst nach einer Änderung bei einem bestimmten Property weitere Events auf bestimmte andere Property's aus
                // https://docs.microsoft.com/de-de/dotnet/desktop-wpf/data/how-to-implement-property-change-notification
                OnPropertyChanged("Item");
                OnPropertyChanged(nameof(IsValid));
                OnPropertyChanged(nameof(Parent));
            }
        }
        #endregion
        #region Data

        private DateTimeOffset createdAt;
        private DateTimeOffset? deletedAt;
        private string field;
        private Guid? id;
        private DateTimeOffset modifiedAt;
        private Guid referenceId;
        private string value;
        private object parent;
        #endregion
        #region Constructors

        public DoneItem()
        {
            CreatedAt = DateTimeOffset.Now;
            ModifiedAt = CreatedAt;
            PropertyChanged += ProofIsChanged;
        }
        #endregion

        #region Methods

        public bool Equals(DoneItem other)
        {
            return other != null && Field == other.Field && Value == other.Value;
        }

        public static bool operator ==(DoneItem obj1, DoneItem obj2)
        {
            return ReferenceEquals(obj1, obj2) || (obj1 is { } && obj2 is { } && obj1.Equals(obj2));
        }

        public static bool operator !=(DoneItem obj1, DoneItem obj2)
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
                case nameof(Field):
                    if (string.IsNullOrEmpty(Field) && !string.IsNullOrEmpty(Value))
                        sb.AppendLine($"Geben Sie eine Erledigt-Spalte für den Wert an.");
                    break;
                case nameof(Value):
                    if (!string.IsNullOrEmpty(Field) && string.IsNullOrEmpty(Value))
                        sb.AppendLine($"Geben Sie einen Wert für die Erledigt-Spalte an.");
                    break;
            }
            return sb.ToString();
        }

        // Die einzelnen CheckProperties
        private readonly string[] ValidatedProperties = { nameof(Field), nameof(Value) };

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
// nach einer veränderung viel zuu gering zum setzen des Haltepunktes.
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
