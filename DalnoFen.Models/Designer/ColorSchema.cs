/*
 * Holds a named set of colors, a variation value and audit fields, each behind a setter that skips
 * unchanged values and otherwise raises a change notification. The constructor stamps CreatedAt
 * and ModifiedAt, then subscribes ProofIsChanged to the object's own PropertyChanged event. From
 * then on, any change to the title, a color, the variation or DeletedAt moves ModifiedAt to the
 * current time. Changes to CreatedAt, ReferenceId, Id and ModifiedAt itself are not listed and
 * leave ModifiedAt alone, which also keeps the handler from re-entering itself when it writes
 * ModifiedAt.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Drawing;
using DalnoFen.Interfaces.Designer;

namespace DalnoFen.Models.Designer
{
    public class ColorSchema : NotifyBase, IColorSchema
    {
        private DateTimeOffset _createdAt;
        private DateTimeOffset? _deletedAt;
        private DateTimeOffset _modifiedAt;
        private Guid _referenceId;
        private Guid? _id;
        private Color _errorColor;
        private Color _navigationFontColor;
        private Color _schemaColor1;
        private Color _schemaColor2;
        private Color _schemaColor3;
        private Color _schemaFontColor1;
        private Color _schemaFontColor2;
        private Color _schemaFontColor3;
        private double _standardColorVariation;
        private string _title;
        private Color _validationColorFail;
        private Color _validationColorSuccess;

        #region interface parts

        public DateTimeOffset CreatedAt
        {
            get => _createdAt;
            set
            {
                // DateTimeOffset.Equals compares the UTC instant, so 12:00 at +01:00 and 11:00 at
                // +00:00 count as the same value and no notification is raised even though the
                // offset differs.
                if (DateTimeOffset.Equals(_createdAt, value)) return;
                _createdAt = value;
                OnPropertyChanged();
            }
        }
        public DateTimeOffset? DeletedAt
        {
            get => _deletedAt;
            set
            {
                // Nullable.Equals treats two nulls as equal and a null against a value as
                // different, so clearing DeletedAt notifies once and clearing it again does
                // nothing.
                if (Nullable.Equals(_deletedAt, value)) return;
                _deletedAt = value;
                OnPropertyChanged();
            }
        }
        public DateTimeOffset ModifiedAt
        {
            get => _modifiedAt;
            set
            {
                if (DateTimeOffset.Equals(_modifiedAt, value)) return;
                _modifiedAt = value;
                OnPropertyChanged();
            }
        }
        public Guid ReferenceId
        {
            get => _referenceId;
            set
            {
                if (_referenceId == value) return;
                _referenceId = value;
                OnPropertyChanged();
            }
        }

        public Guid? Id
        {
            get => _id;
            set
            {
                if (Nullable.Equals(_id, value)) return;
                _id = value;
                OnPropertyChanged();
            }
        }

        public Color ErrorColor
        {
            get => _errorColor;
            set
            {
                // System.Drawing.Color equality, here and in the other color setters, also
                // compares name and known-color state, so a named color and an unnamed one with
                // identical ARGB values count as different and raise a notification.
                if (_errorColor == value) return;
                _errorColor = value;
                OnPropertyChanged();
            }
        }
        public Color NavigationFontColor
        {
            get => _navigationFontColor;
            set
            {
                if (_navigationFontColor == value) return;
                _navigationFontColor = value;
                OnPropertyChanged();
            }
        }
        public Color SchemaColor1
        {
            get => _schemaColor1;
            set
            {
                if (_schemaColor1 == value) return;
                _schemaColor1 = value;
                OnPropertyChanged();
            }
        }
        public Color SchemaColor2
        {
            get => _schemaColor2;
            set
            {
                if (_schemaColor2 == value) return;
                _schemaColor2 = value;
                OnPropertyChanged();
            }
        }
        public Color SchemaColor3
        {
            get => _schemaColor3;
            set
            {
                if (_schemaColor3 == value) return;
                _schemaColor3 = value;
                OnPropertyChanged();
            }
        }
        public Color SchemaFontColor1
        {
            get => _schemaFontColor1;
            set
            {
                if (_schemaFontColor1 == value) return;
                _schemaFontColor1 = value;
                OnPropertyChanged();
            }
        }
        public Color SchemaFontColor2
        {
            get => _schemaFontColor2;
            set
            {
                if (_schemaFontColor2 == value) return;
                _schemaFontColor2 = value;
                OnPropertyChanged();
            }
        }
        public Color SchemaFontColor3
        {
            get => _schemaFontColor3;
            set
            {
                if (_schemaFontColor3 == value) return;
                _schemaFontColor3 = value;
                OnPropertyChanged();
            }
        }
        public double StandardColorVariation
        {
            get => _standardColorVariation;
            set
            {
                // Plain double comparison: NaN never equals itself, so assigning NaN while the
                // field already holds NaN still raises a notification and, through ProofIsChanged,
                // updates ModifiedAt.
                if (_standardColorVariation == value) return;
                _standardColorVariation = value;
                OnPropertyChanged();
            }
        }
        public string Title
        {
            get => _title;
            set
            {
                // string.Equals is ordinal and null-aware: null to null is no change, while null
                // to an empty string is one.
                if (string.Equals(_title, value)) return;
                _title = value;
                OnPropertyChanged();
            }
        }
        public Color ValidationColorFail
        {
            get => _validationColorFail;
            set
            {
                if (_validationColorFail == value) return;
                _validationColorFail = value;
                OnPropertyChanged();
            }
        }
        public Color ValidationColorSuccess
        {
            get => _validationColorSuccess;
            set
            {
                if (_validationColorSuccess == value) return;
                _validationColorSuccess = value;
                OnPropertyChanged();
            }
        }



        #endregion

        public ColorSchema()
        {
            CreatedAt = DateTimeOffset.Now;
            // Both stamps are set before the handler is attached below, so construction leaves
            // ModifiedAt equal to CreatedAt instead of having ProofIsChanged overwrite it.
            ModifiedAt = CreatedAt;
            PropertyChanged += ProofIsChanged;
        }


        /// <summary>
        /// EqualityComparer&lt;ColorSchema&gt;.Default returns true for two nulls and false when
        /// only one side is null, and otherwise defers to the instance's Equals.
        /// </summary>
        public static bool operator ==(ColorSchema obj1, ColorSchema obj2) => EqualityComparer<ColorSchema>.Default.Equals(obj1, obj2);

        public static bool operator !=(ColorSchema obj1, ColorSchema obj2) => !(obj1 == obj2);

        /// <summary>
        /// Only the listed names bump ModifiedAt, so a new editable property must be added here to
        /// be stamped. Writing ModifiedAt raises another notification, which falls through the
        /// switch untouched.
        /// </summary>
        private void ProofIsChanged(object sender, PropertyChangedEventArgs e)
        {
            switch (e.PropertyName)
            {
                case nameof(Title):
                case nameof(SchemaColor1):
                case nameof(SchemaColor2):
                case nameof(SchemaColor3):
                case nameof(SchemaFontColor1):
                case nameof(SchemaFontColor2):
                case nameof(SchemaFontColor3):
                case nameof(NavigationFontColor):
                case nameof(ErrorColor):
                case nameof(StandardColorVariation):
                case nameof(ValidationColorFail):
                case nameof(ValidationColorSuccess):
                case nameof(DeletedAt):
                    ModifiedAt = DateTimeOffset.Now;
                    break;
            }
        }
    }
}
