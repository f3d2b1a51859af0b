using System;
using System.Collections.Generic;
using System.ComponentModel;
using DalnoFen.Interfaces.Pris;

namespace DalnoFen.Models.Pris
{
    /// <summary>
    /// Stellt eine Abbildung dar.
    /// </summary>
    public class StateMapping : NotifyBase, IStateMapping, IParentable
    {
        /// <summary>
        /// Initialisiert eine Instanz von StateMapping.
        /// </summary>
        public StateMapping()
        {
            CreatedAt = DateTimeOffset.Now;
            // A new instance starts unchanged: ModifiedAt equals CreatedAt until one of the
            // properties listed in ProofIsChanged changes.
            ModifiedAt = CreatedAt;
            PropertyChanged += ProofIsChanged;
        }

        #region Interface IStateMapping

        /// <summary>
        /// Liest oder schreibt den Zeitpunkt der Erstellung der Abbildung.
        /// </summary>
        public DateTimeOffset CreatedAt
        {
            get { return createdAt; }
            set
            {
                // DateTimeOffset equality compares the instant, so a value with the same instant
                // but another offset counts as unchanged and is not stored.
                if (DateTimeOffset.Equals(createdAt, value)) return;
                createdAt = value;
                OnPropertyChanged();
            }
        }
        private DateTimeOffset createdAt;

        /// <summary>
        /// Liest oder schreibt den Zeitpunkt der Löschung der Abbildung.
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
        /// Liest oder schreibt den Zeitpunkt der letzten Änderung der Abbildung.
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
        /// Liest oder schreibt die Identifizierung der Abbildung.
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
        /// Liest oder schreibt den Namen.
        /// </summary>
        public String Name
        {
            get { return name; }
            set
            {
                // Ordinal comparison means a change in letter case alone is a change and, through
                // ProofIsChanged, moves ModifiedAt.
                if (string.Equals(name, value, StringComparison.Ordinal)) return;
                name = value;
                OnPropertyChanged();
            }
        }
        private String name;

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
        /// Liest oder schreibt den Wert.
        /// </summary>
        public String Value
        {
            get { return stateValue; }
            set
            {
                if (string.Equals(stateValue, value, StringComparison.Ordinal)) return;
                stateValue = value;
                OnPropertyChanged();
            }
        }
        private String stateValue;

        #endregion Interface IStateMapping

        #region Interface IParentable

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
                OnPropertyChanged();
            }
        }
        private Object? parent;

        #endregion Interface IParentable

        #region Data Compare

        /// <summary>
        /// Zeigt an, ob die aktuellen Daten gleich den angegebenen Daten sind.
        /// </summary>
        /// <param name="other">Datenobjekt, mit den das Aktuelle verglichen wird.</param>
        /// <returns>TRUE, wenn die Obejkte gleich sind, ansonsten FALSE.</returns>
        public bool Equals(StateMapping? other)
        {
            // Only Name and Value decide equality; timestamps, Id, ReferenceId and Parent are
            // ignored, so two mappings with different ids but the same name and value are equal.
            // The null check goes through the overloaded operator, which settles the null
            // and returns without calling back into this method.
            return (other != null
                && Name == other.Name
                && Value == other.Value);
        }

        /// <summary>
        /// Gleichheits-Vergleich für StateMapping.
        /// </summary>
        /// <param name="obj1">Erstes Objekt.</param>
        /// <param name="obj2">Zweites Obejkt.</param>
        /// <returns>TRUE, wenn die Obejkte gleich sind, ansonsten FALSE.</returns>
        public static bool operator ==(StateMapping? obj1, StateMapping? obj2)
        {
            return (ReferenceEquals(obj1, obj2) || (obj1 is { } && obj2 is { } && obj1.Equals(obj2)));
        }

        /// <summary>
        /// Ungleichheits-Vergleich für StateMapping.
        /// </summary>
        /// <param name="obj1">Erstes Objekt.</param>
        /// <param name="obj2">Zweites Obejkt.</param>
        /// <returns>TRUE, wenn die Daten ungleich sind, ansonsten FALSE.</returns>
        public static bool operator !=(StateMapping? obj1, StateMapping? obj2)
        {
            return !(obj1 == obj2);
        }

        #endregion Data Compare

        #region Utility

        /// <summary>
        /// Keeps ModifiedAt in step with edits. Only DeletedAt, Name and Value count as changes, so
        /// setting Id, ReferenceId, Parent or CreatedAt leaves ModifiedAt as it is. Setting
        /// ModifiedAt here raises its own notification, which matches no case, so the handler does
        /// not loop. Listeners see the edited property's notification before the ModifiedAt one.
        /// </summary>
        private void ProofIsChanged(object? sender, PropertyChangedEventArgs e)
        {
            switch (e.PropertyName)
            {
                case nameof(DeletedAt):
                case nameof(Name):
                case nameof(Value):
                    ModifiedAt = DateTimeOffset.Now;
                    break;
            }
        }

        #endregion Utility
    }
}
