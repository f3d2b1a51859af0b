/*
 * Describes one master and detail table pair used by a mapping. Each setter stores a changed value
 * and raises PropertyChanged; the class has no changed flag of its own. The constructor subscribes
 * ProofIsChanged, so edits to either table name or to DeletedAt restamp ModifiedAt. Equality
 * depends only on the two table names.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Runtime.CompilerServices;
using DalnoFen.Interfaces.Pris;
using Newtonsoft.Json;

namespace DalnoFen.Models.Pris
{
    public class Relation : NotifyBase, IRelation
    {
        #region Class Properties

        private DateTimeOffset _createdAt;
        private DateTimeOffset? _deletedAt;
        private string _detailTable;
        private Guid? _id;
        private string _masterTable;
        private DateTimeOffset _modifiedAt;
        private Guid _referenceId;
        private object _parent;

        /// <summary>
        /// Here setters only notify. Any marking of the owning mapping as changed happens outside
        /// this class, through whoever listens to these notifications.
        /// </summary>
        public DateTimeOffset CreatedAt
        {
            get => _createdAt;
            set
            {
                if (_createdAt.Equals(value))
                    return;
                _createdAt = value;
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
                OnPropertyChanged();
            }
        }

        public string DetailTable
        {
            get => _detailTable;
            set
            {
                if (string.Equals(_detailTable, value, StringComparison.Ordinal))
                    return;
                _detailTable = value;
                OnPropertyChanged();
            }
        }

        public Guid? Id
        {
            get => _id;
            set
            {
                if (_id.Equals(value))
                    return;
                _id = value;
                OnPropertyChanged();
            }
        }

        public string MasterTable
        {
            get => _masterTable;
            set
            {
                if (string.Equals(_masterTable, value, StringComparison.Ordinal))
                    return;
                _masterTable = value;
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
                OnPropertyChanged();
            }
        }

        /// <summary>
        /// Compared with object.Equals, so assigning a value equal to the current one raises
        /// nothing.
        /// </summary>
        public object Parent
        {
            get => _parent;
            set
            {
                if (Equals(_parent, value))
                    return;
                _parent = value;
                OnPropertyChanged();
            }
        }

        #endregion

        #region Constructors

        public Relation()
        {
            // Assigned before ProofIsChanged is attached, so CreatedAt and ModifiedAt start with
            // the same value.
            CreatedAt = DateTimeOffset.Now;
            ModifiedAt = CreatedAt;
            PropertyChanged += ProofIsChanged;
        }

        #endregion

        #region Equality

        /// <summary>
        /// Only the two table names count, compared ordinally. Id, Parent, ReferenceId and the
        /// dates are ignored, so two relations linking the same tables are equal.
        /// </summary>
        public bool Equals(Relation other)
        {
            return other != null
                   && MasterTable == other.MasterTable
                   && DetailTable == other.DetailTable;
        }

        public static bool operator ==(Relation obj1, Relation obj2)
        {
            // ReferenceEquals covers the case of two nulls; when exactly one side is null the
            // result is false without calling Equals.
            return ReferenceEquals(obj1, obj2) || (obj1 is { } && obj2 is { } && obj1.Equals(obj2));
        }

        public static bool operator !=(Relation obj1, Relation obj2)
        {
            return !(obj1 == obj2);
        }
        #endregion

        #region Private methods

        /// <summary>
        /// Only DeletedAt, DetailTable and MasterTable restamp ModifiedAt. The ModifiedAt
        /// notification that follows falls through the switch, so the handler does not loop. Edits
        /// to Id, ReferenceId, Parent or CreatedAt leave ModifiedAt unchanged.
        /// </summary>
        private void ProofIsChanged(object sender, PropertyChangedEventArgs e)
        {
            switch (e.PropertyName)
            {
                case nameof(DeletedAt):
                case nameof(DetailTable):
                case nameof(MasterTable):
                    ModifiedAt = DateTimeOffset.Now;
                    break;
            }
        }

        #endregion
    }
}
