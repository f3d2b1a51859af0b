/*
 * Models one form field as a set of observable settings and decides, from other fields' entered
 * values, whether the field is shown. The constructor subscribes ProofIsChanged to the control's
 * own PropertyChanged, so a fixed list of setting names moves ModifiedAt. It also wires the three
 * child collections to ModificationHelper with this control as owner. Assigning Type cascades in a
 * fixed order: the enum name is stored as text, then Requirements, Category, IsLimitedInput and
 * IsInputField are derived from it. HandleVisibilityCondition walks the conditions, looks up each
 * source field at top level and inside one repeat item, and lets HandleInputControlForVisibility
 * append at most one boolean per found field. It folds those booleans into IsVisible by the AND or
 * OR link, while the four CompareCondition overloads turn a CompareTo result, a text length, two
 * strings or two dates into the operator's truth value.
 */
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.ComponentModel;
using System.Drawing;
using System.Globalization;
using System.Linq;
using System.Text;
using DalnoFen.Interfaces;
using DalnoFen.Interfaces.BriteNex;
using DalnoFen.Interfaces.Results;
using DalnoFen.Types;
using Newtonsoft.Json;

namespace DalnoFen.Models.BriteNex
{
    /// <summary>
    /// Observable model of one form field. Every setter ignores an equal value and otherwise raises
    /// PropertyChanged. ProofIsChanged turns changes of listed settings into a new ModifiedAt.
    /// </summary>
    public class FormControl : NotifyBase, IFormControl
    {
        #region fields

        private DateTimeOffset _createdAt;
        private DateTimeOffset? _deletedAt;
        private DateTimeOffset _modifiedAt;
        private Guid _referenceId;
        private bool _isInputField;
        private bool _isLimitedInput;
        private string _preallocated;
        /// <summary>
        /// Type is kept as the enum's name text rather than as the enum. The Type getter parses it
        /// back on every read, and only the Type_ property writes it.
        /// </summary>
        private string _typeProperty;
        private bool _hasContent;
        private string _summaryTitle;
        private string _inputFieldName;
        private bool _logTimestamp;
        private string _afterText;
        private string _beforeText;
        private Guid? _id;
        private string _info;
        private string _label;
        private string _pageTitle;
        private bool _required;
        /// <summary>
        /// Defaults to true, so a new control appears in repeat overviews until turned off.
        /// </summary>
        private bool _showInRepeatOverview = true;
        private Guid? _target;
        private int _maximum;
        private int _minimum;
        private double _maximumDouble;
        private double _minimumDouble;
        private TimeMode _mode;
        private string _title;
        private bool _isEditable;
        private bool _isHorizontal;
        private string _itemDescription;
        private bool _isButton;
        private bool _cleared;
        private TextboxMode _textMode;
        private Guid? _dataListId;
        /// <summary>
        /// Like ShowInRepeatOverview, this starts true, so a new control is included in reports
        /// until the flag is cleared.
        /// </summary>
        private bool _showInReport = true;
        private bool _reportStartAtNewPage;
        private string _reportTitle;
        private bool _reportShowTextAndValue;
        private PhotoResolution _photoResolution;
        /// <summary>
        /// Starts as a fixed opaque colour instead of Color.Empty. BackColor, by contrast, is left
        /// at default(Color).
        /// </summary>
        private Color _color = Color.FromArgb(0xFF, 0xBC, 0x00);
        private bool _canLoadFromLibrary;
        private bool _canEditPhoto;
        /// <summary>
        /// Apart from its public setter, this is assigned only by SetRequirements, which runs from
        /// the Type setter. It therefore stays null on a control whose Type was never changed.
        /// </summary>
        private IInputRequirements _requirements;
        private bool _isReadOnly;
        private int _height;

        private bool _isVisiblePrivate = true;
        private IVisibilityCondition _visibilityCondition;
        private IVisibilityCondition _reportVisibilityCondition;
        private IVisibilityCondition _reportItemVisibilityCondition;
        /// <summary>
        /// Holds the runtime input object for this field. Each new non-null instance assigned
        /// through ResultValue gets a PropertyChanged subscription in ProofIsChanged.
        /// </summary>
        private IInputControl _resultValue;

        private FormulaModeEnum _formulaMode;
        private bool _saveToAlbum;
        /// <summary>
        /// Starts true, as do _showInRepeatOverview, _showInReport and _isVisiblePrivate. Every
        /// other non-nullable bool field here starts false.
        /// </summary>
        private bool _isAutomaticPositionActive = true;
        private string _customData;
        private CategoryTypeEnum _category;

        private bool _isValueFromTask;
        private string _mask;
        private bool _canMultiSelect;
        private bool _isAutoComplete;
        /// <summary>
        /// Nullable, so null is distinct from false. The setter's Nullable.Equals treats a change
        /// from null to false as a real change and notifies.
        /// </summary>
        private bool? _allowManualInput;
        private RepeatModeEnum? _repeatMode;
        /// <summary>
        /// Starts empty rather than null, so readers can enumerate it without a null check unless
        /// null is assigned.
        /// </summary>
        private List<string> _isFormulaInitializedForInputFieldName = new List<string>();
        private SummaryViewModeEnum? _summaryViewMode;
        private int? _customPhotoResolution;
        private int? _fixedPhotoWidth;
        private int? _fixedPhotoHeight;
        private BarcodeTypesEnum? _barcodeType;
        private Color _backColor;
        private bool? _pureBarcode;
        private ITextStyle _labelStyle;
        private ITextStyle _beforeTextStyle;
        private ITextStyle _contentStyle;
        private ImageModeEnum? _imageMode;

        #endregion fields

        /// <summary>
        /// Set once in the constructor from DateTimeOffset.Now. CreatedAt is not in
        /// ProofIsChanged's list, so changing it later does not move ModifiedAt.
        /// </summary>
        public DateTimeOffset CreatedAt
        {
            get => _createdAt;
            set
            {
                // DateTimeOffset.Equals compares instants, so the same moment with another offset
                // is treated as unchanged and raises nothing.
                if (DateTimeOffset.Equals(_createdAt, value))
                    return;
                _createdAt = value;
                OnPropertyChanged(nameof(CreatedAt));
            }
        }

        /// <summary>
        /// Any change, including a return to null, is in ProofIsChanged's list and so stamps
        /// ModifiedAt with the current time.
        /// </summary>
        public DateTimeOffset? DeletedAt
        {
            get => _deletedAt;
            set
            {
                if (Nullable.Equals(_deletedAt, value))
                    return;
                _deletedAt = value;
                OnPropertyChanged(nameof(DeletedAt));
            }
        }

        /// <summary>
        /// Because the setter is public, an assigned value stands only until the next listed
        /// property change, which overwrites it with DateTimeOffset.Now.
        /// </summary>
        public DateTimeOffset ModifiedAt
        {
            get => _modifiedAt;
            set
            {
                if (DateTimeOffset.Equals(_modifiedAt, value))
                    return;
                _modifiedAt = value;
                OnPropertyChanged(nameof(ModifiedAt));
            }
        }

        /// <summary>
        /// Compared by value. ReferenceId is not in ProofIsChanged's list, so reassigning it does
        /// not stamp ModifiedAt.
        /// </summary>
        public Guid ReferenceId
        {
            get => _referenceId;
            set
            {
                if (_referenceId == value)
                    return;
                _referenceId = value;
                OnPropertyChanged(nameof(ReferenceId));
            }
        }

        /// <summary>
        /// Within this class only the Type setter assigns it, from CheckIsInput. The protected
        /// setter also lets subclasses write it.
        /// </summary>
        public bool IsInputField
        {
            get => _isInputField;
            protected set
            {
                if (_isInputField == value)
                    return;
                _isInputField = value;
                OnPropertyChanged(nameof(IsInputField));
            }
        }

        /// <summary>
        /// The setter is private, so the only writer is the Type setter, which uses
        /// CheckIsLimitedInput. CheckIsInput reads this flag right afterwards.
        /// </summary>
        public bool IsLimitedInput
        {
            get => _isLimitedInput;
            private set
            {
                if (_isLimitedInput == value)
                    return;
                _isLimitedInput = value;
                OnPropertyChanged(nameof(IsLimitedInput));
            }
        }

        public string Preallocated
        {
            get => _preallocated;
            set
            {
                // Ordinal comparison: a case-only edit notifies, and null and "" count as
                // different.
                if (string.Equals(_preallocated, value, StringComparison.Ordinal))
                    return;
                _preallocated = value;
                OnPropertyChanged(nameof(Preallocated));
            }
        }

        /// <summary>
        /// There is no backing enum field. Every read, including the many made by Name,
        /// ResultDataType, CheckIsInput, CheckIsLimitedInput, SetCategory and SetRequirements,
        /// parses _typeProperty again through Enum.TryParse.
        /// </summary>
        public FormControlType Type
        {
            get
            {
                // The TryParse result is ignored. A null, empty, unknown or differently cased name
                // yields default(FormControlType), the enum's zero value.
                Enum.TryParse(_typeProperty, out FormControlType type);
                return type;
            }
            protected set
            {
                // Compares against the parsed Type, not the raw string. Setting the enum's zero
                // value on a fresh control is therefore a no-op, and Requirements, Category and
                // the input flags stay at their defaults.
                if (Type == value)
                    return;
                // Type_ must be written first: SetRequirements, SetCategory and both Check methods
                // all read Type, which is parsed back from this string.
                Type_ = value.ToString();
                // Requirements is a snapshot of Required, Minimum, Maximum and TextMode taken now.
                // Changing those later does not rebuild it; only a change of Type does.
                SetRequirements();
                // For listed types this overwrites any Category set by hand, and the change stamps
                // ModifiedAt because Category is in ProofIsChanged's list.
                SetCategory();
                // Keep this before IsInputField; CheckIsInput ORs in IsLimitedInput, so reversing
                // the two would read the value left over from the previous type.
                IsLimitedInput = CheckIsLimitedInput();
                IsInputField = CheckIsInput();
                // Type_ already raised these three names before Requirements, Category and the
                // flags were updated. Raising them again here makes the last notification for each
                // arrive after all derived state is in place.
                OnPropertyChanged(nameof(ResultDataType));
                OnPropertyChanged(nameof(Name));
                OnPropertyChanged(nameof(Type));
            }
        }

        /// <summary>
        /// Raw storage for Type. Changing it also notifies Type, ResultDataType and Name, since all
        /// three derive from it.
        /// </summary>
        private string Type_
        {
            get => _typeProperty;
            set
            {
                if (string.Equals(_typeProperty, value, StringComparison.Ordinal))
                    return;
                _typeProperty = value;
                OnPropertyChanged(nameof(Type));
                OnPropertyChanged(nameof(ResultDataType));
                OnPropertyChanged(nameof(Name));
                // Type_ is private, but its name still reaches every PropertyChanged handler.
                // ProofIsChanged does not list it, so storing a new type string does not by itself
                // stamp ModifiedAt.
                OnPropertyChanged(nameof(Type_));
            }
        }

        public bool HasContent
        {
            get => _hasContent;
            set
            {
                if (_hasContent == value)
                    return;
                _hasContent = value;
                OnPropertyChanged(nameof(HasContent));
            }
        }

        public string SummaryTitle
        {
            get => _summaryTitle;
            set
            {
                if (string.Equals(_summaryTitle, value, StringComparison.Ordinal))
                    return;
                _summaryTitle = value;
                OnPropertyChanged(nameof(SummaryTitle));
            }
        }

        /// <summary>
        /// HandleVisibilityCondition uses this name as the prefix of each console line it writes
        /// after setting IsVisible.
        /// </summary>
        public string InputFieldName
        {
            get => _inputFieldName;
            set
            {
                if (string.Equals(_inputFieldName, value, StringComparison.Ordinal))
                    return;
                _inputFieldName = value;
                OnPropertyChanged(nameof(InputFieldName));
            }
        }

        public bool LogTimestamp
        {
            get => _logTimestamp;
            set
            {
                if (_logTimestamp == value)
                    return;
                _logTimestamp = value;
                OnPropertyChanged(nameof(LogTimestamp));
            }
        }

        public string AfterText
        {
            get => _afterText;
            set
            {
                if (string.Equals(_afterText, value, StringComparison.Ordinal))
                    return;
                _afterText = value;
                OnPropertyChanged(nameof(AfterText));
            }
        }

        public string BeforeText
        {
            get => _beforeText;
            set
            {
                if (string.Equals(_beforeText, value, StringComparison.Ordinal))
                    return;
                _beforeText = value;
                OnPropertyChanged(nameof(BeforeText));
            }
        }

        public Guid? Id
        {
            get => _id;
            set
            {
                if (Nullable.Equals(_id, value))
                    return;
                _id = value;
                OnPropertyChanged(nameof(Id));
            }
        }

        public string Info
        {
            get => _info;
            set
            {
                if (string.Equals(_info, value, StringComparison.Ordinal))
                    return;
                _info = value;
                OnPropertyChanged(nameof(Info));
            }
        }

        public string Label
        {
            get => _label;
            set
            {
                if (string.Equals(_label, value, StringComparison.Ordinal))
                    return;
                _label = value;
                OnPropertyChanged(nameof(Label));
            }
        }

        public string PageTitle
        {
            get => _pageTitle;
            set
            {
                if (string.Equals(_pageTitle, value, StringComparison.Ordinal))
                    return;
                _pageTitle = value;
                OnPropertyChanged(nameof(PageTitle));
            }
        }

        public bool Required
        {
            get => _required;
            set
            {
                if (_required == value)
                    return;
                _required = value;
                OnPropertyChanged(nameof(Required));
            }
        }

        public bool ShowInRepeatOverview
        {
            get => _showInRepeatOverview;
            set
            {
                if (_showInRepeatOverview == value)
                    return;
                _showInRepeatOverview = value;
                OnPropertyChanged(nameof(ShowInRepeatOverview));
            }
        }

        /// <summary>
        /// Nullable.Equals treats null and any Guid as different, so clearing Target to null
        /// notifies and stamps ModifiedAt.
        /// </summary>
        public Guid? Target
        {
            get => _target;
            set
            {
                if (Nullable.Equals(_target, value))
                    return;
                _target = value;
                OnPropertyChanged(nameof(Target));
            }
        }

        public int Maximum
        {
            get => _maximum;
            set
            {
                if (_maximum == value)
                    return;
                _maximum = value;
                OnPropertyChanged(nameof(Maximum));
            }
        }

        public int Minimum
        {
            get => _minimum;
            set
            {
                if (_minimum == value)
                    return;
                _minimum = value;
                OnPropertyChanged(nameof(Minimum));
            }
        }

        public double MaximumDouble
        {
            get => _maximumDouble;
            set
            {
                // NaN never equals itself, so assigning NaN notifies every time.
                if (_maximumDouble == value)
                    return;
                _maximumDouble = value;
                OnPropertyChanged(nameof(MaximumDouble));
            }
        }

        public double MinimumDouble
        {
            get => _minimumDouble;
            set
            {
                if (_minimumDouble == value)
                    return;
                _minimumDouble = value;
                OnPropertyChanged(nameof(MinimumDouble));
            }
        }

        /// <summary>
        /// Virtual, so a subclass can change how the mode is kept. Name, ResultDataType and the
        /// DateTime branch of HandleInputControlForVisibility read the property rather than _mode,
        /// so they see any override.
        /// </summary>
        public virtual TimeMode Mode
        {
            get => _mode;
            set
            {
                if (_mode == value)
                    return;
                _mode = value;
                // Chronometer result type and display name depend on Mode, so both are
                // re-announced.
                OnPropertyChanged(nameof(ResultDataType));
                OnPropertyChanged(nameof(Name));
                OnPropertyChanged(nameof(Mode));
            }
        }

        public string Title
        {
            get => _title;
            set
            {
                if (string.Equals(_title, value, StringComparison.Ordinal))
                    return;
                _title = value;
                OnPropertyChanged(nameof(Title));
            }
        }

        public bool IsEditable
        {
            get => _isEditable;
            set
            {
                if (_isEditable == value)
                    return;
                _isEditable = value;
                OnPropertyChanged(nameof(IsEditable));
            }
        }

        public bool IsHorizontal
        {
            get => _isHorizontal;
            set
            {
                if (_isHorizontal == value)
                    return;
                _isHorizontal = value;
                OnPropertyChanged(nameof(IsHorizontal));
            }
        }

        public string ItemDescription
        {
            get => _itemDescription;
            set
            {
                if (string.Equals(_itemDescription, value, StringComparison.Ordinal))
                    return;
                _itemDescription = value;
                OnPropertyChanged(nameof(ItemDescription));
            }
        }

        public bool IsButton
        {
            get => _isButton;
            set
            {
                if (_isButton == value)
                    return;
                _isButton = value;
                OnPropertyChanged(nameof(IsButton));
            }
        }

        public bool Cleared
        {
            get => _cleared;
            set
            {
                if (_cleared == value)
                    return;
                _cleared = value;
                OnPropertyChanged(nameof(Cleared));
            }
        }

        public TextboxMode TextMode
        {
            get => _textMode;
            set
            {
                if (_textMode == value)
                    return;
                _textMode = value;
                // Name depends on TextMode for text boxes. Requirements is not rebuilt here.
                OnPropertyChanged(nameof(Name));
                OnPropertyChanged(nameof(TextMode));
            }
        }

        public Guid? DataListId
        {
            get => _dataListId;
            set
            {
                if (Nullable.Equals(_dataListId, value))
                    return;
                _dataListId = value;
                OnPropertyChanged(nameof(DataListId));
            }
        }

        public bool ShowInReport
        {
            get => _showInReport;
            set
            {
                if (_showInReport == value)
                    return;
                _showInReport = value;
                OnPropertyChanged(nameof(ShowInReport));
            }
        }

        public bool ReportStartAtNewPage
        {
            get => _reportStartAtNewPage;
            set
            {
                if (_reportStartAtNewPage == value)
                    return;
                _reportStartAtNewPage = value;
                OnPropertyChanged(nameof(ReportStartAtNewPage));
            }
        }

        public string ReportTitle
        {
            get => _reportTitle;
            set
            {
                if (string.Equals(_reportTitle, value, StringComparison.Ordinal))
                    return;
                _reportTitle = value;
                OnPropertyChanged(nameof(ReportTitle));
            }
        }
        public bool ReportShowTextAndValue
        {
            get => _reportShowTextAndValue;
            set
            {
                if (_reportShowTextAndValue == value)
                    return;
                _reportShowTextAndValue = value;
                OnPropertyChanged(nameof(ReportShowTextAndValue));
            }
        }

        public PhotoResolution PhotoResolution
        {
            get => _photoResolution;
            set
            {
                if (_photoResolution == value)
                    return;
                _photoResolution = value;
                OnPropertyChanged(nameof(PhotoResolution));
            }
        }

        /// <summary>
        /// Color's == compares the ARGB value together with the name and known-colour state. A
        /// named colour and an unnamed colour with the same ARGB therefore count as different and
        /// notify. Color is not in ProofIsChanged's list.
        /// </summary>
        public Color Color
        {
            get => _color;
            set
            {
                if (_color == value)
                    return;
                _color = value;
                OnPropertyChanged(nameof(Color));
            }
        }

        public bool CanLoadFromLibrary
        {
            get => _canLoadFromLibrary;
            set
            {
                if (_canLoadFromLibrary == value)
                    return;
                _canLoadFromLibrary = value;
                OnPropertyChanged(nameof(CanLoadFromLibrary));
            }
        }

        public bool CanEditPhoto
        {
            get => _canEditPhoto;
            set
            {
                if (_canEditPhoto == value)
                    return;
                _canEditPhoto = value;
                OnPropertyChanged(nameof(CanEditPhoto));
            }
        }

        /// <summary>
        /// Not serialized; it is rebuilt by SetRequirements whenever Type changes.
        /// </summary>
        [JsonIgnore]
        public IInputRequirements Requirements
        {
            get => _requirements;
            set
            {
                // Static Equals: two separate requirement objects notify unless the type overrides
                // Equals.
                if (Equals(_requirements, value))
                    return;
                _requirements = value;
                OnPropertyChanged(nameof(Requirements));
            }
        }

        public bool IsReadOnly
        {
            get => _isReadOnly;
            set
            {
                if (_isReadOnly == value)
                    return;
                _isReadOnly = value;
                OnPropertyChanged(nameof(IsReadOnly));
            }
        }

        public int Height
        {
            get => _height;
            set
            {
                if (_height == value)
                    return;
                _height = value;
                OnPropertyChanged(nameof(Height));
            }
        }

        /// <summary>
        /// Get-only so the same collection, with the handler attached in the constructor, lives as
        /// long as the control. Items are read through JsonInterfaceConverter into Value.
        /// </summary>
        [JsonProperty(ItemConverterType = typeof(JsonInterfaceConverter<IValue, Value>))]
        public IList<IValue> Values { get; } = new ObservableCollection<IValue>();

        /// <summary>
        /// Follows the same pattern as Values: the list is get-only, items are read as DataBinding,
        /// and the constructor hooks CollectionChanged.
        /// </summary>
        [JsonProperty(ItemConverterType = typeof(JsonInterfaceConverter<IDataBinding, DataBinding>))]
        public IList<IDataBinding> DataBindings { get; } = new ObservableCollection<IDataBinding>();
        /// <summary>
        /// Child controls are read as FormControl. A child's own property edits stamp the child's
        /// ModifiedAt through its own ProofIsChanged. This control subscribes only to additions,
        /// removals and replacements in the collection.
        /// </summary>
        [JsonProperty(ItemConverterType = typeof(JsonInterfaceConverter<IFormControl, FormControl>))]
        public IList<IFormControl> FormControls { get; } = new ObservableCollection<IFormControl>();

        /// <summary>
        /// The interface is read into the concrete VisibilityCondition by the converter.
        /// </summary>
        [JsonProperty]
        [JsonConverter(typeof(JsonInterfaceConverter<IVisibilityCondition, VisibilityCondition>))]
        public IVisibilityCondition VisibilityCondition
        {
            get => _visibilityCondition;
            set
            {
                if (Equals(_visibilityCondition, value))
                    return;
                _visibilityCondition = value;
                OnPropertyChanged(nameof(VisibilityCondition));
            }
        }

        [JsonProperty]
        [JsonConverter(typeof(JsonInterfaceConverter<IVisibilityCondition, VisibilityCondition>))]
        public IVisibilityCondition ReportVisibilityCondition
        {
            get => _reportVisibilityCondition;
            set
            {
                if (Equals(_reportVisibilityCondition, value))
                    return;
                _reportVisibilityCondition = value;
                OnPropertyChanged(nameof(ReportVisibilityCondition));
            }
        }

        [JsonProperty]
        [JsonConverter(typeof(JsonInterfaceConverter<IVisibilityCondition, VisibilityCondition>))]
        public IVisibilityCondition ReportItemVisibilityCondition
        {
            get => _reportItemVisibilityCondition;
            set
            {
                if (Equals(_reportItemVisibilityCondition, value))
                    return;
                _reportItemVisibilityCondition = value;
                OnPropertyChanged(nameof(ReportItemVisibilityCondition));
            }
        }

        /// <summary>
        /// Runtime state, not serialized. It defaults to true and is written by
        /// HandleVisibilityCondition.
        /// </summary>
        [JsonIgnore]
        public bool IsVisible
        {
            get => _isVisiblePrivate;
            set
            {
                if (_isVisiblePrivate == value)
                    return;
                _isVisiblePrivate = value;
                OnPropertyChanged(nameof(IsVisible));
            }
        }

        /// <summary>
        /// Compared by reference unless the input type overrides Equals. Assigning a new object
        /// stamps ModifiedAt and subscribes to it in ProofIsChanged. Assigning the object already
        /// held does neither, because the setter returns first.
        /// </summary>
        [JsonIgnore]
        public IInputControl ResultValue
        {
            get => _resultValue;
            set
            {
                if (Equals(_resultValue, value))
                    return;
                _resultValue = value;
                OnPropertyChanged(nameof(ResultValue));
            }
        }

        /// <summary>
        /// Computed from Type and, for chronometers, Mode; nothing is stored. A Chronometer whose
        /// Mode is neither Time nor Date reports DateTime, and every unlisted type reports String.
        /// </summary>
        [JsonProperty]
        public ResultDataTypeEnum ResultDataType
        {
            // JsonProperty puts this computed value into the written JSON even though it has no
            // setter. Examples: a DateTime control with Mode Date yields Date, a Location control
            // yields Gps, and a Textbox goes through the default branch to String.
            get
            {
                switch (Type)
                {
                    case FormControlType.Camera:
                    case FormControlType.Drawing:
                    case FormControlType.Audio:
                    case FormControlType.BarcodeGenerator:
                        return ResultDataTypeEnum.Base64Binary;
                    case FormControlType.Checkbox:
                        return ResultDataTypeEnum.Boolean;
                    case FormControlType.DateTime:
                        switch (Mode)
                        {
                            case TimeMode.Time:
                                return ResultDataTypeEnum.Time;
                            case TimeMode.Date:
                                return ResultDataTypeEnum.Date;
                            default:
                                return ResultDataTypeEnum.DateTime;
                        }
                    case FormControlType.Gps:
                    case FormControlType.Location:
                        return ResultDataTypeEnum.Gps;
                    case FormControlType.Repeat:
                        return ResultDataTypeEnum.RepeatList;
                    case FormControlType.Signature:
                        return ResultDataTypeEnum.Signature;
                    case FormControlType.RatingScale:
                        return ResultDataTypeEnum.Double;
                    default:
                        return ResultDataTypeEnum.String;
                }
            }
        }

        /// <summary>
        /// Virtual like Mode. Name reads the property, so an override changes the display name of
        /// formula controls. HandleInputControlForVisibility reads FormulaMode on the parent to
        /// decide on the TimeSpan conversion.
        /// </summary>
        public virtual FormulaModeEnum FormulaMode
		{
			get => _formulaMode;
			set
			{
				if (_formulaMode == value)
					return;
				_formulaMode = value;
				// Name depends on FormulaMode for formula controls.
				OnPropertyChanged(nameof(Name));
				OnPropertyChanged(nameof(FormulaMode));
			}
		}

        public bool SaveToAlbum
		{
			get => _saveToAlbum;
			set
			{
				if (_saveToAlbum == value)
					return;
				_saveToAlbum = value;
				OnPropertyChanged(nameof(SaveToAlbum));
			}
		}

		public bool IsAutomaticPositionActive
		{
			get => _isAutomaticPositionActive;
			set
			{
				if (_isAutomaticPositionActive == value)
					return;
				_isAutomaticPositionActive = value;
				OnPropertyChanged(nameof(IsAutomaticPositionActive));
			}
		}

		public string CustomData
		{
			get => _customData;
			set
			{
				if (string.Equals(_customData, value, StringComparison.Ordinal))
					return;
				_customData = value;
				OnPropertyChanged(nameof(CustomData));
			}
		}

		/// <summary>
		/// Public, so callers can replace the default that SetCategory derives from Type. This
		/// property is how the typed constructor moves ModifiedAt after CreatedAt, because Category
		/// is in ProofIsChanged's list.
		/// </summary>
		public CategoryTypeEnum Category
		{
			get => _category;
			set
			{
				if (_category == value)
					return;

				_category = value;
				OnPropertyChanged(nameof(Category));
			}
		}

		/// <summary>
		/// German display name. When a mode has no entry, or the type is not listed, it falls back
		/// to the enum name, e.g. "Formula".
		/// </summary>
		[JsonIgnore]
        public string Name
        {
            get
            {
                var culture = System.Threading.Thread.CurrentThread.CurrentUICulture;
                var type = Type;
                // Only DateTime, Textbox and Formula consult a second property. When that property
                // holds a value without a case, the inner switch breaks out to the fallback at the
                // end. Example: a Textbox with TextMode IsUrl gets its own text, but a Formula
                // with a FormulaMode other than Numbers, String or DateTime ends at the last line.
                switch (type)
                {
                    case FormControlType.Camera:
                        return "Foto";
                    case FormControlType.Checkbox:
                        return "Kontrollkästchen";
                    case FormControlType.DateTime:
                        switch (Mode)
                        {
                            case (TimeMode.Time):
                                return "Zeiterfassung";
                            case (TimeMode.Date):
                                return "Datumerfassung";
                            case (TimeMode.DateTime):
                                return "Datum- und Zeit-Erfassung";
                        }
                        // Reached when Mode matches none of the three cases, so the enum-name
                        // fallback applies.
                        break;
                    case FormControlType.Drawing:
                        return "Zeichnung";
                    case FormControlType.Document:
                        return "Dokument";
                    case FormControlType.Gps:
                        return "GPS-Koordinaten";
                    case FormControlType.Group:
                        return "Gruppe";
                    case FormControlType.Image:
                        return "Bild";
                    case FormControlType.Options:
                        return "Auswahlliste";
                    case FormControlType.RadioButton:
                        return "Optionsfelder";
                    case FormControlType.RatingScale:
                        return "Punkteskala";
                    case FormControlType.Repeat:
                        return "Wiederholung";
                    case FormControlType.Signature:
                        return "Unterschrift";
                    case FormControlType.StarRating:
                        return "Bewertungssterne";
                    case FormControlType.Text:
                        return "Beschreibungstext";
                    case FormControlType.Textbox:
                        switch (TextMode)
                        {
                            case TextboxMode.IsSingleLine:
                            case TextboxMode.IsNumber:
                                return "Textfeld";
                            case TextboxMode.IsMultiLine:
                                return "Mehrzeiliges Textfeld";
                            case TextboxMode.IsMailInput:
                                return "E-Mail";
                            case TextboxMode.IsNumeric:
                            case TextboxMode.IsDouble:
                                return "Zahlenfeld";
                            case TextboxMode.IsPhoneNumber:
                                return "Telefonnummer";
                            case TextboxMode.IsUrl:
                                return "Webseite";
                        }
                        break;
                    case FormControlType.Barcode:
                        return "Barcode / QR-Code";
                    case FormControlType.Separator:
                        return "Trennlinie";
                    case FormControlType.Formula:
                        switch (FormulaMode)
                        {
                            case FormulaModeEnum.Numbers:
                                return "Rechenergebnis";
                            case FormulaModeEnum.String:
                                return "Textergebnis";
                            case FormulaModeEnum.DateTime:
                                return "Zeitraumergebnis";
                        }
                        break;
                    case FormControlType.Audio:
                        return "Audio-Aufnahme";
                    case FormControlType.Location:
                        return "Karte";
                    case FormControlType.DataSet:
                        return "Datensatz-Auswahl";
                    case FormControlType.AutoComplete:
                        return "Autocomplete";
                    case FormControlType.Slider:
                        return "Schieberegler";
                    case FormControlType.BarcodeGenerator:
                        return "Barcode / QR-Code Generator";
                }
                // Enum.TryParse also accepts numeric text, so a stored type string of "42" that
                // names no member gives a Type whose ToString, and therefore this Name, is "42".
                return Type.ToString();
            }
        }

        [JsonIgnore]
        public string Description { get; protected set; } = "not yet implemented.";

        /// <summary>
        /// ModifiedAt is copied from CreatedAt so both start equal. ProofIsChanged is attached only
        /// afterwards, so these two assignments do not count as edits.
        /// </summary>
        public FormControl()
        {
            CreatedAt = DateTimeOffset.Now;
            ModifiedAt = CreatedAt;
            // Multicast handlers run in subscription order, so ProofIsChanged runs before any
            // PropertyChanged handler that outside code attaches later. It does not run before
            // handlers that NotifyBase itself may hold.
            PropertyChanged += ProofIsChanged;

            // The collections are exposed as IList, so the concrete ObservableCollection is
            // pattern-matched to reach CollectionChanged.
            if (FormControls is ObservableCollection<IFormControl> collection)
            {
                // The lambda captures this, so ModificationHelper receives the owning control
                // along with the collection as sender. Values and DataBindings get identical
                // handlers below.
                collection.CollectionChanged += (sender, args) =>
                    ModificationHelper.CollectionChanged(sender, args, this);
            }
            if (Values is ObservableCollection<IValue> values)
            {
                values.CollectionChanged += (sender, args) =>
                    ModificationHelper.CollectionChanged(sender, args, this);
            }
            if (DataBindings is ObservableCollection<IDataBinding> databindings)
            {
                databindings.CollectionChanged += (sender, args) =>
                    ModificationHelper.CollectionChanged(sender, args, this);
            }
            if (ResultValue != null)
            {
                ResultValue.PropertyChanged += (sender, args) =>
                    ModificationHelper.ProofModification(sender, args, this);
            }
        }

        private void ResultValue_PropertyChanged(object sender, PropertyChangedEventArgs e)
        {
            if (e.PropertyName == "State")
                OnPropertyChanged(nameof(ResultValue));
        }

        /// <summary>
        /// this() runs first, so ProofIsChanged is already attached. SetCategory's change to
        /// Category then stamps ModifiedAt, which can leave it slightly after CreatedAt.
        /// </summary>
        public FormControl(FormControlType type) : this()
        {
            // Runs the full Type setter. Example: if type differs from the current Type, say
            // Camera, the control ends with Camera Requirements built from the current bounds,
            // Category Input, IsLimitedInput true and IsInputField true.
            Type = type;
        }

        /// <summary>
        /// A runtime flag that is not serialized. It is not in ProofIsChanged's list, so toggling
        /// it leaves ModifiedAt alone.
        /// </summary>
        [JsonIgnore]
        public bool IsValueFromTask
        {
            get => _isValueFromTask;
            set
            {
                if (_isValueFromTask == value)
                    return;
                _isValueFromTask = value;
                OnPropertyChanged(nameof(IsValueFromTask));
            }
        }

        public string Mask
		{
			get => _mask;
			set
			{
				if (string.Equals(_mask, value, StringComparison.Ordinal))
					return;
				_mask = value;
				OnPropertyChanged(nameof(Mask));
			}
		}

		public bool CanMultiSelect
		{
			get => _canMultiSelect;
			set
			{
				if (_canMultiSelect == value)
					return;
				_canMultiSelect = value;
				OnPropertyChanged(nameof(CanMultiSelect));
			}
		}

		public bool IsAutoComplete
		{
			get => _isAutoComplete;
			set
			{
				if (_isAutoComplete == value)
					return;
				_isAutoComplete = value;
				OnPropertyChanged(nameof(IsAutoComplete));
			}
		}

		public bool? AllowManualInput
		{
			get => _allowManualInput;
			set
			{
				if (Nullable.Equals(_allowManualInput, value))
					return;
				_allowManualInput = value;
				OnPropertyChanged(nameof(AllowManualInput));
			}
		}

		public RepeatModeEnum? RepeatMode
		{
			get => _repeatMode;
			set
			{
				if (Nullable.Equals(_repeatMode, value))
					return;
				_repeatMode = value;
				OnPropertyChanged(nameof(RepeatMode));
			}
		}

		public List<string> IsFormulaInitializedForInputFieldName
		{
			get => _isFormulaInitializedForInputFieldName;
			set
			{
				// Compared by reference; adding to or removing from the list raises nothing.
				if (Equals(_isFormulaInitializedForInputFieldName, value))
					return;
				_isFormulaInitializedForInputFieldName = value;
				OnPropertyChanged(nameof(IsFormulaInitializedForInputFieldName));
			}
		}

		public SummaryViewModeEnum? SummaryViewMode
		{
			get => _summaryViewMode;
			set
			{
				if (Nullable.Equals(_summaryViewMode, value))
					return;
				_summaryViewMode = value;
				OnPropertyChanged(nameof(SummaryViewMode));
			}
		}

		/// <summary>
		/// Nullable.Equals treats null and 0 as different, so switching between them notifies and,
		/// as a listed name, stamps ModifiedAt. The same holds for FixedPhotoWidth and
		/// FixedPhotoHeight.
		/// </summary>
		public int? CustomPhotoResolution
		{
			get => _customPhotoResolution;
			set
			{
				if (Nullable.Equals(_customPhotoResolution, value))
					return;
				_customPhotoResolution = value;
				OnPropertyChanged(nameof(CustomPhotoResolution));
			}
		}

		public int? FixedPhotoWidth
		{
			get => _fixedPhotoWidth;
			set
			{
				if (Nullable.Equals(_fixedPhotoWidth, value))
					return;
				_fixedPhotoWidth = value;
				OnPropertyChanged(nameof(FixedPhotoWidth));
			}
		}

		public int? FixedPhotoHeight
		{
			get => _fixedPhotoHeight;
			set
			{
				if (Nullable.Equals(_fixedPhotoHeight, value))
					return;
				_fixedPhotoHeight = value;
				OnPropertyChanged(nameof(FixedPhotoHeight));
			}
		}

		public BarcodeTypesEnum? BarcodeType
		{
			get => _barcodeType;
			set
			{
				if (Nullable.Equals(_barcodeType, value))
					return;
				_barcodeType = value;
				OnPropertyChanged(nameof(BarcodeType));
			}
		}

		/// <summary>
		/// Starts as default(Color), which is Color.Empty. Unlike Color, BackColor is in
		/// ProofIsChanged's list, so changing it stamps ModifiedAt.
		/// </summary>
		public Color BackColor
		{
			get => _backColor;
			set
			{
				if (_backColor == value)
					return;
				_backColor = value;
				OnPropertyChanged(nameof(BackColor));
			}
		}

		public bool? PureBarcode
		{
			get => _pureBarcode;
			set
			{
				if (Nullable.Equals(_pureBarcode, value))
					return;
				_pureBarcode = value;
				OnPropertyChanged(nameof(PureBarcode));
			}
		}

		/// <summary>
		/// Compared by reference unless TextStyle overrides Equals. Editing properties of the same
		/// style object raises nothing here and does not stamp ModifiedAt; only swapping in another
		/// object does. BeforeTextStyle and ContentStyle behave the same way.
		/// </summary>
		[JsonProperty]
		[JsonConverter(typeof(JsonInterfaceConverter<ITextStyle, TextStyle>))]
		public ITextStyle LabelStyle
		{
			get => _labelStyle;
			set
			{
				if (Equals(_labelStyle, value))
					return;
				_labelStyle = value;
				OnPropertyChanged(nameof(LabelStyle));
			}
		}

		[JsonProperty]
		[JsonConverter(typeof(JsonInterfaceConverter<ITextStyle, TextStyle>))]
		public ITextStyle BeforeTextStyle
		{
			get => _beforeTextStyle;
			set
			{
				if (Equals(_beforeTextStyle, value))
					return;
				_beforeTextStyle = value;
				OnPropertyChanged(nameof(BeforeTextStyle));
			}
		}

		[JsonProperty]
		[JsonConverter(typeof(JsonInterfaceConverter<ITextStyle, TextStyle>))]
		public ITextStyle ContentStyle
		{
			get => _contentStyle;
			set
			{
				if (Equals(_contentStyle, value))
					return;
				_contentStyle = value;
				OnPropertyChanged(nameof(ContentStyle));
			}
		}

		public ImageModeEnum? ImageMode
		{
			get => _imageMode;
			set
			{
				if (Nullable.Equals(_imageMode, value))
					return;
				_imageMode = value;
				OnPropertyChanged(nameof(ImageMode));
			}
		}

		/// <summary>
		/// Sets IsVisible from VisibilityCondition against the entered values. It leaves IsVisible
		/// untouched when there is no condition, the list is null or empty, or no condition
		/// produced a result. itemId selects one repeat item whose fields are searched as well;
		/// Guid.Empty skips that search.
		/// </summary>
		public void HandleVisibilityCondition(IList<IInputControl> input_fields,Guid itemId, string userId )
        {
            // Every assignment to IsVisible is followed by a return or by the method's end. An
            // exception, such as a null input_fields list or a failed Int32.Parse deep in a
            // comparison, therefore leaves IsVisible exactly as it was before the call.
            try
            {
                if (VisibilityCondition == null
                    || VisibilityCondition.Conditions == null)
                    return;
                if (!VisibilityCondition.Conditions.Any())
                    return;

                // Results accumulate in order across all conditions. The AND and OR checks inside
                // the loop look only at the most recent entry, and the checks after the loop look
                // at all of them.
                List<bool> conditionsResult = new List<bool>();

                // One condition can add no result (source not found), one result (top level or
                // item), or several (top level plus matching items in more than one group).
                foreach (var cond in VisibilityCondition.Conditions)
                {
                    // A condition without a source is skipped and adds no result.
                    if (string.IsNullOrWhiteSpace(cond.Source))
                        continue;
                    // find corresponding input field

                    IInputControl ic = input_fields.Where(f => f.InputName == cond.Source).FirstOrDefault();
                    // Only fields with a Parent are evaluated, because the handler branches on the
                    // Parent's type.
                    if (ic != null && ic.Parent != null)
                    {
                        // Only the first top-level field whose InputName equals Source, compared
                        // ordinally and case-sensitively, is evaluated. Later fields with the same
                        // name are ignored. The callee appends at most one result for it.
                        HandleInputControlForVisibility(ic, cond, ref conditionsResult, userId);
                    }

                    // search in the input fields of the given item
                    if (itemId != Guid.Empty)
                    {
                        // Every group that has items is scanned rather than only the first hit.
                        // The same itemId found under several groups therefore yields several
                        // results for one condition.
                        foreach (var groups in input_fields.Where(f => f.Items != null && f.Items.Count > 0))
                        {
                            // Repeat items are matched by Id; items without an Id never match.
                            var item = groups.Items.Where(i => i.Id.HasValue && i.Id.Value == itemId).FirstOrDefault();
                            if (item != null)
                            {
                                // This reuses ic. The top-level result is already recorded, so
                                // only the item's own field is evaluated here.
                                ic = item.InputFields.Where(f => f.InputName == cond.Source).FirstOrDefault();
                                if (ic != null && ic.Parent != null)
                                {
                                    HandleInputControlForVisibility(ic, cond, ref conditionsResult, userId);
                                }
                            }
                        }
                    }

                    // check AND-Link; while no condition has a result yet, there is nothing to check
                    if (VisibilityCondition.Link == LinkTypeEnum.AND && conditionsResult.Any() && !conditionsResult.LastOrDefault())
                    {
                        // Example: with an AND link and results [true, false], the false stops the
                        // loop, and IsVisible becomes the opposite of the configured
                        // VisibilityCondition.IsVisible without evaluating later conditions.
                        IsVisible = !VisibilityCondition.IsVisible;
                        Console.WriteLine(InputFieldName + " set to " + IsVisible);
                        return; // no need to further check
                    }

                    // check OR-Link
                    if (VisibilityCondition.Link == LinkTypeEnum.OR && conditionsResult.LastOrDefault())
                    {
                        // Example: with an OR link, a configured IsVisible of false and a first
                        // result of true, the control is hidden at once and later conditions are
                        // not evaluated.
                        IsVisible = VisibilityCondition.IsVisible;
                        Console.WriteLine(InputFieldName + " set to " + IsVisible);
                        return; // no need to further check
                    }
                }  // end foreach cond

                // No condition produced a result, so the current visibility is kept.
                if (!conditionsResult.Any())
                    return;

                // Only reached when no short-circuit fired. It catches a false that was followed
                // by a true within the same condition, which the last-result check above cannot
                // see.
                if (VisibilityCondition.Link == LinkTypeEnum.AND)
                {
                    //all conditions must be true
                    if (conditionsResult.Where(c => c == false).Count() == 0)
                        IsVisible = VisibilityCondition.IsVisible;
                    else
                        IsVisible = !VisibilityCondition.IsVisible;
                }
                else if (VisibilityCondition.Link == LinkTypeEnum.OR)
                {
                    // at least one conditions must be true
                    if (conditionsResult.Where(c => c == true).Count() > 0)
                        IsVisible = VisibilityCondition.IsVisible;
                    else
                        IsVisible = !VisibilityCondition.IsVisible;
                }

                // When Link is neither AND nor OR, neither branch above sets IsVisible, so only
                // this log line runs and visibility is unchanged.
                Console.WriteLine(InputFieldName + " set to " + IsVisible);
            }
            catch (Exception e)
            {
                // The exception is not rethrown, so callers of HandleVisibilityCondition never see
                // a failure from parsing or lookup.
                Console.WriteLine("Exception while processing visibility condition => {0}", e.Message);
            }
        }

        /// <summary>
        /// Selects the length overload of CompareCondition in the Options, Textbox and related
        /// branches. The DataSet branch repeats the same four-way check inline.
        /// </summary>
        private bool IsStringLengthOperator(OperatorTypeEnum op)
        {
            // Operators that compare text length against a number rather than comparing values.
            if (op == OperatorTypeEnum.LENGTHEQUALS
                || op == OperatorTypeEnum.LENGTHNOTEQUALS
                || op == OperatorTypeEnum.LENGTHLESS
                || op == OperatorTypeEnum.LENGTHGREATER)
                return true;
            return false;
        }

        /// <summary>
        /// Appends at most one entry to conditions_result; the default case and unmatched operators
        /// add nothing. Except for the IsVisible operator, ic and ic.Parent must be non-null
        /// because ic.Parent.Type is read directly.
        /// </summary>
        public void HandleInputControlForVisibility(IInputControl ic, ICondition cond, ref List<bool> conditions_result, string userId)
        {
			// The current culture's separator, not the UI culture's. Before Double.Parse, both ','
			// and '.' are rewritten to it. Example in a ',' culture: "1.5" -> "1,5" -> 1.5; in a
			// '.' culture, "1,5" -> "1.5".
			char decimalSep = System.Threading.Thread.CurrentThread.CurrentCulture.NumberFormat.NumberDecimalSeparator.ToCharArray()[0];
			
			// VISIBLE is handled before the switch because it needs no stored value from ic and
			// tolerates a missing field or parent.
			if (cond.Operator == OperatorTypeEnum.VISIBLE )
            {
				// Any condition value other than the text of OperatorTypeEnum.TRUE means "expect
				// hidden". A null ic or Parent compares null to a bool and so always yields false.
				var isvisible = cond.Value == OperatorTypeEnum.TRUE.ToString();
                conditions_result.Add(ic?.Parent?.IsVisible == isvisible);
            }
                
            else
                switch (ic.Parent.Type)
                {
                    // Int32.Parse throws on non-integer content such as "3.5".
                    // HandleVisibilityCondition catches that, which ends evaluation for all
                    // remaining conditions.
                    case FormControlType.StarRating:
                        {
                            var condValue = cond.Value;
                            var resultValue = ic.Values?.FirstOrDefault()?.Content;
                            if (string.IsNullOrWhiteSpace(condValue)) condValue = "0";
                            if (string.IsNullOrWhiteSpace(resultValue)) resultValue = "0";
                            // Blank rating or condition counts as 0. Example: rating 4, condition
                            // "3", After -> true.
                            var comp = System.Int32.Parse(resultValue).CompareTo(System.Int32.Parse(condValue));
                            // The int overload covers only the six ordering operators, so a text
                            // operator such as CONTAINS on a star rating yields false.
                            var b = CompareCondition(cond.Operator, comp);

                            conditions_result.Add(b);
                            break;
                        }
                    case FormControlType.Options:
                    case FormControlType.RadioButton:
                    case FormControlType.Formula:
                        // For choice and formula fields only the first stored value is read, so
                        // any further selection is ignored.
                        var condVal = cond.Value;
                        var resultVal = ic.Values?.FirstOrDefault()?.Content;
                        var result = false;
                        // Example: LENGTHGREATER with condition "3" against the choice "Blue"
                        // compares trimmed length 4 with 3, which gives true.
                        if (IsStringLengthOperator(cond.Operator))
                        {
                            // A blank condition value is treated as length 0.
                            result = CompareCondition(cond.Operator, string.IsNullOrWhiteSpace(condVal) ? 0 : System.Int32.Parse(condVal), string.IsNullOrWhiteSpace(resultVal) ? "" : resultVal);
                        }
                        else
                        {
                            // Timespan formulas compare in days. Example: "1.12:00:00" -> 1.5.
                            // ToString uses the current culture, so the result may hold ',' and
                            // then goes through the double path.
                            if (ic.Parent.FormulaMode == FormulaModeEnum.DateTime
                                && TimeSpan.TryParse(resultVal, out TimeSpan span))
                            {
                                resultVal = span.TotalDays.ToString();
                            }
                            if (string.IsNullOrWhiteSpace(condVal)) condVal = "";
                            if (string.IsNullOrWhiteSpace(resultVal)) resultVal = "";
                            // IsNumeric accepts only unsigned digit runs, so "-3" and "2.5" fall
                            // through to the double test. A digit string beyond int range throws
                            // OverflowException in Int32.Parse.
                            if (IsNumeric(condVal) && IsNumeric(resultVal))
                            {
                                // Example: condition "10" and value "9" compare as the integers 9
                                // and 10, so LESS is true. Through the text overload, LESS would
                                // compare lengths instead, and 1 < 2 would also be true, but
                                // EQUALS on "09" and "9" would differ.
                                var comp = System.Int32.Parse(resultVal).CompareTo(System.Int32.Parse(condVal));
                                result = CompareCondition(cond.Operator, comp);
                            }
                            else if (IsDouble(condVal) && IsDouble(resultVal))
                            {
                                // Example in a ',' culture: value "1.5" passes IsDouble, because
                                // '.' is accepted there as a group separator, is rewritten to
                                // "1,5" and parses to 1.5. Against condition "2", LESS is then
                                // true.
                                condVal = condVal.Replace(",", decimalSep.ToString());
                                condVal = condVal.Replace(".", decimalSep.ToString());
                                resultVal = resultVal.Replace(",", decimalSep.ToString());
                                resultVal = resultVal.Replace(".", decimalSep.ToString());
                                var comp = Double.Parse(resultVal).CompareTo(Double.Parse(condVal));
                                result = CompareCondition(cond.Operator, comp);
                            }
                            else
                            {
                                // Neither side numeric: falls back to text rules, where Is/IsNot
                                // ignore case and After/Before compare lengths.
                                result = CompareCondition(cond.Operator, condVal, resultVal);
                            }
                        }
                        conditions_result.Add(result);
                        break;
                    // A checkbox matches when any stored value, deleted or not, has Content
                    // exactly equal to the condition value and the expected DataType. A null
                    // Values list throws and is caught by the caller.
                    case FormControlType.Checkbox:
                        // check if there is a value 
                        var datatype = ResultDataTypeEnum.True;
                        // Only False looks for an unchecked entry; every other operator looks for
                        // a checked one. Content must also equal the condition value exactly.
                        if (cond.Operator == OperatorTypeEnum.FALSE)
                        {
                            datatype = ResultDataTypeEnum.False;
                        }

                        // Example: operator FALSE, a condition value matching a stored entry's
                        // Content, and that entry's DataType False gives true. The same entry with
                        // DataType True gives false.
                        if (ic.Values.Where(c => c.Content == cond.Value && c.DataType == datatype).Any())
                            conditions_result.Add(true);
                        else
                            conditions_result.Add(false);
                        break;
                    case FormControlType.Gps:
                    case FormControlType.Signature:
                        {
                            var condValue = cond.Value;
                            var resultValue =ic.Values?.FirstOrDefault()?.Content;
                            
                            // Only presence matters: any non-blank first value becomes "True". The
                            // comparison is then against the condition value as text, so Is "True"
                            // means captured.
                            if (string.IsNullOrWhiteSpace(resultValue)) resultValue = "False";
                            else resultValue = "True";
                            // String.CompareTo is culture-sensitive and returns 1 for a null
                            // argument. With a null condition value, EQUALS is therefore false
                            // even when something is stored, and "True" against "True" gives 0.
                            var comp = resultValue.CompareTo(condValue);
                            var b = CompareCondition(cond.Operator, comp);
                            conditions_result.Add(b);
                            break;
                        }
                    case FormControlType.Camera:
                    case FormControlType.Drawing:
                        var condVal2 = cond.Value;
                        // Deleted entries do not count. Example: three photos, one deleted,
                        // condition "2", Is -> true.
                        var resultVal2 = ic.Values.Where(c => !c.IsDeleted).Count();

                        if (string.IsNullOrWhiteSpace(condVal2)) condVal2 = "0";
                        // A non-integer condition value makes Int32.Parse throw, and a null Values
                        // list fails in the count. Both are caught by HandleVisibilityCondition.
                        var comp2 = resultVal2.CompareTo(System.Int32.Parse(condVal2));
                        var result2 = CompareCondition(cond.Operator, comp2);
                        conditions_result.Add(result2);
                        break;
                    case FormControlType.Repeat:
                        var condVal3 = cond.Value;
                        // Counts repeat items; ic.Items must not be null here.
                        var resultVal3 = ic.Items.Count();

                        if (string.IsNullOrWhiteSpace(condVal3)) condVal3 = "0";
                        // Example: two repeat items and condition "3" give comp -1, so LESS and
                        // LESSOREQUAL are true and EQUALS is false.
                        var comp3 = resultVal3.CompareTo(System.Int32.Parse(condVal3));
                        var result3 = CompareCondition(cond.Operator, comp3);
                        conditions_result.Add(result3);
                        break;
                    // Stored content is an index into the "Rows" values visible to userId, blank
                    // CustomData meaning visible to all. The index is turned into the text of that
                    // row's preview columns before comparing.
                    case FormControlType.DataSet:
                        bool result4 = false;
                        var condVal4 = cond.Value;
                        // Only the first stored value holds the selection index into the visible
                        // rows.
                        var resultVal4 = ic.Values?.FirstOrDefault()?.Content;
                        // "-1" fails the id >= 0 test below, so an empty selection skips the row
                        // lookup and "-1" itself is compared.
                        if (string.IsNullOrWhiteSpace(resultVal4)) resultVal4 = "-1";
                        { 
                            // Rows are filtered by substring match of userId in CustomData.
                            // ElementAt throws when the index is beyond the visible rows; that
                            // exception is caught by HandleVisibilityCondition.
                            if (Int32.TryParse(resultVal4, out int id) && id >= 0)
                            {
                                // the selected row is the n-th row visible to the user
                                var selected_preview_row = ic.Parent?.Values?.Where(v => v.Target == "Rows" 
                                    && (string.IsNullOrWhiteSpace(v.CustomData) || v.CustomData.Contains(userId)))?.ElementAt(id);

                                // selected_preview_row is null when ic.Parent.Values is null. The
                                // raw index text is then kept in resultVal4 and compared as is.
                                if (selected_preview_row != null)
                                {
                                    // build the preview text from the columns marked as preview
                                    var columns = ic.Parent.Values.Where(v => v.Target == "Columns");
                                    // Positions are counted over all Columns values, preview or
                                    // not, in the order Values enumerates them. Each recorded
                                    // position matches the cell order in the row's JSON array.
                                    var previewColumnIndexes = new List<int>();
                                    // Row content is a JSON array of strings in column order. Each
                                    // preview column's position indexes into it.
                                    var rowCells = JsonConvert.DeserializeObject<List<string>>(selected_preview_row.Content);
                                    int i1 = 0;
                                    foreach (var column in columns)
                                    {
                                        if(column.IsPreview==true) {
                                            previewColumnIndexes.Add(i1);
                                        }
                                        i1++;
                                    }
                                    // Preview cells are joined by single spaces in column order.
                                    // Example: columns A, B*, C* (preview marked) and row
                                    // ["x","y","z"] -> "y z".
                                    var preview = new StringBuilder();
                                    // i2 counts the cells appended so far, so the separating space
                                    // goes only between cells and never before the first.
                                    int i2 = 0;
                                    foreach(var p in previewColumnIndexes)
                                    {
                                        if (i2 > 0)
                                        {
                                            preview.Append(" ");
                                        }
                                        // A row with fewer cells than the preview column's
                                        // position throws ArgumentOutOfRangeException here, and
                                        // HandleVisibilityCondition catches it.
                                        preview.Append(rowCells[p]);
                                        i2++;
                                    }
                                    // The condition is then tested against the preview text.
                                    // Example: CONTAINS "z" against "y z" is true.
                                    resultVal4 = preview.ToString();
                                }
                            }
                        }
                        // Same operator set as IsStringLengthOperator.
                        if (cond.Operator == OperatorTypeEnum.LENGTHEQUALS || cond.Operator == OperatorTypeEnum.LENGTHNOTEQUALS || 
                            cond.Operator == OperatorTypeEnum.LENGTHGREATER || cond.Operator == OperatorTypeEnum.LENGTHLESS)
                        {
                            result4 = CompareCondition(cond.Operator, string.IsNullOrWhiteSpace(condVal4) ? 0 : System.Int32.Parse(condVal4), string.IsNullOrWhiteSpace(resultVal4) ? "" : resultVal4);
                        }
                        else
                        {
                            // Non-length operators use the text rules: EQUALS ignores case and
                            // surrounding blanks, and GREATER and LESS compare trimmed lengths.
                            result4 = CompareCondition(cond.Operator, condVal4, resultVal4);
                        }

                        conditions_result.Add(result4);
                        break;
                    case FormControlType.Barcode:
                    case FormControlType.AutoComplete:
                    case FormControlType.Textbox:
                        // Barcode and AutoComplete share this branch, so the parent's TextMode
                        // steers their comparison as well. A Barcode control whose TextMode is
                        // IsNumber compares as integers.
                        var result5 = false;
                        var condVal5 = cond.Value;
                        var resultVal5 = ic.Values?.FirstOrDefault()?.Content;

                        // Barcode and Int text modes compare as integers. A blank condition value
                        // instead compares text against "", so Is matches only an empty entry.
                        if (ic.Parent.TextMode == TextboxMode.IsNumber
                            || ic.Parent.TextMode == TextboxMode.IsNumeric)
                        {
                            if (string.IsNullOrWhiteSpace(condVal5)) {
                                condVal5 = "";
                                if (IsStringLengthOperator(cond.Operator))
                                {
                                    // condVal5 is empty here, so the target length is 0.
                                    // LENGTHGREATER is true for any non-blank entry, and
                                    // LENGTHEQUALS only for a blank one.
                                    result5 = CompareCondition(cond.Operator, string.IsNullOrWhiteSpace(condVal5) ? 0 : System.Int32.Parse(condVal5), string.IsNullOrWhiteSpace(resultVal5) ? "" : resultVal5);
                                }
                                else
                                {
                                    // With an empty condition, any non-empty entry compares
                                    // greater than "", so After is true and Is false.
                                    var comp5 = (resultVal5 ?? "").CompareTo(condVal5);
                                    result5 = CompareCondition(cond.Operator, comp5);
                                }
                            }
                            else { 
                                if (IsStringLengthOperator(cond.Operator))
                                {
                                    // Example: condition "5" and entry "abc" with LENGTHLESS give
                                    // 3 < 5, which is true. A non-integer condition value makes
                                    // Int32.Parse throw.
                                    result5 = CompareCondition(cond.Operator, string.IsNullOrWhiteSpace(condVal5) ? 0 : System.Int32.Parse(condVal5), string.IsNullOrWhiteSpace(resultVal5) ? "" : resultVal5);
                                }
                                else
                                {
                                    // Blank entry and blank condition both count as 0 before
                                    // Int32.Parse; a non-integer entry throws and is caught by
                                    // HandleVisibilityCondition.
                                    if (string.IsNullOrWhiteSpace(resultVal5)) resultVal5 = "0";
                                    if (string.IsNullOrWhiteSpace(condVal5)) condVal5 = "0";
                                    // Example: entry "12" and condition "9" give 12 > 9, so
                                    // GREATER is true, even though a text comparison would put
                                    // "12" before "9".
                                    var comp5 = System.Int32.Parse(resultVal5).CompareTo(System.Int32.Parse(condVal5));
                                    result5 = CompareCondition(cond.Operator, comp5);
                                }
                            }
                        }
                        else if (ic.Parent.TextMode == TextboxMode.IsDouble)
                        {
                            // The double-mode branch mirrors the integer branch above and differs
                            // only in how the numbers are parsed.
                            if (string.IsNullOrWhiteSpace(condVal5)) {
                                condVal5 = "";
                                if (IsStringLengthOperator(cond.Operator))
                                {
                                    result5 = CompareCondition(cond.Operator, string.IsNullOrWhiteSpace(condVal5) ? 0 : System.Int32.Parse(condVal5), string.IsNullOrWhiteSpace(resultVal5) ? "" : resultVal5);
                                }
                                else
                                {
                                    var comp5 = (resultVal5 ?? "").CompareTo(condVal5);
                                    result5 = CompareCondition(cond.Operator, comp5);
                                }
                            }
                            else { 
                                if (IsStringLengthOperator(cond.Operator))
                                {
                                    result5 = CompareCondition(cond.Operator, string.IsNullOrWhiteSpace(condVal5) ? 0 : System.Int32.Parse(condVal5), string.IsNullOrWhiteSpace(resultVal5) ? "" : resultVal5);
                                }
                                else
                                {
                                    if (string.IsNullOrWhiteSpace(resultVal5)) resultVal5 = "0";
                                    if (string.IsNullOrWhiteSpace(condVal5)) condVal5 = "0";

                                    // Example in a '.' culture: entry "2,5" and condition "2"
                                    // become "2.5" and "2", which parse to 2.5 and 2, so GREATER
                                    // is true.
                                    condVal5 = condVal5.Replace(",", decimalSep.ToString());
                                    condVal5 = condVal5.Replace(".", decimalSep.ToString());
                                    resultVal5 = resultVal5.Replace(",", decimalSep.ToString());
                                    resultVal5 = resultVal5.Replace(".", decimalSep.ToString());

                                    var comp5 = Double.Parse(resultVal5).CompareTo(Double.Parse(condVal5));
                                    result5 = CompareCondition(cond.Operator, comp5);
                                }



                            }
                        }
                        else
                        {
                            // Other text modes and the Barcode and AutocompleteBox types compare
                            // as plain text after blanks become "".
                            if (string.IsNullOrWhiteSpace(condVal5)) condVal5 = "";
                            if (string.IsNullOrWhiteSpace(resultVal5)) resultVal5 = "";
                            if (IsStringLengthOperator(cond.Operator))
                            {
                                result5 = CompareCondition(cond.Operator, string.IsNullOrWhiteSpace(condVal5) ? 0 : System.Int32.Parse(condVal5), string.IsNullOrWhiteSpace(resultVal5) ? "" : resultVal5);
                            }
                            else
                            {
                                // Example: condition "ABC" and entry " abc " give EQUALS true,
                                // because both sides are trimmed and lowercased.
                                result5 = CompareCondition(cond.Operator, condVal5, resultVal5);
                            }
                        }

                        conditions_result.Add(result5);
                        break;
                    // The condition value is parsed with en-US rules, the entered value with the
                    // current culture. Either side that is blank or fails to parse stays
                    // DateTime.MinValue.
                    case FormControlType.DateTime:
                        var result6 = false;
                        var condVal6 = cond.Value;
                        var resultVal6 = ic.Values?.FirstOrDefault()?.Content;
                        DateTime condDate = DateTime.MinValue;
                        DateTime resultDate = DateTime.MinValue;
                        // The TryParse result is ignored. On failure it writes DateTime.MinValue,
                        // which matches the starting value, so unparsable text behaves like a
                        // blank one. The en-US culture object is created on every pass.
                        if (!string.IsNullOrWhiteSpace(condVal6))
                            DateTime.TryParse(condVal6, CultureInfo.CreateSpecificCulture("en-US"), DateTimeStyles.None, out condDate);
                        if (!string.IsNullOrWhiteSpace(resultVal6))
                            DateTime.TryParse(resultVal6,out resultDate);
                        // Example: a blank entry stays at MinValue, so GREATER against any later
                        // condition moment is false and LESS is true. ic.Parent.Mode chooses
                        // hour-and-minute, day or minute granularity.
                        result6 = CompareCondition(cond.Operator, condDate, resultDate, ic.Parent.Mode);
                        conditions_result.Add(result6);
                        break;
                    case FormControlType.RatingScale:
                        // CustomData (every ICondition is an ICustomData) names the scale row to
                        // read.
                        var row = cond.CustomData;
                        var condVal7 =  cond.Value;
                        // The first value tagged with that row is compared; no match behaves like
                        // an empty entry.
                        var resultVal7 = ic.Values?.Where(c => c.CustomData == row)?.Select(c => c.Content)?.FirstOrDefault();
                        if (string.IsNullOrWhiteSpace(condVal7)) condVal7 = "";
                        if (string.IsNullOrWhiteSpace(resultVal7)) resultVal7 = "";
                        bool comp7 = false;
                        // This follows the same cascade as the Options branch: integers first,
                        // then doubles, then text. There is no TimeSpan step.
                        if (IsNumeric(condVal7) && IsNumeric(resultVal7))
                        {
                            var comp = System.Int32.Parse(resultVal7).CompareTo(System.Int32.Parse(condVal7));
                            comp7 = CompareCondition(cond.Operator, comp);
                        }
                        else if (IsDouble(condVal7) && IsDouble(resultVal7))
                        {
                            condVal7 = condVal7.Replace(",", decimalSep.ToString());
                            condVal7 = condVal7.Replace(".", decimalSep.ToString());
                            resultVal7 = resultVal7.Replace(",", decimalSep.ToString());
                            resultVal7 = resultVal7.Replace(".", decimalSep.ToString());
                            var comp = Double.Parse(resultVal7).CompareTo(Double.Parse(condVal7));
                            comp7 = CompareCondition(cond.Operator, comp);
                        }
                        else
                        {
                            comp7 = CompareCondition(cond.Operator, condVal7, resultVal7);
                        }
                        conditions_result.Add(comp7);
                        break;
                    default:
                        // Types without a case, such as Group or Separator, add no result. If no
                        // other condition produced one, the caller keeps IsVisible unchanged.
                        Console.WriteLine("unknown control type in visibility condition => " + ic.Parent.Type.ToString());
                        break;
                }
        }

        /// <summary>
        /// Accepts only non-empty runs of digits; signs, separators and blanks fail.
        /// </summary>
        private bool IsNumeric(string value)
        {
            // A new Regex is built on each call. Example: "42" passes, while "", "-3", "4.0" and "
            // 4" all fail.
            System.Text.RegularExpressions.Regex integerRegex = new System.Text.RegularExpressions.Regex(@"^\d+$");
            return integerRegex.Match(value).Success;
        }

        /// <summary>
        /// Uses current culture rules with default number styles, so group separators are accepted.
        /// </summary>
        private static bool IsDouble(string value)
        {
            // Example in a '.' culture: "1,000" parses as 1000 and "1.5" as 1.5, so both count as
            // doubles. An empty string fails.
            double _;
            return double.TryParse(value, out _);
        }

        /// <summary>
        /// Compares at the granularity of mode. Time uses hour and minute, Date the calendar day,
        /// DateTime the minute; seconds are always dropped. Example: Time, 14:30:59 Is 14:30 -&gt;
        /// true. Other operators or modes return false.
        /// </summary>
        private static bool CompareCondition(OperatorTypeEnum op, DateTime cond_value, DateTime result_value, TimeMode mode)
        {
            bool retVal = false;
            switch (mode)
            {
                case (TimeMode.Time):
                    // Only hour and minute are kept, so the date is ignored. Example: 23:59 on any
                    // day compares greater than 00:01 on a later day.
                    TimeSpan condTSValue = new TimeSpan(cond_value.Hour, cond_value.Minute, 0);
                    TimeSpan resultTSValue = new TimeSpan(result_value.Hour, result_value.Minute, 0);
                    switch (op)
                    {
                        case (OperatorTypeEnum.EQUALS):
                            return (resultTSValue == condTSValue);
                        case (OperatorTypeEnum.NOTEQUALS):
                            return !(resultTSValue == condTSValue);
                        case (OperatorTypeEnum.GREATER):
                            return (resultTSValue > condTSValue);
                        case (OperatorTypeEnum.LESS):
                            return (resultTSValue < condTSValue);
                        case (OperatorTypeEnum.GREATEROREQUAL):
                            return (resultTSValue >= condTSValue);
                        case (OperatorTypeEnum.LESSOREQUAL):
                            return (resultTSValue <= condTSValue);
                    }
                    break;

                case (TimeMode.Date):
                    // These are the ticks of midnight on each date, so time of day has no effect.
                    // Two moments on the same calendar day satisfy EQUALS whatever their hours.
                    long condTDateVal = (new DateTime(cond_value.Year, cond_value.Month, cond_value.Day)).Ticks;
                    long resultDateVal = (new DateTime(result_value.Year, result_value.Month, result_value.Day)).Ticks;
                    switch (op)
                    {
                        case (OperatorTypeEnum.EQUALS):
                            return (resultDateVal == condTDateVal);
                        case (OperatorTypeEnum.NOTEQUALS):
                            return !(resultDateVal == condTDateVal);
                        case (OperatorTypeEnum.GREATER):
                            return (resultDateVal > condTDateVal);
                        case (OperatorTypeEnum.LESS):
                            return (resultDateVal < condTDateVal);
                        case (OperatorTypeEnum.GREATEROREQUAL):
                            return (resultDateVal >= condTDateVal);
                        case (OperatorTypeEnum.LESSOREQUAL):
                            return (resultDateVal <= condTDateVal);
                    }
                    break;
                case (TimeMode.DateTime):
                    // Both moments are rebuilt with zero seconds, so they are truncated to the
                    // minute. Their ticks then order them by date and time together.
                    long condDateVal = (new DateTime(cond_value.Year, cond_value.Month, cond_value.Day, cond_value.Hour, cond_value.Minute, 0)).Ticks;
                    long _resultDateVal = (new DateTime(result_value.Year, result_value.Month, result_value.Day, result_value.Hour, result_value.Minute, 0)).Ticks;
                    switch (op)
                    {
                        case (OperatorTypeEnum.EQUALS):
                            return (_resultDateVal == condDateVal);
                        case (OperatorTypeEnum.NOTEQUALS):
                            return !(_resultDateVal == condDateVal);
                        case (OperatorTypeEnum.GREATER):
                            return (_resultDateVal > condDateVal);
                        case (OperatorTypeEnum.LESS):
                            return (_resultDateVal < condDateVal);
                        case (OperatorTypeEnum.GREATEROREQUAL):
                            return (_resultDateVal >= condDateVal);
                        case (OperatorTypeEnum.LESSOREQUAL):
                            return (_resultDateVal <= condDateVal);
                    }
                    break;
            }

            return retVal;
        }

        /// <summary>
        /// val1 is the target length, val2 the entered text, measured after Trim. Example: "  abc "
        /// has length 3, so StrValOfLen 3 is true.
        /// </summary>
        private static bool CompareCondition(OperatorTypeEnum op, int val1, string val2)
        {
            // Calls Trim on val2, so val2 must not be null. Every shown caller passes "" for a
            // blank entry.
            bool retVal = false;
            switch (op)
            {
                    case (OperatorTypeEnum.LENGTHEQUALS):
                        retVal = (val2.Trim().Length == val1);
                        break;
                    case (OperatorTypeEnum.LENGTHNOTEQUALS):
                        retVal = !(val2.Trim().Length == val1);
                        break;
                    case (OperatorTypeEnum.LENGTHLESS):
                        retVal = (val2.Trim().Length < val1);
                        break;
                    case (OperatorTypeEnum.LENGTHGREATER):
                        retVal = (val2.Trim().Length > val1);
                        break;
            }

            return retVal;
        }

    /// <summary>
    /// val1 is the condition value, val2 the entered value. Is/IsNot ignore case; After/Before and
    /// their OrEqual forms compare trimmed lengths, not alphabetical order. Example: condition
    /// "abc", entry "abcd", After -&gt; true. Contains, BeginWith and EndWith keep case.
    /// </summary>
    private static bool CompareCondition(OperatorTypeEnum op, string val1, string val2)
        {
            bool retVal = false;
            switch (op)
            {
                case (OperatorTypeEnum.EQUALS):
                    // ToLower uses the current culture. Example: "  Abc" and "aBC " compare equal.
                    retVal = (val1.Trim().ToLower() == val2.Trim().ToLower());
                    break;
                case (OperatorTypeEnum.NOTEQUALS):
                    retVal = !(val1.Trim().ToLower() == val2.Trim().ToLower());
                    break;
                case (OperatorTypeEnum.GREATER):
                    // Example: condition "abcd" and entry "zz" with GREATER give 2 > 4, which is
                    // false, whatever their alphabetical order.
                    retVal = (val2.Trim().Length > val1.Trim().Length);
                    break;
                case (OperatorTypeEnum.LESS):
                    retVal = (val2.Trim().Length < val1.Trim().Length);
                    break;
                case (OperatorTypeEnum.GREATEROREQUAL):
                    retVal = (val2.Trim().Length >= val1.Trim().Length);
                    break;
                case (OperatorTypeEnum.LESSOREQUAL):
                    retVal = (val2.Trim().Length <= val1.Trim().Length);
                    break;
                case (OperatorTypeEnum.CONTAINS):
                    // String.Contains compares ordinally, so "Blue" does not contain "blue".
                    // StartsWith and EndsWith, called with a single string, compare using the
                    // current culture.
                    retVal = (val2.Trim().Contains(val1.Trim()));
                    break;
                case (OperatorTypeEnum.NOTCONTAINS):
                    retVal = !(val2.Trim().Contains(val1.Trim()));
                    break;
                case (OperatorTypeEnum.STARTSWITH):
                    retVal = (val2.Trim().StartsWith(val1.Trim()));
                    break;
                case (OperatorTypeEnum.NOTSTARTSWITH):
                    retVal = !(val2.Trim().StartsWith(val1.Trim()));
                    break;
                case (OperatorTypeEnum.ENDSWITH):
                    retVal = (val2.Trim().EndsWith(val1.Trim()));
                    break;
                case (OperatorTypeEnum.NOTENDSWITH):
                    retVal = !(val2.Trim().EndsWith(val1.Trim()));
                    break;
            }

            return retVal;
        }

        /// <summary>
        /// comp is entered.CompareTo(condition), so After means the entered value is greater.
        /// Text-only operators such as Contains return false here.
        /// </summary>
        private static bool CompareCondition(OperatorTypeEnum op, int comp)
        {
            bool retVal = false;
            switch (op)
            {
                // Example: comp -1, meaning the entry is below the condition, satisfies NOTEQUALS,
                // LESS and LESSOREQUAL only.
                case (OperatorTypeEnum.EQUALS):
                    retVal = (comp == 0);
                    break;
                case (OperatorTypeEnum.NOTEQUALS):
                    retVal = (comp != 0);
                    break;
                case (OperatorTypeEnum.GREATER):
                    retVal = (comp > 0);
                    break;
                case (OperatorTypeEnum.LESS):
                    retVal = (comp < 0);
                    break;
                case (OperatorTypeEnum.GREATEROREQUAL):
                    retVal = (comp >= 0);
                    break;
                case (OperatorTypeEnum.LESSOREQUAL):
                    retVal = (comp <= 0);
                    break;
            }
            return retVal;
        }

        /// <summary>
        /// Only the properties listed here stamp ModifiedAt; Type, Color, Height, Id, IsVisible and
        /// the visibility conditions, among others, do not. A new persisted setting needs its name
        /// added here to count as an edit.
        /// </summary>
        private void ProofIsChanged(object sender, PropertyChangedEventArgs e)
        {
            // Listens to this control's own PropertyChanged. It therefore also sees names raised
            // during the Type setter's cascade, such as the Category change made by SetCategory.
            switch (e.PropertyName)
            {
                case nameof(DeletedAt):
                case nameof(SummaryTitle):
                case nameof(InputFieldName):
                case nameof(Label):
                case nameof(Info):
                case nameof(Required):
                case nameof(MaximumDouble):
                case nameof(MinimumDouble):
                case nameof(Maximum):
                case nameof(Minimum):
                case nameof(Target):
                case nameof(TextMode):
                case nameof(DataListId):
                case nameof(ReportTitle):
                case nameof(ReportStartAtNewPage):
                case nameof(LogTimestamp):
                case nameof(AfterText):
                case nameof(BeforeText):
                case nameof(Mode):
                case nameof(PageTitle):
                case nameof(ItemDescription):
                case nameof(IsAutoComplete):
                case nameof(IsEditable):
                case nameof(ShowInRepeatOverview):
                case nameof(IsButton):
                case nameof(Cleared):
                case nameof(Title):
                case nameof(IsHorizontal):
                case nameof(ShowInReport):
                case nameof(ReportShowTextAndValue):
                case nameof(PhotoResolution):
                case nameof(IsReadOnly):
                case nameof(FormulaMode):
                case nameof(SaveToAlbum):
                case nameof(IsAutomaticPositionActive):
                case nameof(CanMultiSelect):
                case nameof(AllowManualInput):
                case nameof(RepeatMode):
                case nameof(SummaryViewMode):
                case nameof(CustomPhotoResolution):
                case nameof(FixedPhotoHeight):
                case nameof(FixedPhotoWidth):
                case nameof(Mask):
                case nameof(CustomData):
                case nameof(Category):
                case nameof(BarcodeType):
                case nameof(BackColor):
                case nameof(PureBarcode):
                case nameof(LabelStyle):
                case nameof(BeforeTextStyle):
                case nameof(ContentStyle):
                case nameof(ImageMode):
                    // ModifiedAt is not listed, so setting it here raises PropertyChanged without
                    // re-entering this switch.
                    ModifiedAt = DateTimeOffset.Now;
                    break;

                // A new result object is hooked so that its own changes reach ModificationHelper
                // with this control as owner.
                case nameof(ResultValue):
                    // ModifiedAt is stamped before the null check, so it moves even when
                    // ResultValue is cleared to null.
                    ModifiedAt = DateTimeOffset.Now;
                    if (ResultValue != null)
                    {
                        // Reassigning the object already held never reaches here, because the
                        // ResultValue setter returns before raising.
                        ResultValue.PropertyChanged += (resultValueSender, args) => ModificationHelper.ProofModification(resultValueSender, args, this);
                    }
                    break;
            }
        }

        /// <summary>
        /// True for every limited-input type plus the listed types. It depends on IsLimitedInput
        /// being current, hence the order in the Type setter.
        /// </summary>
        private bool CheckIsInput()
        {
            // Example: Group, Image, Document, Text and Separator give false, as does any type in
            // neither list. Repeat gives true only because it is a limited-input type.
            return IsLimitedInput
                || Type == FormControlType.Barcode
                || Type == FormControlType.Textbox
                || Type == FormControlType.Checkbox
                || Type == FormControlType.DateTime
                || Type == FormControlType.Gps
                || Type == FormControlType.Options
                || Type == FormControlType.RadioButton
                || Type == FormControlType.Signature
                || Type == FormControlType.Drawing
                || Type == FormControlType.RatingScale
                || Type == FormControlType.AutoComplete
                || Type == FormControlType.Slider
                || Type == FormControlType.StarRating
                || Type == FormControlType.Formula
                || Type == FormControlType.Audio
                || Type == FormControlType.Location
                || Type == FormControlType.DataSet
                || Type == FormControlType.BarcodeGenerator;
        }

        /// <summary>
        /// Camera and Repeat become input fields only through this flag. Textbox, Drawing and Audio
        /// also appear in CheckIsInput's own list.
        /// </summary>
        private bool CheckIsLimitedInput()
        {
            return Type == FormControlType.Camera
                || Type == FormControlType.Repeat
                || Type == FormControlType.Drawing
                || Type == FormControlType.Textbox
                || Type == FormControlType.Audio;
        }

        private static bool Compare<T>(T firstParameter, T secondParameter, Comparison operation)
            where T : NotifyBase, IComparable
        {
            var compareResult = firstParameter.CompareTo(secondParameter);
            switch (operation)
            {
                case Comparison.GreaterThan:
                    return compareResult > 0;
                case Comparison.LowerThan:
                    return compareResult < 0;
                case Comparison.EqualTo:
                    return compareResult == 0;
                case Comparison.GreaterOrEqual:
                    return compareResult >= 0;
                case Comparison.LowerOrEqual:
                    return compareResult <= 0;
                case Comparison.NotEqualTo:
                    return compareResult != 0;
                default:
                    throw new ArgumentOutOfRangeException(nameof(operation), operation, null);
            }
        }

        /// <summary>
        /// Types not listed leave Category unchanged. Category has a public setter, so this value
        /// is only the default for the type and can be overwritten afterwards.
        /// </summary>
        private void SetCategory()
        {
            // Example: switching from Textbox to Group moves Category from Input to Structur.
            // Location lands in the DateTime category together with Gps and DateTime.
            switch (Type)
            {
                case FormControlType.RadioButton:
                case FormControlType.Options:
                case FormControlType.DataSet:
                case FormControlType.AutoComplete:
                case FormControlType.Checkbox:
                    Category = CategoryTypeEnum.Selector;
                    break;
                case FormControlType.Camera:
                case FormControlType.Drawing:
                case FormControlType.Audio:
                case FormControlType.Slider:
                case FormControlType.Signature:
                case FormControlType.StarRating:
                case FormControlType.Textbox:
                case FormControlType.Barcode:
                case FormControlType.RatingScale:
                    Category = CategoryTypeEnum.Input;
                    break;
                case FormControlType.DateTime:
                case FormControlType.Gps:
                case FormControlType.Location:
                    Category = CategoryTypeEnum.DateTime;
                    break;
                case FormControlType.Group:
                case FormControlType.Repeat:
                    Category = CategoryTypeEnum.Structur;
                    break;
                case FormControlType.Formula:
                    Category = CategoryTypeEnum.Formula;
                    break;
                case FormControlType.Document:
                case FormControlType.Image:
                case FormControlType.Text:
                case FormControlType.Separator:
                    Category = CategoryTypeEnum.Display;
                    break;
            }
        }

        /// <summary>
        /// Photo, Audio and Drawing use the integer bounds. Textbox uses the double bounds only in
        /// Double mode. Every other type gets IsRequired false whatever Required says.
        /// </summary>
        private void SetRequirements()
        {
            switch (Type)
            {
                case FormControlType.Camera:
                case FormControlType.Audio:
                case FormControlType.Drawing:
                    // Example: a Camera with Required true, Minimum 1 and Maximum 5 gets
                    // IsRequired true, Min 1 and Max 5, copied at the moment Type was set.
                    Requirements = new InputRequirements
                    {
                        FormType = Type,
                        IsRequired = Required,
                        Min = Minimum,
                        Max = Maximum
                    };
                    break;
                // Example: in TextMode IsDouble, MinimumDouble 0.5 gives Min 0.5. In any other
                // mode the int Minimum is cast, so 3 becomes 3.0 and MinimumDouble is ignored.
                case FormControlType.Textbox:
                    // Barcode mode maps to IsNumber and Int mode to IsNumeric, two separate flags.
                    Requirements = new InputRequirements
                    {
                        FormType = Type,
                        IsRequired = Required,
                        Min = TextMode == TextboxMode.IsDouble ? (double)MinimumDouble : (double)Minimum,
                        Max = TextMode == TextboxMode.IsDouble ? (double)MaximumDouble : (double)Maximum,
                        IsEmail = TextMode == TextboxMode.IsMailInput,
                        IsNumber = TextMode == TextboxMode.IsNumber,
                        IsNumeric = TextMode == TextboxMode.IsNumeric,
                        IsDouble = TextMode == TextboxMode.IsDouble,
                    };
                    break;
                default:
                    // Min and Max are still copied here. Example: a Checkbox with Required true
                    // still gets IsRequired false in its Requirements.
                    Requirements = new InputRequirements
                    {
                        FormType = Type,
                        IsRequired = false,
                        Min = Minimum,
                        Max = Maximum,
                    };
                    break;
            }
        }

        /// <summary>
        /// EqualityComparer handles null on either side and calls Equals, not this operator, so it
        /// cannot recurse.
        /// </summary>
        public static bool operator ==(FormControl control1, FormControl control2)
        {
            return EqualityComparer<FormControl>.Default.Equals(control1, control2);
        }

        public static bool operator !=(FormControl control1, FormControl control2)
        {
            return !(control1 == control2);
        }
    }
}
