/*
 * Holds one grid row as bindable state: the source control, either a form control or an HTML
 * element, on one side and the target table column on the other. Every property is a backing field
 * set through NotifyBase's SetProperty, and no setter checks anything. So rules such as a
 * sanitized field name, or a length that fits the column type, are kept by the code that fills the
 * row and not here.
 */
using System;
using System.Collections.ObjectModel;
using System.Data;
using DalnoFen.Interfaces.BriteNex;
using DalnoFen.Models;
using DalnoFen.Models.BriteNex;
using HtmlAgilityPack;
using static DalnoFen.AppTransformer.Usercontrol.Enumerations.Enumerations;

namespace DalnoFen.AppTransformer.Usercontrol.TransformHelper
{
    /// <summary>
    /// One row of the transformer grid: a form control and the table column it is written to.
    /// </summary>
    public class TransformerItem : NotifyBase, ITransformerItem
    {
        private bool _isItemSelected;
        private bool _isItemEditable;
        private string _formControlLabel;
        private string _formControlName;
        private bool _isInRepeatControl;
        private string _parentRepeatControlName;
        private FormControlTypesExtended _formControlType;
        private string _formControlValueIndexName;
        /// <summary>
        /// For rows that carry one part of a control's value, such as a GPS latitude or a file
        /// name, this says which part. The main file row of a photo keeps the enum's default.
        /// </summary>
        private FormControlValuePropertyTypes _formControlValuePropertyType;
        /// <summary>
        /// Starts as an empty collection, so FormControlValues is not null unless a caller sets
        /// null through the setter.
        /// </summary>
        private ObservableCollection<Value> _formControlValues = new ObservableCollection<Value>();
        private IFormControl _formControl;
        private string _tableName;
        private string _fieldName;
        private SqlDbType _fieldDataType;
        /// <summary>
        /// Null where the column type has no length. -1 stands for (MAX), as set for varbinary(max)
        /// and nvarchar(max) columns; otherwise it is a character count such as 255 or 20.
        /// </summary>
        private int? _fieldDataCharacterMaximumLength;
        private int? _fieldDataNumericPrecision;
        private int? _fieldDataNumericScale;
        private int? _fieldDataDateTimePrecision;
        private string _htmlControlID;
        private string _htmlControlType;
        /// <summary>
        /// The parsed HtmlAgilityPack element that the row refers to, kept next to its id and type
        /// text in the two fields above.
        /// </summary>
        private HtmlNode _htmlControlNode;

        public bool IsItemSelected { get => _isItemSelected; set => SetProperty(ref _isItemSelected, value); }
        public bool IsItemEditable { get => _isItemEditable; set => SetProperty(ref _isItemEditable, value); }
        public string FormControlLabel { get => _formControlLabel; set => SetProperty(ref _formControlLabel, value); }
        public string FormControlName { get => _formControlName; set => SetProperty(ref _formControlName, value); }
        public bool IsInRepeatControl { get => _isInRepeatControl; set => SetProperty(ref _isInRepeatControl, value); }
        public string ParentRepeatControlName { get => _parentRepeatControlName; set => SetProperty(ref _parentRepeatControlName, value); }
        public FormControlTypesExtended FormControlType { get => _formControlType; set => SetProperty(ref _formControlType, value); }
        public string FormControlValueIndexName { get => _formControlValueIndexName; set => SetProperty(ref _formControlValueIndexName, value); }
        public FormControlValuePropertyTypes FormControlValuePropertyType { get => _formControlValuePropertyType; set => SetProperty(ref _formControlValuePropertyType, value); }
        public ObservableCollection<Value> FormControlValues { get => _formControlValues; set => SetProperty(ref _formControlValues, value); }
        public IFormControl FormControl { get => _formControl; set => SetProperty(ref _formControl, value); }
        public string TableName { get => _tableName; set => SetProperty(ref _tableName, value); }
        /// <summary>
        /// A name assigned here is stored as given; TransformerHelper sanitizes names when it
        /// builds rows and again in SanitizeSqlFieldNames.
        /// </summary>
        public string FieldName { get => _fieldName; set => SetProperty(ref _fieldName, value); }
        public SqlDbType FieldDataType { get => _fieldDataType; set => SetProperty(ref _fieldDataType, value); }
        public int? FieldDataCharacterMaximumLength { get => _fieldDataCharacterMaximumLength; set => SetProperty(ref _fieldDataCharacterMaximumLength, value); }
        public int? FieldDataNumericPrecision { get => _fieldDataNumericPrecision; set => SetProperty(ref _fieldDataNumericPrecision, value); }
        public int? FieldDataNumericScale { get => _fieldDataNumericScale; set => SetProperty(ref _fieldDataNumericScale, value); }
        public int? FieldDataDateTimePrecision { get => _fieldDataDateTimePrecision; set => SetProperty(ref _fieldDataDateTimePrecision, value); }
        public string HtmlControlID { get => _htmlControlID; set => SetProperty(ref _htmlControlID, value); }
        public string HtmlControlType { get => _htmlControlType; set => SetProperty(ref _htmlControlType, value); }
        public HtmlNode HtmlControlNode { get => _htmlControlNode; set => SetProperty(ref _htmlControlNode, value); }
    }
}
