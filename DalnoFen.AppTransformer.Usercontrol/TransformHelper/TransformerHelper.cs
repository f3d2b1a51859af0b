/*
 * Turns the form controls of an app into transformer rows and keeps their column names usable as
 * SQL identifiers. CreateTransformerItemEntry classifies a control with
 * GetFormControlTypeExtended. By that type it adds one row, or the four file rows of a photo,
 * audio or drawing control, or six GPS rows. Every row is built by NewItem, which sanitizes the
 * field name, and then gets its column type and length. SanitizeSqlFieldNames can run over a whole
 * mapping again, since sanitizing a name that is already sanitized leaves it unchanged.
 */
using System.Collections.ObjectModel;
using System.Data;
using System.Text;
using DalnoFen.AppTransformer.Usercontrol.ViewModels;
using DalnoFen.Models.BriteNex;
using DalnoFen.Types;
using static DalnoFen.AppTransformer.Usercontrol.Enumerations.Enumerations;

namespace DalnoFen.AppTransformer.Usercontrol.TransformHelper
{
    /// <summary>
    /// Builds transformer items from the form controls of an app and keeps their column names
    /// valid SQL identifiers.
    /// </summary>
    internal class TransformerHelper
    {
        private readonly MainViewModel mainViewModel;

        public TransformerHelper(MainViewModel mainViewModel)
        {
            this.mainViewModel = mainViewModel;
        }

        /// <summary>
        /// Makes a SQL identifier of a name: every character that is not a letter, digit or
        /// underscore becomes "_", a leading digit gets a "_" in front, and the result is cut to
        /// the 128 characters SQL Server allows. Null gives an empty string.
        /// </summary>
        internal string SanitizeSqlFieldName(string fieldName)
        {
            // The check runs on the untrimmed name, so a name of only spaces passes it and yields
            // an empty string after Trim: the loop adds nothing and the leading-digit test is
            // guarded by Length > 0.
            if (string.IsNullOrEmpty(fieldName))
            {
                return string.Empty;
            }

            // The extra character of capacity covers the underscore that may be put in front.
            var result = new StringBuilder(fieldName.Length + 1);
            foreach (char c in fieldName.Trim())
            {
                // char.IsLetterOrDigit accepts Unicode letters, so "Länge" stays as it is, while
                // each space or punctuation mark becomes one underscore: "E-Mail Adresse" gives
                // "E_Mail_Adresse".
                result.Append(char.IsLetterOrDigit(c) || c == '_' ? c : '_');
            }
            // Example: " 3D Höhe (cm)" is trimmed to "3D Höhe (cm)", mapped to "3D_Höhe__cm_" and,
            // as it starts with a digit, becomes "_3D_Höhe__cm_".
            if (result.Length > 0 && char.IsDigit(result[0]))
            {
                result.Insert(0, '_');
            }
            // The cut comes after the underscore is inserted, so the 128 include it: a
            // 130-character name starting with a digit keeps "_" plus its first 127 characters.
            return result.Length > 128 ? result.ToString(0, 128) : result.ToString();
        }

        /// <summary>
        /// Sanitizes the field name of every item of the mapping in place and returns the mapping.
        /// </summary>
        internal ITransformerMapping SanitizeSqlFieldNames(ITransformerMapping transformerMapping)
        {
            // Only a property of each item changes, not the collection, so the foreach is not
            // disturbed. Items built by NewItem already have sanitized names and come through
            // unchanged.
            foreach (TransformerItem transformerItem in transformerMapping.TransformerItems)
            {
                transformerItem.FieldName = SanitizeSqlFieldName(transformerItem.FieldName);
            }
            // The same instance is returned, so the call can be used inline.
            return transformerMapping;
        }

        /// <summary>
        /// Adds the item(s) of one form control to the mapping: one column per control; photo,
        /// audio and drawing controls get their file columns, a GPS control one column per
        /// position value.
        /// </summary>
        internal void CreateTransformerItemEntry(ITransformerMapping transformerMapping, FormControl formControl, bool isItemSelected, bool isItemEditable, bool isTableFirstLevel, bool isInRepeatControl, string tableName)
        {
            // The extended type decides how many rows the control yields and, for single rows, the
            // column type.
            FormControlTypesExtended formControlType = GetFormControlTypeExtended(formControl);

            switch (formControlType)
            {
                case FormControlTypesExtended.Foto:
                case FormControlTypesExtended.Audio_Aufnahme:
                case FormControlTypesExtended.Zeichnung:
                    // The whole collection is passed because this branch adds four rows; the
                    // method classifies the control again by itself.
                    CreateFotoAudioDrawingMultiFieldControlTransformerItems(transformerMapping.TransformerItems, formControl, isItemSelected, isItemEditable, isTableFirstLevel, isInRepeatControl, tableName);
                    break;
                case FormControlTypesExtended.GPS_Koordinaten:
                    // Six rows in this fixed order. They all share the control's FormControlName,
                    // but each is bound to one position value through
                    // FormControlValuePropertyType.
                    foreach (FormControlValuePropertyTypes property in new[] { FormControlValuePropertyTypes.Latitude, FormControlValuePropertyTypes.Longitude, FormControlValuePropertyTypes.Altitude, FormControlValuePropertyTypes.Accuracy, FormControlValuePropertyTypes.LocationName, FormControlValuePropertyTypes.Timestamp })
                    {
                        // Enum ToString gives the member name, so a control named "Standort"
                        // yields "Standort_Latitude", "Standort_Longitude" and so on, before
                        // NewItem sanitizes them.
                        TransformerItem gpsItem = NewItem(formControl, formControlType, isItemSelected, isItemEditable, isInRepeatControl, tableName, $"{formControl.InputFieldName}_{property}");
                        gpsItem.FormControlValuePropertyType = property;
                        // Four of the six values are numbers stored as Float; only the place name
                        // is text, and only the timestamp keeps its offset.
                        gpsItem.FieldDataType = property == FormControlValuePropertyTypes.LocationName ? SqlDbType.NVarChar : property == FormControlValuePropertyTypes.Timestamp ? SqlDbType.DateTimeOffset : SqlDbType.Float;
                        gpsItem.FieldDataCharacterMaximumLength = property == FormControlValuePropertyTypes.LocationName ? 255 : (int?)null;
                        transformerMapping.TransformerItems.Add(gpsItem);
                    }
                    break;
                default:
                    // Every other type, including None for unknown controls, gives exactly one row
                    // named after the control, and SetFieldDataType then fills in its column type.
                    TransformerItem item = NewItem(formControl, formControlType, isItemSelected, isItemEditable, isInRepeatControl, tableName, formControl.InputFieldName);
                    SetFieldDataType(item);
                    transformerMapping.TransformerItems.Add(item);
                    break;
            }
        }

        /// <summary>
        /// Adds the four columns of a photo, audio or drawing control: the file itself and its
        /// description, file name and file format.
        /// </summary>
        internal void CreateFotoAudioDrawingMultiFieldControlTransformerItems(ObservableCollection<TransformerItem> transformerItems, FormControl formControl, bool isItemSelected, bool isItemEditable, bool isTableFirstLevel, bool isInRepeatControl, string tableName)
        {
            FormControlTypesExtended formControlType = GetFormControlTypeExtended(formControl);

            // The file row is added first. It is the only row here that does not set
            // FormControlValuePropertyType, so it keeps the enum's default.
            TransformerItem fileItem = NewItem(formControl, formControlType, isItemSelected, isItemEditable, isInRepeatControl, tableName, formControl.InputFieldName);
            fileItem.FieldDataType = SqlDbType.VarBinary;
            // -1 is the length SQL Server reports in INFORMATION_SCHEMA for (MAX) columns, so this
            // marks the column as varbinary(max).
            fileItem.FieldDataCharacterMaximumLength = -1;
            transformerItems.Add(fileItem);

            // For a control "Foto1", this adds "Foto1_Beschreibung" as nvarchar(max),
            // "Foto1_FileName" with 255 characters and "Foto1_FileFormat" with 20, after the
            // "Foto1" file row.
            foreach (var (suffix, property, length) in new[] { ("_Beschreibung", FormControlValuePropertyTypes.Description, -1), ("_FileName", FormControlValuePropertyTypes.FileName, 255), ("_FileFormat", FormControlValuePropertyTypes.FileFormat, 20) })
            {
                TransformerItem item = NewItem(formControl, formControlType, isItemSelected, isItemEditable, isInRepeatControl, tableName, formControl.InputFieldName + suffix);
                item.FormControlValuePropertyType = property;
                item.FieldDataType = SqlDbType.NVarChar;
                item.FieldDataCharacterMaximumLength = length;
                transformerItems.Add(item);
            }
        }

        /// <summary>
        /// Sets the fields every row shares, but no column type or length; every caller sets those
        /// afterwards. The label falls back to Title when Label is null or empty. FormControlName
        /// keeps the raw InputFieldName while FieldName is sanitized, so all rows of one GPS or
        /// file control share a FormControlName but differ in FieldName.
        /// </summary>
        private TransformerItem NewItem(FormControl formControl, FormControlTypesExtended formControlType, bool isItemSelected, bool isItemEditable, bool isInRepeatControl, string tableName, string fieldName)
        {
            return new TransformerItem
            {
                IsItemSelected = isItemSelected,
                IsItemEditable = isItemEditable,
                IsInRepeatControl = isInRepeatControl,
                FormControl = formControl,
                FormControlName = formControl.InputFieldName,
                FormControlLabel = string.IsNullOrEmpty(formControl.Label) ? formControl.Title : formControl.Label,
                FormControlType = formControlType,
                TableName = tableName,
                FieldName = SanitizeSqlFieldName(fieldName)
            };
        }

        /// <summary>
        /// The column type that holds the value of a control of the item's type.
        /// </summary>
        private static void SetFieldDataType(TransformerItem item)
        {
            // Only the binary and text branches set a length. The others leave
            // FieldDataCharacterMaximumLength as it is, which is null on a row fresh from NewItem.
            switch (item.FormControlType)
            {
                case FormControlTypesExtended.Zahlenfeld_ganzzahlig:
                case FormControlTypesExtended.Bewertungssterne:
                case FormControlTypesExtended.Punkteskala:
                    item.FieldDataType = SqlDbType.Int;
                    break;
                case FormControlTypesExtended.Zahlenfeld_dezimal:
                    item.FieldDataType = SqlDbType.Float;
                    break;
                case FormControlTypesExtended.Datumserfassung:
                    item.FieldDataType = SqlDbType.Date;
                    break;
                case FormControlTypesExtended.Zeiterfassung:
                    item.FieldDataType = SqlDbType.Time;
                    break;
                case FormControlTypesExtended.Datums_Zeiterfassung:
                    item.FieldDataType = SqlDbType.DateTime;
                    break;
                case FormControlTypesExtended.Zeitstempel:
                    item.FieldDataType = SqlDbType.DateTimeOffset;
                    break;
                // Pictures, signatures and documents are stored as whole files in varbinary(max).
                case FormControlTypesExtended.Bild:
                case FormControlTypesExtended.Unterschrift:
                case FormControlTypesExtended.Dokument:
                    item.FieldDataType = SqlDbType.VarBinary;
                    item.FieldDataCharacterMaximumLength = -1;
                    break;
                case FormControlTypesExtended.Textfeld_mehrzeilig:
                case FormControlTypesExtended.Beschreibungstext:
                    item.FieldDataType = SqlDbType.NVarChar;
                    item.FieldDataCharacterMaximumLength = -1;
                    break;
                // Reached by single-line text, digits-only text, checkbox, option, list, barcode,
                // formula and None types, among others; each becomes nvarchar(255).
                default:
                    item.FieldDataType = SqlDbType.NVarChar;
                    item.FieldDataCharacterMaximumLength = 255;
                    break;
            }
        }

        /// <summary>
        /// The grid's type of a form control, from its type and its text or time mode.
        /// </summary>
        private static FormControlTypesExtended GetFormControlTypeExtended(FormControl formControl)
        {
            // TextMode is read only for textboxes, and Mode only for date-time controls; every
            // other control type maps by its type alone.
            switch (formControl.Type)
            {
                case FormControlType.Textbox:
                    switch (formControl.TextMode)
                    {
                        // IsNumeric becomes an integer column, while IsNumber maps to a text type
                        // and ends up as nvarchar(255) in SetFieldDataType.
                        case TextboxMode.IsNumeric: return FormControlTypesExtended.Zahlenfeld_ganzzahlig;
                        case TextboxMode.IsDouble:
                        case TextboxMode.IsCurrency: return FormControlTypesExtended.Zahlenfeld_dezimal;
                        case TextboxMode.IsNumber: return FormControlTypesExtended.Textfeld_nurZiffern;
                        case TextboxMode.IsCapsOnly: return FormControlTypesExtended.Textfeld_nurGrossbuchstaben;
                        case TextboxMode.IsPhoneNumber: return FormControlTypesExtended.Telefonnummernfeld;
                        case TextboxMode.IsMailInput: return FormControlTypesExtended.EMailfeld;
                        case TextboxMode.IsMultiLine: return FormControlTypesExtended.Textfeld_mehrzeilig;
                        default: return FormControlTypesExtended.Textfeld_einzeilig;
                    }
                case FormControlType.DateTime:
                    switch (formControl.Mode)
                    {
                        case TimeMode.Date: return FormControlTypesExtended.Datumserfassung;
                        case TimeMode.Time: return FormControlTypesExtended.Zeiterfassung;
                        case TimeMode.TimeStamp: return FormControlTypesExtended.Zeitstempel;
                        // Any other time mode counts as date plus time, so it becomes a DateTime
                        // column.
                        default: return FormControlTypesExtended.Datums_Zeiterfassung;
                    }
                case FormControlType.Checkbox: return FormControlTypesExtended.Kontrollkästchen;
                case FormControlType.RadioButton: return FormControlTypesExtended.Optionsfelder;
                case FormControlType.Options:
                case FormControlType.DataSet:
                case FormControlType.AutoComplete: return FormControlTypesExtended.Auswahlliste;
                case FormControlType.Barcode: return FormControlTypesExtended.Barcode_QRCode;
                case FormControlType.StarRating: return FormControlTypesExtended.Bewertungssterne;
                case FormControlType.RatingScale:
                case FormControlType.Slider: return FormControlTypesExtended.Punkteskala;
                case FormControlType.Image: return FormControlTypesExtended.Bild;
                case FormControlType.Camera: return FormControlTypesExtended.Foto;
                case FormControlType.Signature: return FormControlTypesExtended.Unterschrift;
                case FormControlType.Drawing: return FormControlTypesExtended.Zeichnung;
                case FormControlType.Gps:
                case FormControlType.Location: return FormControlTypesExtended.GPS_Koordinaten;
                case FormControlType.Document:
                case FormControlType.File: return FormControlTypesExtended.Dokument;
                case FormControlType.Text: return FormControlTypesExtended.Beschreibungstext;
                case FormControlType.Formula: return FormControlTypesExtended.Formel;
                case FormControlType.Audio: return FormControlTypesExtended.Audio_Aufnahme;
                // Unmatched control types give None, which yields a single nvarchar(255) row.
                default: return FormControlTypesExtended.None;
            }
        }
    }
}
