/*
 * Holds a geographic waypoint as a change-notifying model whose hand-written setters raise
 * PropertyChanged only when the value really changes. Paired ShouldSerialize methods, which
 * Json.NET calls by naming convention, leave unset Altitude, LocationName, Symbol, TimeStamp and
 * Type out of the JSON. The constructor stamps CreatedAt and ModifiedAt and subscribes
 * ProofIsChanged, which refreshes ModifiedAt whenever a location or descriptive property changes.
 */
using System;
using System.Collections.Generic;
using DalnoFen.Interfaces.Tasks;

namespace DalnoFen.Models.Tasks
{
    public class Waypoint : NotifyBase, IWaypoint
    {
        private double _accuracy;

        public double Accuracy
        {
            get { return _accuracy; }
            set
            {
                // Doubles are compared exactly; because NaN never equals itself, assigning NaN
                // over NaN raises the event again and refreshes ModifiedAt.
                if (_accuracy == value) return;
                _accuracy = value;
                OnPropertyChanged();
            }
        }

        private double _altitude;

        public double Altitude
        {
            get { return _altitude; }
            set
            {
                if (_altitude == value) return;
                _altitude = value;
                OnPropertyChanged();
            }
        }

        /// <summary>
        /// An altitude of 0 counts as unset and is left out of the JSON.
        /// </summary>
        public bool ShouldSerializeAltitude()
        {
            // -0.0 also equals 0 and is omitted, while NaN is not equal to 0 and is written.
            return Altitude != 0;
        }

        /// <summary>
        /// Unlike Altitude, the properties CreatedAt, DeletedAt, Id, Accuracy, Latitude, Longitude,
        /// ModifiedAt and ReferenceId have no ShouldSerialize method, so a latitude or longitude of
        /// 0 is not filtered out by this class.
        /// </summary>
        private DateTimeOffset _createdAt;

        public DateTimeOffset CreatedAt
        {
            get { return _createdAt; }
            set
            {
                if (DateTimeOffset.Equals(_createdAt, value)) return;
                _createdAt = value;
                OnPropertyChanged();
            }
        }

        private DateTimeOffset? _deletedAt;

        public DateTimeOffset? DeletedAt
        {
            get { return _deletedAt; }
            set
            {
                if (Nullable.Equals(_deletedAt, value)) return;
                _deletedAt = value;
                OnPropertyChanged();
            }
        }

        private Guid? _id;

        public Guid? Id
        {
            get { return _id; }
            set
            {
                if (Nullable.Equals(_id, value)) return;
                _id = value;
                OnPropertyChanged();
            }
        }


        private double _latitude;

        public double Latitude
        {
            get { return _latitude; }
            set
            {
                if (_latitude == value) return;
                _latitude = value;
                OnPropertyChanged();
            }
        }

        private string _locationName;

        public string LocationName
        {
            get { return _locationName; }
            set
            {
                if (string.Equals(_locationName, value, StringComparison.Ordinal)) return;
                _locationName = value;
                OnPropertyChanged();
            }
        }

        private DateTimeOffset _modifiedAt;

        public DateTimeOffset ModifiedAt
        {
            get { return _modifiedAt; }
            set
            {
                if (DateTimeOffset.Equals(_modifiedAt, value)) return;
                _modifiedAt = value;
                OnPropertyChanged();
            }
        }

        public bool ShouldSerializeLocationName()
        {
            // Null, empty and whitespace-only names such as "  " are omitted; any other text is
            // written unchanged.
            return !string.IsNullOrWhiteSpace(LocationName);
        }

        private double _longitude;

        public double Longitude
        {
            get { return _longitude; }
            set
            {
                if (_longitude == value) return;
                _longitude = value;
                OnPropertyChanged();
            }
        }

        private Guid _referenceId;

        public Guid ReferenceId
        {
            get { return _referenceId; }
            set
            {
                if (_referenceId == value) return;
                _referenceId = value;
                OnPropertyChanged();
            }
        }

        private string _symbol;

        public string Symbol
        {
            get { return _symbol; }
            set
            {
                if (string.Equals(_symbol, value, StringComparison.Ordinal)) return;
                _symbol = value;
                OnPropertyChanged();
            }
        }

        public bool ShouldSerializeSymbol()
        {
            return !string.IsNullOrWhiteSpace(Symbol);
        }

        private DateTimeOffset _timeStamp;

        public DateTimeOffset TimeStamp
        {
            get { return _timeStamp; }
            set
            {
                if (DateTimeOffset.Equals(_timeStamp, value)) return;
                _timeStamp = value;
                OnPropertyChanged();
            }
        }

        public bool ShouldSerializeTimeStamp()
        {
            // The default value equals DateTimeOffset.MinValue, so a waypoint whose TimeStamp was
            // never set leaves it out of the JSON.
            return TimeStamp != default(DateTimeOffset);
        }

        private string _type;

        public string Type
        {
            get { return _type; }
            set
            {
                if (string.Equals(_type, value, StringComparison.Ordinal)) return;
                _type = value;
                OnPropertyChanged();
            }
        }

        public bool ShouldSerializeType()
        {
            // Same whitespace rule as LocationName and Symbol.
            return !string.IsNullOrWhiteSpace(Type);
        }

        /// <summary>
        /// Initializes a new instance of the <see cref="T:DalnoFen.Models.Tasks.Waypoint" />
        /// class.
        /// </summary>
        public Waypoint()
        {
            CreatedAt = DateTimeOffset.Now;
            // Now is read once so CreatedAt and ModifiedAt start identical; these sets happen
            // before ProofIsChanged is subscribed.
            ModifiedAt = CreatedAt;

            // Subscribe to proof ChangedState-Event
            PropertyChanged += ProofIsChanged;
        }

        /// <summary>
        /// The == operator.
        /// </summary>
        /// <returns>The operator.</returns>
        /// <param name="obj1">Object 1.</param>
        /// <param name="obj2">Object 2.</param>
        public static bool operator ==(Waypoint obj1, Waypoint obj2)
        {
            // The generic comparer does not go through this operator, so there is no recursion. It
            // returns true for two nulls and false for one null without calling Equals, so either
            // operand may be null; otherwise it calls the type's Equals.
            return EqualityComparer<Waypoint>.Default.Equals(obj1, obj2);
        }

        /// <summary>
        /// The != operator.
        /// </summary>
        /// <returns>Returns the result of the operator.</returns>
        /// <param name="obj1">Object.</param>
        /// <param name="obj2">Object.</param>
        public static bool operator !=(Waypoint obj1, Waypoint obj2)
        {
            return !(obj1 == obj2);
        }

        /// <summary>
        /// Uses nameof, so renaming a listed property keeps the match. CreatedAt, Id, ReferenceId
        /// and ModifiedAt are not listed; setting ModifiedAt here re-enters this handler and falls
        /// to the default case, so no loop occurs.
        /// </summary>
        private void ProofIsChanged(object sender, System.ComponentModel.PropertyChangedEventArgs e)
        {
            switch (e.PropertyName)
            {
                case nameof(Accuracy):
                case nameof(Altitude):
                case nameof(DeletedAt):
                case nameof(Latitude):
                case nameof(LocationName):
                case nameof(Longitude):
                case nameof(Symbol):
                case nameof(TimeStamp):
                case nameof(Type):
                    ModifiedAt = DateTimeOffset.Now;
                    break;
                default:
                    break;
            }
        }
    }
}
