using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Linq;
using System.Text;
using DalnoFen.Interfaces.Pris;
using DalnoFen.Types;

namespace DalnoFen.Models.Pris
{
    /// <summary>
    /// Stellt eine Tabelle dar.
    /// </summary>
    public class Table : NotifyBase, ITable, IDataErrorInfo, IParentable
    {
        /// <summary>
        /// Initialisiert eine Instanz von Table.
        /// </summary>
        public Table()
        {
            CreatedAt = DateTimeOffset.Now;
            // A new table starts unchanged: ModifiedAt equals CreatedAt until a tracked setting
            // changes.
            ModifiedAt = CreatedAt;
            PropertyChanged += ProofIsChanged;
        }

        #region Interface ITable

        /// <summary>
        /// Liest oder schreibt den Zeitpunkt der Erstellung der Tabelle.
        /// </summary>
        public DateTimeOffset CreatedAt
        {
            get { return createdAt; }
            set
            {
                // DateTimeOffset equality compares the instant, so the same instant with another
                // offset counts as unchanged and is not stored.
                if (DateTimeOffset.Equals(createdAt, value)) return;
                createdAt = value;
                OnPropertyChanged();
            }
        }
        private DateTimeOffset createdAt;

        /// <summary>
        /// Liest oder schreibt den Zeitpunkt der Löschung der Tabelle.
        /// </summary>
        public DateTimeOffset? DeletedAt
        {
            get { return deletedAt; }
            set
            {
                if (DateTimeOffset.Equals(deletedAt, value)) return;
                deletedAt = value;
                OnPropertyChanged();
            }
        }
        private DateTimeOffset? deletedAt;

        /// <summary>
        /// Liest oder schreibt den Pfad des externen Dokuments für diese Tabelle.
        /// </summary>
        public String ExternalDocumentPath
        {
            get { return externalDocumentPath; }
            set
            {
                if (string.Equals(externalDocumentPath, value, StringComparison.Ordinal)) return;
                externalDocumentPath = value;
                OnPropertyChanged();
            }
        }
        private String externalDocumentPath;

        /// <summary>
        /// Liest oder schreibt einen Vertreter, der Zugriff auf den vollqualifizierten Namen 
        /// der eindeutigen Tabellenspalte gibt, welche die übergeordneten Tabelle mit 
        /// der untergeordneten Tabelle verknüpft.
        /// </summary>
        public String ForeignKeyField
        {
            get { return foreignKeyField; }
            set
            {
                if (string.Equals(foreignKeyField, value, StringComparison.Ordinal)) return;
                foreignKeyField = value;
                // The key field properties, Name and Parent raise "Item" and IsValid so that bound
                // validation messages and the overall state are read again. Name and Parent also
                // feed into other properties' checks, for example the foreign key check compares
                // relations against Name, so those messages can change too.
                OnPropertyChanged("Item");
                OnPropertyChanged(nameof(IsValid));
                OnPropertyChanged();
            }
        }
        private String foreignKeyField;

        /// <summary>
        /// Liest oder schreibt die Identifizierung der Tabelle.
        /// </summary>
        public Guid? Id
        {
            get { return id; }
            set
            {
                if (Guid.Equals(id, value)) return;
                id = value;
                OnPropertyChanged();
            }
        }
        private Guid? id;

        /// <summary>
        /// Liest oder schreibt einen Vertreter, der Zugriff auf den vollqualifizierten Namen 
        /// der einzigartigen Spalte mit steigendem Index in der Tabelle gibt.
        /// </summary>
        public String IdentityField
        {
            get { return identityField; }
            set
            {
                if (string.Equals(identityField, value, StringComparison.Ordinal)) return;
                identityField = value;
                OnPropertyChanged("Item");
                OnPropertyChanged(nameof(IsValid));
                OnPropertyChanged();
            }
        }
        private String identityField;

        /// <summary>
        /// Liest oder schreibt den Zeitpunkt der letzten Änderung der Tabelle.
        /// </summary>
        public DateTimeOffset ModifiedAt
        {
            get { return modifiedAt; }
            set
            {
                if (DateTimeOffset.Equals(modifiedAt, value)) return;
                modifiedAt = value;
                OnPropertyChanged();
            }
        }
        private DateTimeOffset modifiedAt;

        /// <summary>
        /// Liest oder schreibt den Namen der Tabelle.
        /// </summary>
        public String Name
        {
            get { return name; }
            set
            {
                if (string.Equals(name, value, StringComparison.Ordinal)) return;
                name = value;
                OnPropertyChanged("Item");
                OnPropertyChanged(nameof(IsValid));
                OnPropertyChanged();
            }
        }
        private String name;

        /// <summary>
        /// Liest oder schreibt einen Platzhalter, der Zugriff auf den vollqualifizierten Namen 
        /// der einzigartigen Primärschlüsselspalte in der Tabelle gibt.
        /// </summary>
        public String PrimaryKeyField
        {
            get { return primaryKeyField; }
            set
            {
                if (string.Equals(primaryKeyField, value, StringComparison.Ordinal)) return;
                primaryKeyField = value;
                OnPropertyChanged("Item");
                OnPropertyChanged(nameof(IsValid));
                OnPropertyChanged();
            }
        }
        private String primaryKeyField;

        /// <summary>
        /// Liest oder schreibt die Referenznummer.
        /// </summary>
        public Guid ReferenceId
        {
            get { return referenceId; }
            set
            {
                if (referenceId == value) return;
                referenceId = value;
                OnPropertyChanged();
            }
        }
        private Guid referenceId;

        /// <summary>
        /// Liest oder schreibt die übergeordneten Daten.
        /// </summary>
        public Object? Parent
        {
            get { return parent; }
            set
            {
                if (Equals(parent, value)) return;
                parent = value;
                OnPropertyChanged("Item");
                OnPropertyChanged(nameof(IsValid));
                OnPropertyChanged();
            }
        }
        private Object? parent;

        /// <summary>
        /// Liest oder schreibt einen Ausdruck, der Zugriff auf den vollqualifizierten Namen 
        /// der selektierten Datensätze der Tabelle gibt.
        /// </summary>
        /// <remarks>
        /// Ein leerer Wert bedeutet, dass alle Datensätze der Tabelle gelesen werden.
        /// </remarks>
        public String WhereClause
        {
            get { return whereClause; }
            set
            {
                if (string.Equals(whereClause, value, StringComparison.Ordinal)) return;
                whereClause = value;
                // WhereClause, SortOrder and TaskIdField are not validated, so they raise only
                // their own notification.
                OnPropertyChanged();
            }
        }
        private String whereClause;

        /// <summary>
        /// Liest oder schreibt einen Ausdruck, der Zugriff auf den vollqualifizierten Namen 
        /// der Sortierung der selektierten Datensätze der Tabelle gibt.
        /// </summary>
        /// <remarks>
        /// Ein leerer Wert bedeutet, dass die Datensätze keiner besonderen Sortierung unterliegen.
        /// </remarks>
        public String SortOrder
        {
            get { return sortOrder; }
            set
            {
                if (string.Equals(sortOrder, value, StringComparison.Ordinal)) return;
                sortOrder = value;
                OnPropertyChanged();
            }
        }
        private String sortOrder;

        /// <summary>
        /// Liest oder schreibt einen Vertreter, der Zugriff auf den vollqualifizierten Namen 
        /// der einzigartigen Spalte mit den Aufgabenidentifizierung in der Tabelle gibt.
        /// </summary>
        public String TaskIdField
        {
            get { return taskIdField; }
            set
            {
                if (string.Equals(taskIdField, value, StringComparison.Ordinal)) return;
                taskIdField = value;
                OnPropertyChanged();
            }
        }
        private String taskIdField;

        /// <summary>
        /// Liest oder schreibt einen Vertreter, der Zugriff auf den vollqualifizierten Namen 
        /// der Spalte mit der Zeit der letzten Änderung in der Tabelle.
        /// </summary>
        public String TaskModificationTimeField
        {
            get { return taskModificationTimeField; }
            set
            {
                if (string.Equals(taskModificationTimeField, value, StringComparison.Ordinal)) return;
                taskModificationTimeField = value;
                OnPropertyChanged("Item");
                OnPropertyChanged(nameof(IsValid));
                OnPropertyChanged();
            }
        }
        private String taskModificationTimeField;

        #endregion Interface ITable

        #region Data Compare

        /// <summary>
        /// Zeigt an, ob die aktuellen Daten gleich den angegebenen Daten sind.
        /// </summary>
        /// <param name="other">Datenobjekt, mit den das Aktuelle verglichen wird.</param>
        /// <returns>TRUE, wenn die Objekte gleich sind, ansonsten FALSE.</returns>
        public bool Equals(Table? other)
        {
            // Compares only the mapping settings; timestamps, Id, ReferenceId and Parent are
            // ignored. String comparison is ordinal and case-sensitive, and two nulls are equal.
            return (other != null
                && ExternalDocumentPath == other.ExternalDocumentPath
                && ForeignKeyField == other.ForeignKeyField
                && IdentityField == other.IdentityField
                && Name == other.Name
                && PrimaryKeyField == other.PrimaryKeyField
                && WhereClause == other.WhereClause
                && SortOrder == other.SortOrder
                && TaskIdField == other.TaskIdField
                && TaskModificationTimeField == other.TaskModificationTimeField);
        }

        /// <summary>
        /// Gleichheits-Vergleich für Table.
        /// </summary>
        /// <param name="obj1">Erstes Objekt.</param>
        /// <param name="obj2">Zweites Objekt.</param>
        /// <returns>TRUE, wenn die Obejkte gleich sind, ansonsten FALSE.</returns>
        public static bool operator ==(Table? obj1, Table? obj2)
        {
            return (ReferenceEquals(obj1, obj2) || (obj1 is { } && obj2 is { } && obj1.Equals(obj2)));
        }

        /// <summary>
        /// Ungleichheits-Vergleich für Table.
        /// </summary>
        /// <param name="obj1">Erstes Objekt.</param>
        /// <param name="obj2">Zweites Objekt.</param>
        /// <returns>TRUE, wenn die Daten ungleich sind, ansonsten FALSE.</returns>
        public static bool operator !=(Table? obj1, Table? obj2)
        {
            return !(obj1 == obj2);
        }

        #endregion Data Compare

        #region Utility

        /// <summary>
        /// Only DeletedAt and the listed mapping settings move ModifiedAt; Id, ReferenceId, Parent
        /// and CreatedAt do not. The extra "Item" and IsValid notifications, and the ModifiedAt one
        /// raised here, match no case, so no loop arises.
        /// </summary>
        private void ProofIsChanged(object? sender, PropertyChangedEventArgs e)
        {
            switch (e.PropertyName)
            {
                case nameof(DeletedAt):
                case nameof(ExternalDocumentPath):
                case nameof(ForeignKeyField):
                case nameof(IdentityField):
                case nameof(Name):
                case nameof(PrimaryKeyField):
                case nameof(WhereClause):
                case nameof(SortOrder):
                case nameof(TaskIdField):
                case nameof(TaskModificationTimeField):  
                    ModifiedAt = DateTimeOffset.Now;
                    break;
            }
        }

        #endregion Utility

        #region IDataErrorInfo
        
        /// <summary>
        /// Gibt die Fehlermeldungen zurück.
        /// </summary>
        public string this[string property]
        {
            get
            {
                return GetValidationError(property);
            }
        }

        /// <summary>
        /// Returns all messages for one property, each ending with a line break, or an empty string
        /// when the property is valid or not checked. Apart from the primary key, the checks need
        /// Parent to be a Mapping; with any other parent, or none, they pass.
        /// </summary>
        private string GetValidationError(string propertyName)
        {
            StringBuilder errorMessage = new();
            var mapping = Parent as Mapping;

            switch (propertyName)
            {
                case nameof(Name):
                    if (mapping != null)
                    {
                        // A data mapping needs a table name. Any non-empty name must appear as
                        // master or detail table in at least one relation of the mapping; the
                        // comparison is case-sensitive.
                        if (mapping.MappingType == MappingTypes.Result && string.IsNullOrEmpty(Name)) errorMessage.AppendLine("Geben Sie eine Tabelle an.");
    
                        if (!string.IsNullOrEmpty(Name))
                        {
                            bool found = mapping.Relations.Any(i => i.MasterTable == Name || i.DetailTable == Name);
    
                            if (!found) errorMessage.AppendLine("Richten Sie für diese Tabelle eine Relation im Register \"Relationen\" ein.");
                        }
                    }
                    break;
                    
                case nameof(PrimaryKeyField):
                    // Checked without a mapping, so a table always needs a primary key.
                    if (string.IsNullOrEmpty(PrimaryKeyField)) errorMessage.AppendLine("Geben Sie den Primärschlüssel an.");
                    break;

                case nameof(ForeignKeyField):
                    if (mapping != null)
                    {
                        // A foreign key is required only if the table is the detail side of some
                        // relation; a table that is only a master may leave it empty.
                        if (string.IsNullOrEmpty(ForeignKeyField) && mapping.Relations.Any(i => i.DetailTable == Name))
                        {
                            errorMessage.AppendLine("Geben Sie für die untergeordnete Tabelle den Fremdschlüssel an.");
                        }
                    }
                    break;

                case nameof(IdentityField):
                    if (mapping != null)
                    {
                        // For this database kind the identity column is fixed; any other value,
                        // including an empty one, is reported.
                        if (mapping.Database.IsDatabaseOrganice && IdentityField != "__Org_RecordNo")
                        {
                            errorMessage.AppendLine($"Geben Sie für die orgAnice-Tabellen Spalte __Org_RecordNo als die Identitätsspalte an.");
                        }
                    }
                    break;

                case nameof(TaskModificationTimeField):
                    if (mapping != null)
                    {
                        // Likewise the modification-time column must be exactly 'ModifiziertAm'
                        // for this database kind.
                        if (mapping.Database.IsDatabaseOrganice && TaskModificationTimeField != "ModifiziertAm")
                        {
                            errorMessage.AppendLine($"Geben Sie für orgAnice-Tabellen die Spalte 'ModifiziertAm' als die Spalte mit Modifikationszeitpunkt an.");
                        }
                    }
                    break;
            }

            return errorMessage.ToString();
        }

        public string Error
        {
            // No object-level error is reported; all messages come from the indexer per property.
            get { return string.Empty; }
        }

        /// <summary>
        /// Must list every property handled in GetValidationError; a check whose property is
        /// missing here still shows its message but does not make IsValid false.
        /// </summary>
        private readonly string[] ValidatedProperties =
        {
            nameof(Name),
            nameof(PrimaryKeyField), 
            nameof(ForeignKeyField),
            nameof(IdentityField),
            nameof(TaskModificationTimeField)
        };

        public bool IsValid
        {
            get
            {
                // Runs every check again on each read and stops at the first property with a
                // message.
                foreach (string property in ValidatedProperties)
                    if (GetValidationError(property) != "") return false;

                return true;
            }
        }

        #endregion IDataErrorInfo
    }
}
