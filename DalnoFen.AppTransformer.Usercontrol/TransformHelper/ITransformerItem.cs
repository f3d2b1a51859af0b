/*
 * Declares the editable properties of one transformer row. They cover three sides of a mapping:
 * the form control (label, name, type, values and repeat-control membership), the SQL field
 * (table, field, type, length, precision and scale) and the HTML control (id, type and node).
 */
using System;
using DalnoFen.AppTransformer.Usercontrol.Enumerations;
 
namespace DalnoFen.AppTransformer.Usercontrol.TransformHelper
{
    /// <summary>
    /// transform item interface
    /// 
    /// </summary>
    internal interface ITransformerItem
    {
        /// <summary>
        /// The select-all command sets this flag for every item at once.
        /// </summary>
        bool IsItemSelected { get; set; }
        bool IsItemEditable { get; set; }
        string FormControlLabel { get; set; }
        string FormControlName { get; set; }
        bool IsInRepeatControl { get; set; }
        string ParentRepeatControlName { get; set; }
        Enumerations.Enumerations.FormControlTypesExtended FormControlType { get; set; }
        string FormControlValueIndexName { get; set; }
        Enumerations.Enumerations.FormControlValuePropertyTypes FormControlValuePropertyType { get; set; }
        System.Collections.ObjectModel.ObservableCollection<DalnoFen.Models.BriteNex.Value> FormControlValues { get; set; }
        DalnoFen.Interfaces.BriteNex.IFormControl FormControl { get; set; }
        string TableName { get; set; }
        string FieldName { get; set; }
        System.Data.SqlDbType FieldDataType { get; set; }
        /// <summary>
        /// Null means no length applies; it is reset to null when the field type carries no length.
        /// </summary>
        Nullable<int> FieldDataCharacterMaximumLength { get; set; }
        Nullable<int> FieldDataNumericPrecision { get; set; }
        Nullable<int> FieldDataNumericScale { get; set; }
        Nullable<int> FieldDataDateTimePrecision { get; set; }
        string HtmlControlID { get; set; }
        string HtmlControlType { get; set; }
        /// <summary>
        /// In Html_To_IxtaTo mode this node is the source for the form control names listed for the
        /// row.
        /// </summary>
        HtmlAgilityPack.HtmlNode HtmlControlNode { get; set; }
    }
}
