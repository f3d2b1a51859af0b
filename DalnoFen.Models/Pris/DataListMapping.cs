/*
 * Holds a bindable record of how a data list is read from a table: the table, display, value,
 * default and sort columns, a where clause, and a hash, ids, parent and timestamps. Each setter
 * goes through SetProperty, and the constructor subscribes ProofIsChanged to the object's own
 * PropertyChanged so that edits to the content fields restamp ModifiedAt. Equality is defined over
 * the table, column and where-clause strings only, so two mappings with different ids or
 * timestamps can still compare equal.
 */
using System;
using System.Collections.Generic;
using DalnoFen.Interfaces;
using DalnoFen.Interfaces.Pris;

namespace DalnoFen.Models.Pris
{
    /// <inheritdoc
    ///     cref="IDataListMapping" />
    public class DataListMapping : NotifyBase, IDataListMapping
    {
        #region Properties

        public Guid? DataListId
        {
            get => dataListId;
            set => SetProperty(ref dataListId, value);
        }

        public string DataListTable
        {
            get => dataListTable;
            set => SetProperty(ref dataListTable, value);
        }

        public string DisplayMemberColumn
        {
            get => displayMemberColumn;
            set => SetProperty(ref displayMemberColumn, value);
        }

        public string ValueColumn
        {
            get => valueColumn;
            set => SetProperty(ref valueColumn, value);
        }

        public string DefaultValueColumn
        {
            get => defaultValueColumn;
            set => SetProperty(ref defaultValueColumn, value);
        }

        public string SortationOrderColumn
        {
            get => sortationOrderColumn;
            set => SetProperty(ref sortationOrderColumn, value);
        }

        public string WhereClause
        {
            get => whereClause;
            set => SetProperty(ref whereClause, value);
        }

        public string DataListHash
        {
            get => dataListHash;
            set => SetProperty(ref dataListHash, value);
        }
        public DateTimeOffset CreatedAt
        {
            get => createdAt;
            set => SetProperty(ref createdAt, value);
        }

        public DateTimeOffset? DeletedAt
        {
            get => deletedAt;
            set => SetProperty(ref deletedAt, value);
        }

        public Guid? Id
        {
            get => id;
            set => SetProperty(ref id, value);
        }

        public DateTimeOffset ModifiedAt
        {
            get => modifiedAt;
            set => SetProperty(ref modifiedAt, value);
        }

        public Guid ReferenceId
        {
            get => referenceId;
            set => SetProperty(ref referenceId, value);
        }

        public object Parent
        {
            get => parent;
            set => SetProperty(ref parent, value);
        }
        #endregion
        #region Data

        private Guid? dataListId;
        private string dataListTable;
        private string displayMemberColumn;
        private string valueColumn;
        private string defaultValueColumn;
        private string sortationOrderColumn;
        private string whereClause;
        private string dataListHash;
        private DateTimeOffset createdAt;
        private DateTimeOffset? deletedAt;
        private Guid? id;
        private DateTimeOffset modifiedAt;
        private Guid referenceId;
        private object parent;
        #endregion
        #region Constructors

        public DataListMapping()
        {
            // A new mapping starts with ModifiedAt equal to CreatedAt, so it reads as never
            // edited.
            CreatedAt = DateTimeOffset.Now;
            ModifiedAt = CreatedAt;
            // The handler is attached only after the timestamps are set, so these initial
            // assignments do not reach ProofIsChanged.
            PropertyChanged += ProofIsChanged;
        }
        #endregion

        #region Methods

        /// <summary>
        /// Compares the six strings with ordinal ==, so two nulls match, but a null and an empty
        /// string do not; DataListId, Id, ReferenceId, DataListHash, Parent and all timestamps are
        /// ignored.
        /// </summary>
        public bool Equals(DataListMapping other)
        {
            return other != null && DataListTable == other.DataListTable && DisplayMemberColumn == other.DisplayMemberColumn
                   && ValueColumn == other.ValueColumn && DefaultValueColumn == other.DefaultValueColumn
                   && SortationOrderColumn == other.SortationOrderColumn && WhereClause == other.WhereClause;
        }

        public static bool operator ==(DataListMapping obj1, DataListMapping obj2)
        {
            // ReferenceEquals returns true when both sides are null; if only one is null, the
            // pattern checks return false before Equals is called, so a == null never throws.
            return ReferenceEquals(obj1, obj2) || (obj1 is { } && obj2 is { } && obj1.Equals(obj2));
        }

        public static bool operator !=(DataListMapping obj1, DataListMapping obj2)
        {
            return !(obj1 == obj2);
        }

        /// <summary>
        /// Prüft, welche Eigenschaft geändert wurde und stempelt entsprechend das geänderte Datum ab
        /// </summary>
        /// <param name="sender">Objekt welches die Eigenschaft geändert hat</param>
        /// <param name="e">Informationen welche Eigenschaft geändert wurde</param>
        private void ProofIsChanged(object sender, System.ComponentModel.PropertyChangedEventArgs e)
        {
            // DataListId, DataListHash, Id, ReferenceId, Parent and CreatedAt are not listed here,
            // so changing them leaves ModifiedAt unchanged.
            switch (e.PropertyName)
            {
                case nameof(DataListTable):
                case nameof(DisplayMemberColumn):
                case nameof(ValueColumn):
                case nameof(DefaultValueColumn):
                case nameof(SortationOrderColumn):
                case nameof(WhereClause):
                case nameof(DeletedAt):
                    // Setting ModifiedAt raises PropertyChanged again and re-enters this handler,
                    // but ModifiedAt is not a case label, so the recursion stops after one pass.
                    ModifiedAt = DateTimeOffset.Now;
                    break;
            }
        }
        #endregion
    }
}
