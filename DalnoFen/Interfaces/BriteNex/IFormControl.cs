using DalnoFen.JsonConverter;
using DecimalConverter = DalnoFen.JsonConverter.DecimalConverter;
using DalnoFen.Types;
using Newtonsoft.Json;
using Newtonsoft.Json.Converters;
using Newtonsoft.Json.Serialization;
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Drawing;
using DalnoFen.Interfaces.Results;

namespace DalnoFen.Interfaces.BriteNex
{
    /// <summary>
    /// Members are serialized only when marked JsonProperty (OptIn), so properties without it, such
    /// as Values, DataBindings, FormControls and the visibility conditions, never reach the
    /// camel-case JSON from this contract.
    /// </summary>
    [JsonObject(MemberSerialization.OptIn, ItemNullValueHandling = NullValueHandling.Ignore, NamingStrategyType = typeof(CamelCaseNamingStrategy))]
    public interface IFormControl : ISyncable, INotifyPropertyChanged, ICustomData
    {
        /// <summary>
        /// DefaultValue attributes only tell Newtonsoft what the default is; a serializer setting
        /// that skips defaults would leave these properties out of the JSON, so changing one
        /// changes what a missing property means.
        /// </summary>
        [DefaultValue(false)]
        [JsonProperty]
        bool IsInputField { get; }

        [DefaultValue(false)]
        [JsonProperty]
        bool IsLimitedInput { get; }

        /// <summary>
        /// Written as the enum member name, so renaming a FormControlType member breaks JSON that
        /// is already stored.
        /// </summary>
        [JsonProperty]
        [JsonConverter(typeof(StringEnumConverter))]
        FormControlType Type { get; }

        [DefaultValue(null)]
        [JsonProperty]
        string AfterText { get; set; }

        [DefaultValue(null)]
        [JsonProperty]
        string BeforeText { get; set; }

        [DefaultValue(null)]
        [JsonProperty]
        string Info { get; set; }

        [DefaultValue(null)]
        [JsonProperty]
        string Label { get; set; }

        [DefaultValue(null)]
        [JsonProperty]
        string PageTitle { get; set; }

        [DefaultValue(false)]
        [JsonProperty]
        bool Required { get; set; }

        [DefaultValue(true)]
        [JsonProperty]
        bool ShowInRepeatOverview { get; set; }

        /// <summary>
        /// Not marked JsonProperty, so under OptIn this list is not written by this contract.
        /// </summary>
        IList<IValue> Values { get; }

        IList<IDataBinding> DataBindings { get; }

        [DefaultValue(false)]
        [JsonProperty]
        bool HasContent { get; set; }

        [DefaultValue(null)]
        [JsonProperty]
        string SummaryTitle { get; set; }

        [DefaultValue(null)]
        [JsonProperty]
        string InputFieldName { get; set; }

        [DefaultValue(false)]
        [JsonProperty]
        bool LogTimestamp { get; set; }

        /// <summary>
        /// Nullable and read through StringGuidConverter, so a control with no target keeps null
        /// rather than an empty Guid.
        /// </summary>
        [JsonProperty]
        [JsonConverter(typeof(StringGuidConverter))]
        Guid? Target { get; set; }

        /// <summary>
        /// The integer bounds sit beside MaximumDouble and MinimumDouble; going by their comments,
        /// the double pair is for sliders only, so other controls read these.
        /// </summary>
        [DefaultValue(0)]
        [JsonProperty]
        int Maximum { get; set; }

        [DefaultValue(0)]
        [JsonProperty]
        int Minimum { get; set; }

        /// <summary>
        /// Sets/Gets the Maximum to double precision only used for sliders
        /// </summary>
        /// <value></value>
        [DefaultValue(0d)]
        [JsonProperty]
        [JsonConverter(typeof(DecimalConverter))]
        double MaximumDouble { get; set; }

        /// <summary>
        /// Sets/Gets the Minimum to double precision only used for sliders
        /// </summary>
        /// <value></value>
        [DefaultValue(0d)]
        [JsonProperty]
        [JsonConverter(typeof(DecimalConverter))]
        double MinimumDouble { get; set; }

        /// <summary>
        /// Sets/Gets the DateTimeFormat
        /// </summary>
        /// <value></value>
        [DefaultValue(TimeMode.None)]
        [JsonProperty]
        [JsonConverter(typeof(StringEnumConverter))]
        TimeMode Mode { get; set; }

        /// <summary>
        /// Child controls are not serialized under OptIn; a nested control tree has to be carried
        /// some other way.
        /// </summary>
        IList<IFormControl> FormControls { get; }

        /// <summary>
        /// Title has no DefaultValue, unlike most of the flags above it.
        /// </summary>
        [JsonProperty]
        string Title { get; set; }

        [JsonProperty]
        bool IsEditable { get; set; }

        [JsonProperty]
        bool IsHorizontal { get; set; }

        [JsonProperty]
        string ItemDescription { get; set; }

        [JsonProperty]
        bool IsButton { get; set; }

        [JsonProperty]
        bool Cleared { get; set; }

        /// <summary>
        /// Stored as the enum name, with IsSingleLine as the declared default.
        /// </summary>
        [DefaultValue(TextboxMode.IsSingleLine)]
        [JsonProperty]
        [JsonConverter(typeof(StringEnumConverter))]
        TextboxMode TextMode { get; set; }

        [JsonProperty]
        [JsonConverter(typeof(StringGuidConverter))]
        Guid? DataListId { get; set; }

        [DefaultValue(true)]
        [JsonProperty]
        bool ShowInReport { get; set; }

        [DefaultValue(false)]
        [JsonProperty]
        bool ReportStartAtNewPage { get; set; }

        [JsonProperty]
        string ReportTitle { get; set; }

        [DefaultValue(false)]
        [JsonProperty]
        bool ReportShowTextAndValue { get; set; }

        /// <summary>
        /// Sets/Gets the size of the image taken by the camera, CustomPhotoSize has priority
        /// </summary>
        /// <value></value>
        [DefaultValue(PhotoResolution.medium)]
        [JsonProperty]
        [JsonConverter(typeof(StringEnumConverter))]
        PhotoResolution PhotoResolution { get; set; }

        /// <summary>
        /// Sets/Gets the generic used color property
        /// </summary>
        /// <value></value>
        [JsonProperty]
        [JsonConverter(typeof(ColorJsonConverter))]
        Color Color { get; set; }

        /// <summary>
        /// Sets/Gets if a Photo can be loaded from the library
        /// </summary>
        /// <value></value>
        [DefaultValue(true)]
        [JsonProperty]
        bool CanLoadFromLibrary { get; set; }

        /// <summary>
        /// Sets/Gets if a Photo can be edited
        /// </summary>
        /// <value></value>
        [DefaultValue(true)]
        [JsonProperty]
        bool CanEditPhoto { get; set; }

        /// <summary>
        /// Sets/Gets the requirements for validation
        /// </summary>
        /// <value></value>
        [JsonIgnore]
        IInputRequirements Requirements { get; set; }

        /// <summary>
        /// Sets/Gets if control is readonly
        /// </summary>
        /// <value></value>
        [JsonProperty]
        bool IsReadOnly { get; set; }

        /// <summary>
        /// Sets/Gets the control height
        /// </summary>
        /// <value></value>
        [JsonProperty]
        int Height { get; set; }

        /// <summary>
        /// Getter only; deserializing through the interface can only set it if the implementation
        /// allows that.
        /// </summary>
        [JsonProperty]
        [JsonConverter(typeof(StringEnumConverter))]
        ResultDataTypeEnum ResultDataType { get; }

        /// <summary>
        /// Gets of Sets the visibilty condition
        /// </summary>
        /// <value></value>
        IVisibilityCondition VisibilityCondition { get; set; }
        /// <summary>
        /// Gets or sets the report visibility condition.
        /// </summary>
        /// <value></value>
        IVisibilityCondition ReportVisibilityCondition { get; set; }
        /// <summary>
        /// Gets or sets the report item visibility condition.
        /// </summary>
        /// <value></value>
        IVisibilityCondition ReportItemVisibilityCondition { get; set; }

        /// <summary>
        /// Gets or sets a value indicating whether this instance is visible.
        /// </summary>
        /// <value><c>true</c> if this instance is visible; otherwise, <c>false</c>.</value>
        [JsonIgnore]
        bool IsVisible { get; set; }

        /// <summary>
        /// Gets or sets the result value of the controls (if editable).
        /// </summary>
        /// <value>The result value.</value>
        [JsonIgnore]
        IInputControl ResultValue { get; set; }

        /// <summary>
        /// Specify if the input are only Numbers or also Operators 
        /// </summary>
        /// <value></value>
        [DefaultValue(FormulaModeEnum.Numbers)]
        [JsonProperty]
        [JsonConverter(typeof(StringEnumConverter))]
        FormulaModeEnum FormulaMode { get; set; }

        /// <summary>
        /// Sets/Gets if the photos should be saved in hte devices album by default
        /// </summary>
        /// <value></value>
        [DefaultValue(false)]
        [JsonProperty]
        bool SaveToAlbum { get; set; }

        /// <summary>
        /// Sets/Gets the Category
        /// </summary>
        /// <value></value>
        [DefaultValue(CategoryTypeEnum.Display)]
        [JsonIgnore]
        CategoryTypeEnum Category { get; set; }

        /// <summary>
        /// Sets/Gets the Name for the control
        /// </summary>
        /// <value></value>
        [JsonIgnore]
        string Name { get; }

        /// <summary>
        /// Sets/Gets the Description for control
        /// </summary>
        /// <value></value>
        [JsonIgnore]
        string Description { get; }

        /// <summary>
        /// Sets/Gets if the input field was set by assignments from the web v1 service
        /// </summary>
        /// <value></value>
        [JsonIgnore]
        [DefaultValue(false)]
        bool IsValueFromTask { get; set; }

        /// <summary>
        /// Sets/Gets if automatic positioning, height and width adjustment is enabled
        /// </summary>
        /// <value></value>
        [DefaultValue(true)]
        [JsonProperty]
        bool IsAutomaticPositionActive { get; set; }

        /// <summary>
        /// Sets/Gets the type of validation for the input control
        /// </summary>
        /// <value></value>
        [JsonProperty]
        string Mask { get; set; }

        /// <summary>
        /// Sets/Gets if the control should display more than item in the summary
        /// </summary>
        /// <value></value>
        [JsonProperty]
        bool CanMultiSelect { get; set; }

        /// <summary>
        /// Sets/Gets if the Control uses Auto complete
        /// </summary>
        /// <value></value>
        [JsonProperty]
        bool IsAutoComplete { get; set; }

        /// <summary>
        /// Sets/Gets if manual input is allowed, null for undetermined
        /// </summary>
        /// <value></value>
        [JsonProperty]
        bool? AllowManualInput { get; set; }

        /// <summary>
        /// Sets/Gets the repeat mode
        /// </summary>
        /// <value></value>
        [DefaultValue(RepeatModeEnum.Inline)]
        [JsonProperty]
        [JsonConverter(typeof(StringEnumConverter))]
        RepeatModeEnum? RepeatMode { get; set; }

        /// <summary>
        /// Sets/Gets the the Inputfield name the Formula was initialized for.
        /// </summary>
        /// <value></value>
        [JsonIgnore]
        List<string> IsFormulaInitializedForInputFieldName { get; set; }

        /// <summary>
        /// Sets/Gets the Mode of the summaryView
        /// </summary>
        /// <value></value>
        [JsonProperty]
        [JsonConverter(typeof(StringEnumConverter))]
        [DefaultValue(SummaryViewModeEnum.OnlyFaulty)]
        SummaryViewModeEnum? SummaryViewMode { get; set; }

        /// <summary>
        /// Sets/Gets the Photo resolution as resizing value
        /// </summary>
        /// <value></value>
        [JsonProperty]
        int? CustomPhotoResolution { get; set; }

        /// <summary>
        /// Sets/Gets a fixed width for the preview photo
        /// </summary>
        /// <value></value>
        [JsonProperty]
        int? FixedPhotoWidth { get; set; }

        /// <summary>
        /// Sets/Gets a fixed height for the preview photo
        /// </summary>
        /// <value></value>
        [JsonProperty]
        int? FixedPhotoHeight { get; set; }

        /// <summary>
        /// Sets/Gets the layout definitions for the Label of the control
        /// </summary>
        /// <value></value>
        ITextStyle LabelStyle { get; set; }

        /// <summary>
        /// Sets/Gets the layout definitions for the beoforeText of the control
        /// </summary>
        /// <value></value>
        ITextStyle BeforeTextStyle { get; set; }

        /// <summary>
        /// Sets/Gets the layout definitions for the text content of the control
        /// </summary>
        /// <value></value>
        ITextStyle ContentStyle { get; set; }

        /// <summary>
        /// Sets/Gets the mode for the images (square,circle, none)
        /// </summary>
        /// <value></value>
        [JsonProperty]
        [DefaultValue(ImageModeEnum.None)]
        [JsonConverter(typeof(StringEnumConverter))]
        ImageModeEnum? ImageMode { get; set; }

        /// <summary>
        /// Sets/Gets the barcode type
        /// </summary>
        /// <value></value>
        [JsonProperty]
        [JsonConverter(typeof(StringEnumConverter))]
        BarcodeTypesEnum? BarcodeType { get; set; }

        /// <summary>
        /// Sets/Gets the background color
        /// </summary>
        /// <value></value>
        [JsonProperty]
        [JsonConverter(typeof(ColorJsonConverter))]
        Color BackColor { get; set; }

        /// <summary>
        /// Sets/Gets if the barcode is the complete qrcode or can have additional content
        /// </summary>
        /// <value></value>
        [JsonProperty]
        bool? PureBarcode { get; set; }
    }
}
