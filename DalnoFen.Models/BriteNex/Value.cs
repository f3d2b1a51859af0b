/*
 * Two observable model classes whose setters notify only when the stored value actually differs,
 * and which refresh ModifiedAt when one of a chosen set of properties changes. Each constructor
 * sets CreatedAt and ModifiedAt to the same moment and then attaches its own ProofIsChanged
 * handler to PropertyChanged. That handler watches the property names passed through
 * OnPropertyChanged and restamps ModifiedAt. Equality is by content: identity fields and
 * timestamps are left out, and the == operators route to the typed Equals overloads.
 * VisibilityCondition also hands changes to its Conditions list to ModificationHelper.
 */
using DalnoFen.Interfaces;
using DalnoFen.Interfaces.BriteNex;
using DalnoFen.Types;
using Newtonsoft.Json;
using System;
using System.Collections.Generic;
using System.ComponentModel;

namespace DalnoFen.Models.BriteNex
{
    /// <summary>
    /// Equality for this class covers the content fields only, so two instances with different Id,
    /// ReferenceId or timestamps can still compare equal.
    /// </summary>
    public class Value : NotifyBase, IValue
    {
        private DateTimeOffset _CreatedAt;
        private DateTimeOffset? _DeletedAt;
        private DateTimeOffset _ModifiedAt;
        private Guid _ReferenceId;
        private Guid? _Id;
        private string _Content;
        private Guid _Goto;
        private bool _IsDefault;
        private string _Target;
        private string _Text;
        private string _CustomData;
        private bool _IsPreview;
        private bool _IsSearch;
        private ITextStyle _LabelStyle;

        public DateTimeOffset CreatedAt
        {
            get { return _CreatedAt; }
            set
            {
                // The early return means assigning the current value raises no notification, so a
                // no-op assignment never moves ModifiedAt.
                if (DateTimeOffset.Equals(_CreatedAt, value)) return;
                _CreatedAt = value;
                OnPropertyChanged(nameof(CreatedAt));
            }
        }
        public DateTimeOffset? DeletedAt
        {
            get { return _DeletedAt; }
            set
            {
                // Nullable.Equals treats two nulls as equal, so clearing an already-null DeletedAt
                // raises nothing.
                if (Nullable.Equals(_DeletedAt, value)) return;
                _DeletedAt = value;
                OnPropertyChanged(nameof(DeletedAt));
            }
        }
        public DateTimeOffset ModifiedAt
        {
            get { return _ModifiedAt; }
            set
            {
                // This setter notifies like the others, but ProofIsChanged has no case for
                // ModifiedAt, so restamping it does not loop back into another restamp.
                if (DateTimeOffset.Equals(_ModifiedAt, value)) return;
                _ModifiedAt = value;
                OnPropertyChanged(nameof(ModifiedAt));
            }
        }
        public Guid ReferenceId
        {
            get { return _ReferenceId; }
            set
            {
                // ReferenceId is not among the names ProofIsChanged reacts to, so changing it
                // leaves ModifiedAt untouched.
                if (_ReferenceId == value) return;
                _ReferenceId = value;
                OnPropertyChanged(nameof(ReferenceId));
            }
        }
        public Guid? Id
        {
            get { return _Id; }
            set
            {
                if (Nullable.Equals(_Id, value)) return;
                _Id = value;
                OnPropertyChanged(nameof(Id));
            }
        }
        public string Content
        {
            get { return _Content; }
            set
            {
                // Ordinal comparison counts a change of letter case as a change, and null versus
                // the empty string also counts as a change.
                if (string.Equals(_Content, value, StringComparison.Ordinal)) return;
                _Content = value;
                OnPropertyChanged(nameof(Content));
            }
        }
        public Guid Goto
        {
            get { return _Goto; }
            set
            {
                if (_Goto == value) return;
                _Goto = value;
                OnPropertyChanged(nameof(Goto));
            }
        }
        public bool IsDefault
        {
            get { return _IsDefault; }
            set
            {
                if (_IsDefault == value) return;
                _IsDefault = value;
                OnPropertyChanged(nameof(IsDefault));
            }
        }
        public string Target
        {
            get { return _Target; }
            set
            {
                if (string.Equals(_Target, value, StringComparison.Ordinal)) return;
                _Target = value;
                OnPropertyChanged(nameof(Target));
            }
        }
        public string Text
        {
            get { return _Text; }
            set
            {
                if (string.Equals(_Text, value, StringComparison.Ordinal)) return;
                _Text = value;
                OnPropertyChanged(nameof(Text));
            }
        }
        public string CustomData
        {
            get { return _CustomData; }
            set
            {
                if (string.Equals(_CustomData, value, StringComparison.Ordinal)) return;
                _CustomData = value;
                OnPropertyChanged(nameof(CustomData));
            }
        }
        public bool IsPreview
        {
            get { return _IsPreview; }
            set
            {
                if (_IsPreview == value) return;
                _IsPreview = value;
                OnPropertyChanged(nameof(IsPreview));
            }
        }
        public bool IsSearch
        {
            get { return _IsSearch; }
            set
            {
                if (_IsSearch == value) return;
                _IsSearch = value;
                OnPropertyChanged(nameof(IsSearch));
            }
        }
        /// <summary>
        /// The interface-typed property goes through JsonInterfaceConverter, parameterized with
        /// TextStyle, during JSON serialization.
        /// </summary>
        [JsonConverter(typeof(JsonInterfaceConverter<ITextStyle, TextStyle>))]
        [JsonProperty]
        public ITextStyle LabelStyle
        {
            get { return _LabelStyle; }
            set
            {
                // The static object.Equals returns true when both references are null or the same
                // reference; otherwise it defers to the style's own Equals.
                if (Equals(_LabelStyle, value)) return;
                _LabelStyle = value;
                OnPropertyChanged(nameof(LabelStyle));
            }
        }

        /// <summary>
        /// ModifiedAt starts equal to CreatedAt, and the handler is attached only after both are
        /// set.
        /// </summary>
        public Value() : base()
        {
            CreatedAt = DateTimeOffset.Now;
            ModifiedAt = CreatedAt;
            PropertyChanged += ProofIsChanged;
        }

        /// <summary>
        /// Compares the content fields only, leaving out Id, ReferenceId, CreatedAt, ModifiedAt and
        /// DeletedAt. String fields use == (ordinal), and LabelStyle uses the default equality
        /// comparer, which tolerates nulls.
        /// </summary>
        public bool Equals(Value other)
        {
            return other != null &&
                    Content == other.Content &&
                    CustomData == other.CustomData &&
                    Goto == other.Goto &&
                    IsDefault == other.IsDefault &&
                    Target == other.Target &&
                    Text == other.Text &&
                    IsSearch == other.IsSearch &&
                    IsPreview == other.IsPreview &&
                    EqualityComparer<ITextStyle>.Default.Equals(LabelStyle, other.LabelStyle);
        }

        public static bool operator ==(Value obj1, Value obj2)
        {
            // ReferenceEquals makes null == null true. The is { } checks stop a null operand from
            // reaching Equals, so null == instance is false.
            return ReferenceEquals(obj1, obj2) || (obj1 is { } && obj2 is { } && obj1.Equals(obj2));
        }

        public static bool operator !=(Value obj1, Value obj2)
        {
            return !(obj1 == obj2);
        }

        /// <summary>
        /// Restamps ModifiedAt when one of the listed content properties changes. DeletedAt is
        /// included, so a soft delete counts as a modification. For example, changing Text from "a"
        /// to "b" sets ModifiedAt to the current time, while changing Id or ReferenceId does not.
        /// </summary>
        private void ProofIsChanged(object sender, PropertyChangedEventArgs e)
        {
            switch (e.PropertyName)
            {
                case nameof(Content):
                case nameof(CustomData):
                case nameof(DeletedAt):
                case nameof(Goto):
                case nameof(IsDefault):
                case nameof(Target):
                case nameof(Text):
                case nameof(IsPreview):
                case nameof(IsSearch):
                case nameof(LabelStyle):
                    // This assignment raises its own ModifiedAt notification, which matches no
                    // case here and ends the chain.
                    ModifiedAt = DateTimeOffset.Now;
                    break;
            }
        }
    }

    /// <summary>
    /// Holds visibility and enabled flags, a link type and an ordered list of conditions. Equality
    /// covers the flags, the link and the list, element by element.
    /// </summary>
    public class VisibilityCondition : NotifyBase, IVisibilityCondition
    {
        private bool _IsUIOnly;
        private LinkTypeEnum _Link;
        private DateTimeOffset _CreatedAt;
        private DateTimeOffset? _DeletedAt;
        private Guid? _Id;
        private DateTimeOffset _ModifiedAt;
        private Guid _ReferenceId;

        /// <summary>
        /// The backing field starts as true through its initializer further down.
        /// </summary>
        public bool IsVisible
        {
            get { return _IsVisible; }
            set
            {
                if (_IsVisible == value) return;
                _IsVisible = value;
                OnPropertyChanged(nameof(IsVisible));
            }
        }
        public bool IsUIOnly
        {
            get { return _IsUIOnly; }
            set
            {
                if (_IsUIOnly == value) return;
                _IsUIOnly = value;
                OnPropertyChanged(nameof(IsUIOnly));
            }
        }
        public LinkTypeEnum Link
        {
            get { return _Link; }
            set
            {
                if (_Link == value) return;
                _Link = value;
                OnPropertyChanged(nameof(Link));
            }
        }
        public DateTimeOffset CreatedAt
        {
            get { return _CreatedAt; }
            set
            {
                if (DateTimeOffset.Equals(_CreatedAt, value)) return;
                _CreatedAt = value;
                OnPropertyChanged(nameof(CreatedAt));
            }
        }
        public DateTimeOffset? DeletedAt
        {
            get { return _DeletedAt; }
            set
            {
                if (Nullable.Equals(_DeletedAt, value)) return;
                _DeletedAt = value;
                OnPropertyChanged(nameof(DeletedAt));
            }
        }
        public Guid? Id
        {
            get { return _Id; }
            set
            {
                if (Nullable.Equals(_Id, value)) return;
                _Id = value;
                OnPropertyChanged(nameof(Id));
            }
        }
        public DateTimeOffset ModifiedAt
        {
            get { return _ModifiedAt; }
            set
            {
                if (DateTimeOffset.Equals(_ModifiedAt, value)) return;
                _ModifiedAt = value;
                OnPropertyChanged(nameof(ModifiedAt));
            }
        }
        public Guid ReferenceId
        {
            get { return _ReferenceId; }
            set
            {
                if (_ReferenceId == value) return;
                _ReferenceId = value;
                OnPropertyChanged(nameof(ReferenceId));
            }
        }
        /// <summary>
        /// The property has no setter, so the ObservableCollection created here stays the instance
        /// whose CollectionChanged the constructor subscribes to. JSON items are handled by
        /// JsonInterfaceConverter, parameterized with Condition.
        /// </summary>
        [JsonProperty(ItemConverterType = typeof(JsonInterfaceConverter<ICondition, Condition>))]
        public IList<ICondition> Conditions { get; } = new System.Collections.ObjectModel.ObservableCollection<ICondition>();

        public bool IsEnabled
        {
            get { return _IsEnabled; }
            set
            {
                if (_IsEnabled == value) return;
                _IsEnabled = value;
                OnPropertyChanged(nameof(IsEnabled));
            }
        }

        /// <summary>
        /// Both flags start as true; field initializers run before the constructor body even though
        /// they are declared after the properties.
        /// </summary>
        private bool _IsVisible = true;
        private bool _IsEnabled = true;

        /// <summary>
        /// The timestamps are set before ProofIsChanged is attached, matching the order used for
        /// Value.
        /// </summary>
        public VisibilityCondition()
        {
            CreatedAt = DateTimeOffset.Now;
            ModifiedAt = CreatedAt;
            PropertyChanged += ProofIsChanged;

            (Conditions as System.Collections.ObjectModel.ObservableCollection<ICondition>).CollectionChanged +=
                (sender, args) =>
                {
                    // Every add, remove or replace in Conditions is passed to ModificationHelper
                    // together with this owner, because ProofIsChanged only sees property
                    // notifications.
                    ModificationHelper.CollectionChanged(sender, args, this);
                };
        }

        /// <summary>
        /// Compares IsVisible, IsUIOnly, IsEnabled and Link, then requires equal condition counts
        /// before comparing elements. Id, ReferenceId and the timestamps are left out.
        /// </summary>
        public bool Equals(VisibilityCondition other)
        {
            bool result = other != null &&
                            IsVisible == other.IsVisible &&
                            IsUIOnly == other.IsUIOnly &&
                            IsEnabled == other.IsEnabled &&
                            Link == other.Link &&
                            Conditions.Count == other.Conditions.Count;
            // The loop body is empty: each pass stores the result of comparing element i and then
            // increments i, and the header test stops at the first mismatch. For example, with two
            // conditions on each side where the first pair matches and the second differs, result
            // ends false after i reaches 2. Order matters, so the same conditions in a different
            // order compare unequal.
            for (int i = 0; result && i < Conditions.Count; result = Conditions[i].Equals(other.Conditions[i]), i++) ;
            return result;
        }

        public static bool operator ==(VisibilityCondition obj1, VisibilityCondition obj2)
        {
            // Same null handling as for Value: two nulls are equal, and one null is never equal to
            // an instance.
            return ReferenceEquals(obj1, obj2) || (obj1 is { } && obj2 is { } && obj1.Equals(obj2));
        }

        public static bool operator !=(VisibilityCondition obj1, VisibilityCondition obj2)
        {
            return !(obj1 == obj2);
        }

        /// <summary>
        /// Only the four flag properties restamp ModifiedAt here; unlike Value, a DeletedAt change
        /// does not, and list changes go through the collection handler instead.
        /// </summary>
        private void ProofIsChanged(object sender, PropertyChangedEventArgs e)
        {
            switch (e.PropertyName)
            {
                case nameof(IsVisible):
                case nameof(IsUIOnly):
                case nameof(IsEnabled):
                case nameof(Link):
                    ModifiedAt = DateTimeOffset.Now;
                    break;
            }
        }
    }
}
