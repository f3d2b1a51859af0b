/*
 * Keeps a table of column and row values together with creation, modification and deletion times
 * and two identifiers. Each property setter ignores a value equal to the current one and otherwise
 * reports the change through OnPropertyChanged. The constructor wires the class's own
 * PropertyChanged event to ProofIsChanged, which stamps ModifiedAt when DeletedAt changes. It also
 * hands every add, remove or replace in Columns or Rows to ModificationHelper.CollectionChanged
 * along with this instance. Equality looks only at the column and row contents, compared position
 * by position.
 */
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.ComponentModel;
using DalnoFen.Interfaces;
using DalnoFen.Interfaces.BriteNex;
using DalnoFen.Models.BriteNex;
using Newtonsoft.Json;

namespace DalnoFen.Models
{
    public class TableData : NotifyBase, ITableData
    {
        private DateTimeOffset _createdAt;
        private DateTimeOffset? _deletedAt;
        private Guid? _id;
        private DateTimeOffset _modifiedAt;
        private Guid _referenceId;

        /// <summary>
        /// The initial timestamps are assigned before ProofIsChanged is subscribed, so creating an
        /// object never counts as a modification; afterwards CreatedAt and ModifiedAt start out
        /// identical.
        /// </summary>
        public TableData()
        {
            CreatedAt = DateTimeOffset.Now;
            ModifiedAt = CreatedAt;
            PropertyChanged += ProofIsChanged;
            // The field initializers have already created both collections, so these checks pass
            // unless the initializers are changed to another IList type, in which case collection
            // edits would no longer be reported.
            if (Columns is ObservableCollection<IValue> columns)
                columns.CollectionChanged += (sender, args) => ModificationHelper.CollectionChanged(sender, args, this);
            if (Rows is ObservableCollection<IValue> rows)
                rows.CollectionChanged += (sender, args) => ModificationHelper.CollectionChanged(sender, args, this);
        }

        /// <summary>
        /// The items are typed as the IValue interface, so each one is read and written through the
        /// item converter, with IValue and Value as its type arguments. The list has no setter, so
        /// deserialization fills the existing collection and keeps the handlers attached in the
        /// constructor.
        /// </summary>
        [JsonProperty(ItemConverterType = typeof(JsonInterfaceConverter<IValue, Value>))]
        public IList<IValue> Columns { get; } = new ObservableCollection<IValue>();

        [JsonProperty(ItemConverterType = typeof(JsonInterfaceConverter<IValue, Value>))]
        public IList<IValue> Rows { get; } = new ObservableCollection<IValue>();

        public DateTimeOffset CreatedAt
        {
            get => _createdAt;
            set
            {
                if (_createdAt == value)
                    return;

                _createdAt = value;
                OnPropertyChanged(nameof(CreatedAt));
            }
        }

        public DateTimeOffset? DeletedAt
        {
            get => _deletedAt;
            set
            {
                // Assigning the same value, including null over null, raises nothing, so
                // ModifiedAt is not stamped again.
                if (_deletedAt == value)
                    return;

                _deletedAt = value;
                OnPropertyChanged(nameof(DeletedAt));
            }
        }

        public Guid? Id
        {
            get => _id;
            set
            {
                if (_id == value)
                    return;

                _id = value;
                OnPropertyChanged(nameof(Id));
            }
        }

        public DateTimeOffset ModifiedAt
        {
            get => _modifiedAt;
            set
            {
                if (_modifiedAt == value)
                    return;

                _modifiedAt = value;
                OnPropertyChanged(nameof(ModifiedAt));
            }
        }

        public Guid ReferenceId
        {
            get => _referenceId;
            set
            {
                if (ReferenceId == value)
                    return;

                _referenceId = value;
                OnPropertyChanged(nameof(ReferenceId));
            }
        }

        /// <summary>
        /// Both tables must hold the same number of columns and rows, and each element must equal
        /// the element at the same index in the other table. Order matters: columns [a, b] against
        /// [b, a] are unequal. Id, ReferenceId and every timestamp are ignored, and a null other
        /// gives false.
        /// </summary>
        public bool Equals(TableData other)
        {
            var majorSimilarity = other is { } &&
                                  Columns.Count == other.Columns.Count &&
                                  Rows.Count == other.Rows.Count;

            for (var i = 0; majorSimilarity && i < Columns.Count; i++)
            {
                majorSimilarity = Columns[i].Equals(other.Columns[i]);
            }

            for (var i = 0; majorSimilarity && i < Rows.Count; i++)
            {
                majorSimilarity = Rows[i].Equals(other.Rows[i]);
            }

            return majorSimilarity;
        }

        /// <summary>
        /// Two nulls are equal, one null against an instance is unequal, and otherwise the result
        /// comes from Equals.
        /// </summary>
        public static bool operator ==(TableData obj1, TableData obj2)
            => ReferenceEquals(obj1, obj2) || (obj1 is { } && obj2 is { } && obj1.Equals(obj2));

        public static bool operator !=(TableData obj1, TableData obj2)
            => !(obj1 == obj2);

        /// <summary>
        /// Only a DeletedAt change counts, so setting DeletedAt from null to a time, or back to
        /// null, moves ModifiedAt to the current time.
        /// </summary>
        private void ProofIsChanged(object sender, PropertyChangedEventArgs e)
        {
            if (e.PropertyName == nameof(DeletedAt))
                ModifiedAt = DateTimeOffset.Now;
        }
    }
}
