using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Drawing;
using DalnoFen.Interfaces.Designer;

namespace DalnoFen.Models.Designer
{
    public class ColorSchema : NotifyBase, IColorSchema
    {
        private DateTimeOffset Backing_CreatedAt;
        private DateTimeOffset? Backing_DeletedAt;
        private DateTimeOffset Backing_ModifiedAt;
        private Guid Backing_ReferenceId;
        private Guid? Backing_Id;
        private Color Backing_ErrorColor;
        private Color Backing_NavigationFontColor;
        private Color Backing_SchemaColor1;
        private Color Backing_SchemaColor2;
        private Color Backing_SchemaColor3;
        private Color Backing_SchemaFontColor1;
        private Color Backing_SchemaFontColor2;
        private Color Backing_SchemaFontColor3;
        private double Backing_StandardColorVariation;
        private string Backing_Title;
        private Color Backing_ValidationColorFail;
        private Color Backing_ValidationColorSuccess;

        #region interface parts

        public DateTimeOffset CreatedAt
        {
            get => Backing_CreatedAt;
            set
            {
                // DateTimeOffset.Equals compares the instant, so 12:00 +00:00 and 14:00 +02:00 are
                // equal and switching only the offset raises no event.
                if (DateTimeOffset.Equals(Backing_CreatedAt, value)) return;
                Backing_CreatedAt = value;
                OnPropertyChanged();
            }
        }
        public DateTimeOffset? DeletedAt
        {
            get => Backing_DeletedAt;
            set
            {
                // Nullable.Equals treats two nulls as equal, so clearing an already cleared
                // DeletedAt raises nothing.
                if (Nullable.Equals(Backing_DeletedAt, value)) return;
                Backing_DeletedAt = value;
                OnPropertyChanged();
            }
        }
        public DateTimeOffset ModifiedAt
        {
            get => Backing_ModifiedAt;
            set
            {
                if (DateTimeOffset.Equals(Backing_ModifiedAt, value)) return;
                Backing_ModifiedAt = value;
                OnPropertyChanged();
            }
        }
        public Guid ReferenceId
        {
            get => Backing_ReferenceId;
            set
            {
                if (Backing_ReferenceId == value) return;
                Backing_ReferenceId = value;
                OnPropertyChanged();
            }
        }

        public Guid? Id
        {
            get => Backing_Id;
            set
            {
                if (Nullable.Equals(Backing_Id, value)) return;
                Backing_Id = value;
                OnPropertyChanged();
            }
        }

        public Color ErrorColor
        {
            get => Backing_ErrorColor;
            set
            {
                // Color equality also compares name and known-colour state, so replacing Color.Red
                // with Color.FromArgb(255, 255, 0, 0) counts as a change and bumps ModifiedAt
                // although the ARGB value is the same.
                if (Backing_ErrorColor == value) return;
                Backing_ErrorColor = value;
                OnPropertyChanged();
            }
        }
        public Color NavigationFontColor
        {
            get => Backing_NavigationFontColor;
            set
            {
                if (Backing_NavigationFontColor == value) return;
                Backing_NavigationFontColor = value;
                OnPropertyChanged();
            }
        }
        public Color SchemaColor1
        {
            get => Backing_SchemaColor1;
            set
            {
                if (Backing_SchemaColor1 == value) return;
                Backing_SchemaColor1 = value;
                OnPropertyChanged();
            }
        }
        public Color SchemaColor2
        {
            get => Backing_SchemaColor2;
            set
            {
                if (Backing_SchemaColor2 == value) return;
                Backing_SchemaColor2 = value;
                OnPropertyChanged();
            }
        }
        public Color SchemaColor3
        {
            get => Backing_SchemaColor3;
            set
            {
                if (Backing_SchemaColor3 == value) return;
                Backing_SchemaColor3 = value;
                OnPropertyChanged();
            }
        }
        public Color SchemaFontColor1
        {
            get => Backing_SchemaFontColor1;
            set
            {
                if (Backing_SchemaFontColor1 == value) return;
                Backing_SchemaFontColor1 = value;
                OnPropertyChanged();
            }
        }
        public Color SchemaFontColor2
        {
            get => Backing_SchemaFontColor2;
            set
            {
                if (Backing_SchemaFontColor2 == value) return;
                Backing_SchemaFontColor2 = value;
                OnPropertyChanged();
            }
        }
        public Color SchemaFontColor3
        {
            get => Backing_SchemaFontColor3;
            set
            {
                if (Backing_SchemaFontColor3 == value) return;
                Backing_SchemaFontColor3 = value;
                OnPropertyChanged();
            }
        }
        public double StandardColorVariation
        {
            get => Backing_StandardColorVariation;
            set
            {
                // NaN never equals itself, so assigning NaN again always raises the event and
                // bumps ModifiedAt. 0.0 and -0.0 compare equal, so switching between them is
                // dropped.
                if (Backing_StandardColorVariation == value) return;
                Backing_StandardColorVariation = value;
                OnPropertyChanged();
            }
        }
        public string Title
        {
            get => Backing_Title;
            set
            {
                // Ordinal and case-sensitive: "Blue" to "blue" is a change, and null and ""
                // differ.
                if (string.Equals(Backing_Title, value)) return;
                Backing_Title = value;
                OnPropertyChanged();
            }
        }
        public Color ValidationColorFail
        {
            get => Backing_ValidationColorFail;
            set
            {
                if (Backing_ValidationColorFail == value) return;
                Backing_ValidationColorFail = value;
                OnPropertyChanged();
            }
        }
        public Color ValidationColorSuccess
        {
            get => Backing_ValidationColorSuccess;
            set
            {
                if (Backing_ValidationColorSuccess == value) return;
                Backing_ValidationColorSuccess = value;
                OnPropertyChanged();
            }
        }



        #endregion

        public ColorSchema()
        {
            // Assigned before the handler is attached, so construction leaves ModifiedAt equal to
            // CreatedAt.
            CreatedAt = DateTimeOffset.Now;
            ModifiedAt = CreatedAt;
            PropertyChanged += ProofIsChanged;
        }


        /// <summary>
        /// ColorSchema declares no Equals of its own, so this uses whatever Equals(object) it
        /// inherits. Two nulls compare equal, a single null never does.
        /// </summary>
        public static bool operator ==(ColorSchema obj1, ColorSchema obj2) => EqualityComparer<ColorSchema>.Default.Equals(obj1, obj2);

        public static bool operator !=(ColorSchema obj1, ColorSchema obj2) => !(obj1 == obj2);

        private void ProofIsChanged(object sender, PropertyChangedEventArgs e)
        {
            // Every property except CreatedAt, ModifiedAt, ReferenceId and Id bumps ModifiedAt,
            // and a new property must be listed here to do the same. ModifiedAt stays out so its
            // own assignment does not recurse.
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
