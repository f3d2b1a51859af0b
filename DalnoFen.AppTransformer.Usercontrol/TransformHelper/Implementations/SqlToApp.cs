/*
 * Builds a mobile app's form and its PRIS mapping from the schema of a SQL Server database.
 * CreateMappingFromSource reads INFORMATION_SCHEMA.COLUMNS for every defined table. It turns each
 * column into a selected TransformerItem whose form control type comes from the column's SQL type
 * and name, and it drops system columns when IsDatabaseOrganice is set. WriteMappingToTarget turns
 * the selected items into FormControls and places them on pages of mainViewModel.IxtaToModel
 * according to the layout design. CreateFinalPrisMapping fills a Mapping with app id, type and
 * name, resolves primary keys for mainViewModel.PRIS_Mapping.Tables, and adds relations and one
 * MapItem per selected item. All three methods share state only through the MainViewModel passed
 * to the constructor, and the other two read the kind of ITransformerMapping that
 * CreateMappingFromSource returns.
 */
using DalnoFen.Models.BriteNex;
using DalnoFen.Models.Pris;
using DalnoFen.Interfaces;
using DalnoFen.Interfaces.BriteNex;
using DalnoFen.Interfaces.Pris;
using DalnoFen.Types;
using DalnoFen.AppTransformer.Usercontrol.ViewModels;
using System.Linq;
using System;
using System.Collections.Generic;
using System.Data.SqlClient;
using System.Data;
using DalnoFen.AppTransformer.Usercontrol.Enumerations;
using static DalnoFen.AppTransformer.Usercontrol.Enumerations.Enumerations;

namespace DalnoFen.AppTransformer.Usercontrol.TransformHelper.Implementations
{
    /// <summary>
    /// Holds no state besides the view model, so repeated calls work on whatever the view model
    /// currently holds, and objects reached through it are changed in place.
    /// </summary>
    public class SqlToApp : ITransformerFactoryItem
    {
        /// <summary>
        /// Supplies the SQL connection string, the defined table names, PRIS_Mapping (tables,
        /// relations, database flag) and the target IxtaToModel; every method reads or mutates data
        /// through this reference.
        /// </summary>
        private readonly MainViewModel mainViewModel;

        public SqlToApp(MainViewModel mainViewModel)
        {
            // The reference is stored without a null check, so a null view model fails only when a
            // method first dereferences it.
            this.mainViewModel = mainViewModel;
        }

        /// <summary>
        /// Creates a PRIS mapping from the source of an incoming SQL database.
        /// </summary>
        public void CreateFinalPrisMapping(ITransformerMapping transformerMapping, IxtaTo ixtaToModel, Mapping pRISMapping, MappingTypes mappingType)
        {
            // The app id comes from the model's Id when it has one; otherwise the mapping gets a
            // fixed GUID, so AppId is set on either path.
            if (ixtaToModel.Id is not null)
                pRISMapping.AppId = ixtaToModel.Id.Value;
            else
                pRISMapping.AppId = Guid.Parse("99999999-9999-9999-9999-999999999999");

            // Only Result and Task set Name; the default branch records the type as Result but
            // leaves Name, IsTaskMapping and TaskMapping as the caller passed them.
            switch (mappingType)
            {
                case MappingTypes.Result:
                    pRISMapping.MappingType = MappingTypes.Result;
                    pRISMapping.IsTaskMapping = false;
                    // The suffix is local time as day, month, four-digit year, a hyphen, then
                    // 24-hour hours, minutes and seconds (15 characters), so two mappings created
                    // in the same second get the same name.
                    pRISMapping.Name = string.Format("Ergebnis-Mapping_Auto-Creator_{0}", DateTime.Now.ToString("ddMMyyyy-HHmmss"));
                    break;
                case MappingTypes.Task:
                    pRISMapping.MappingType = MappingTypes.Task;
                    pRISMapping.IsTaskMapping = true;
                    // A task mapping starts with an empty TaskMapping object; any existing one on
                    // pRISMapping is replaced.
                    pRISMapping.TaskMapping = new TaskMapping();
                    pRISMapping.Name = string.Format("Aufgaben-Mapping_Auto-Creator_{0}", DateTime.Now.ToString("ddMMyyyy-HHmmss"));
                    break;
                default:
                    pRISMapping.MappingType = MappingTypes.Result;
                    break;
            }

            // These steps change mainViewModel.PRIS_Mapping.Tables, not the pRISMapping argument.
            // With the flag set, every table gets the fixed key "ID" and identity "__Org_RecordNo"
            // without touching the server; otherwise the key is looked up per table.
            if (mainViewModel.PRIS_Mapping.Database.IsDatabaseOrganice)
            {
                foreach (var table in mainViewModel.PRIS_Mapping.Tables)
                {
                    table.PrimaryKeyField = "ID";
                    table.IdentityField = "__Org_RecordNo";
                }

            }
            else
            {
                // A single connection serves the primary-key lookups for all tables and is closed
                // after the loop.
                SqlConnection conn = new SqlConnection(mainViewModel.DatabaseViewModel.SqlConnectionString);
                conn.Open();

                foreach (var table in mainViewModel.PRIS_Mapping.Tables)
                {
                    // KEY_COLUMN_USAGE lists every key column, and OBJECTPROPERTY keeps those
                    // whose constraint is a primary key. The filter is by table name alone,
                    // without a schema. ExecuteScalar returns only the first column of the first
                    // row, so a composite key yields one of its columns.
                    var sqlPrimaryKeyFieldQuery = new SqlCommand(@"SELECT column_name FROM INFORMATION_SCHEMA.KEY_COLUMN_USAGE WHERE OBJECTPROPERTY(OBJECT_ID(constraint_name), 'IsPrimaryKey') = 1 AND table_name = @tableName", conn);
                    sqlPrimaryKeyFieldQuery.CommandType = CommandType.Text;
                    // A null table name is sent as an empty string, which matches no table and so
                    // leaves the key empty.
                    sqlPrimaryKeyFieldQuery.Parameters.AddWithValue("@tableName", table.Name ?? string.Empty);
                    // A table without a primary key returns no row, so ExecuteScalar gives null,
                    // the cast keeps null, and the field becomes an empty string instead of null.
                    table.PrimaryKeyField = (string)sqlPrimaryKeyFieldQuery.ExecuteScalar() ?? string.Empty;
                }

                conn.Close();
            }

            // Adds one Relation per table with only MasterTable set. Existing relations are not
            // checked, so a second call appends the same entries again.
            foreach (var table in mainViewModel.PRIS_Mapping.Tables)
            {
                mainViewModel.PRIS_Mapping.Relations.Add(new Relation
                {
                    MasterTable = table.Name
                });
            }

            // Only items with IsItemSelected set become MapItems; deselected items are left out of
            // the mapping entirely.
            foreach (var transformerItem in transformerMapping.TransformerItems)
            {
                if (transformerItem.IsItemSelected)
                {
                    // SourceName links the mapping to the form control, while Table and Field name
                    // the database column the value is written to; both task and update use are
                    // switched on for every item.
                    var mapItem = new MapItem
                    {
                        SourceName = transformerItem.FormControlName,
                        Table = transformerItem.TableName,
                        Field = transformerItem.FieldName,
                        UseForTasks = true,
                        UseForUpdate = true
                    };

                    if (mapItem != null)
                    {
                        // MapItems must already exist on pRISMapping; the method adds to it and
                        // does not create it.
                        pRISMapping.MapItems.Add(mapItem);
                    }
                }
            }
        }

        /// <summary>
        /// Creates a custom application mapping.
        /// </summary>
        public ITransformerMapping CreateMappingFromSource()
        {
            // Each name from CommonHelper is queried with its own connection, opened at the start
            // of the loop body and closed at its end.
            var definedTableNames = mainViewModel.CommonHelper.GetDefinedTableNames();

            var transformerMapping = new TransformerMapping();

            foreach (var tableName in definedTableNames)
            {
                SqlConnection conn = new SqlConnection(mainViewModel.DatabaseViewModel.SqlConnectionString);
                conn.Open();

                DataTable tableSchema = new DataTable();

                // Filtering on TABLE_NAME alone returns the columns of every table with that name,
                // in any schema, and all of them become items under the same TableName.
                using (SqlDataAdapter sqlInfoSchema = new SqlDataAdapter(@"SELECT * FROM INFORMATION_SCHEMA.COLUMNS As C WHERE C.TABLE_NAME = @tableName", conn))
                {
                    sqlInfoSchema.SelectCommand.Parameters.AddWithValue("@tableName", tableName ?? string.Empty);
                    sqlInfoSchema.Fill(tableSchema);
                }

                foreach (DataRow tableRow in tableSchema.Rows)
                {
                    // Single-line text is the fallback, and any SqlDbType not named in the switch
                    // below keeps it, for example Variant, Xml or Timestamp.
                    var formControlTypesExtended = Enumerations.Enumerations.FormControlTypesExtended.Textfeld_einzeilig;

                    // The column name serves both as FieldName and as the visible FormControlName
                    // of the item.
                    string fieldName = tableRow["COLUMN_NAME"].ToString();

                    // Columns that do not apply to a type come back as DBNull, whose ToString is
                    // empty, so TryParse fails and the value becomes null. Example: nvarchar(50)
                    // gives 50, nvarchar(max) gives -1 and an int column gives null.
                    int? fieldDataCharacterMaximumLength = int.TryParse(tableRow["CHARACTER_MAXIMUM_LENGTH"].ToString(), out int characterMaximumLength) ? characterMaximumLength : null;

                    int? fieldDataNumericPrecision = int.TryParse(tableRow["NUMERIC_PRECISION"].ToString(), out int numericPrecision) ? numericPrecision : null;

                    int? fieldDataNumericScale = int.TryParse(tableRow["NUMERIC_SCALE"].ToString(), out int numericScale) ? numericScale : null;

                    // NUMERIC_PRECISION, NUMERIC_SCALE and DATETIME_PRECISION go through the same
                    // parse, so each is null unless the column type reports it.
                    int? fieldDataDateTimePrecision = int.TryParse(tableRow["DATETIME_PRECISION"].ToString(), out int dateTimePrecision) ? dateTimePrecision : null;

                    // INFORMATION_SCHEMA reports DATA_TYPE in lower case ("nvarchar",
                    // "datetime2"), which is why the parse ignores case. A type name with no
                    // SqlDbType member of the same name is read as Decimal for "numeric" and as
                    // Variant otherwise, which the switch below leaves a single-line text field.
                    if (!Enum.TryParse(tableRow["DATA_TYPE"].ToString(), true, out SqlDbType fieldDataType))
                    {
                        fieldDataType = tableRow["DATA_TYPE"].ToString() == "numeric" ? SqlDbType.Decimal : SqlDbType.Variant;
                    }

                    // Picks the form control from the parsed type. Example: "datetime2" parses to
                    // DateTime2 and becomes Datums_Zeiterfassung, and "bit" becomes
                    // Kontrollkästchen.
                    switch (fieldDataType)
                    {
                        case SqlDbType.SmallInt:
                        case SqlDbType.TinyInt:
                        case SqlDbType.Int:
                        case SqlDbType.BigInt:
                            formControlTypesExtended = Enumerations.Enumerations.FormControlTypesExtended.Zahlenfeld_ganzzahlig;
                            break;
                        case SqlDbType.SmallMoney:
                        case SqlDbType.Real:
                        case SqlDbType.Float:
                        case SqlDbType.Decimal:
                        case SqlDbType.Money:
                            formControlTypesExtended = Enumerations.Enumerations.FormControlTypesExtended.Zahlenfeld_dezimal;
                            break;
                        case SqlDbType.Date:
                            formControlTypesExtended = Enumerations.Enumerations.FormControlTypesExtended.Datumserfassung;
                            break;
                        case SqlDbType.SmallDateTime:
                        case SqlDbType.DateTime:
                        case SqlDbType.DateTime2:
                        case SqlDbType.DateTimeOffset:
                            formControlTypesExtended = Enumerations.Enumerations.FormControlTypesExtended.Datums_Zeiterfassung;
                            break;
                        case SqlDbType.Time:
                            formControlTypesExtended = Enumerations.Enumerations.FormControlTypesExtended.Zeiterfassung;
                            break;
                        case SqlDbType.Char:
                        case SqlDbType.VarChar:
                        case SqlDbType.NChar:
                        case SqlDbType.NVarChar:
                            // Name checks come before the length check, so a column "Telefon" of
                            // type nvarchar(max) becomes a phone field, not multi-line text.
                            // Matches are case-insensitive substrings, so "KundenEmail" gives
                            // EMailfeld and "MobilePhone" gives Telefonnummernfeld. Only a length
                            // of -1, the value reported for MAX types, on NChar, VarChar or
                            // NVarChar gives multi-line text.
                            if (fieldName.IndexOf("telefon", 0, StringComparison.CurrentCultureIgnoreCase) != -1 || fieldName.IndexOf("telefax", 0, StringComparison.CurrentCultureIgnoreCase) != -1 || fieldName.IndexOf("phone", 0, StringComparison.CurrentCultureIgnoreCase) != -1)
                                formControlTypesExtended = Enumerations.Enumerations.FormControlTypesExtended.Telefonnummernfeld;
                            else if (fieldName.IndexOf("email", 0, StringComparison.CurrentCultureIgnoreCase) != -1 || fieldName.IndexOf("e-mail", 0, StringComparison.CurrentCultureIgnoreCase) != -1)
                                formControlTypesExtended = Enumerations.Enumerations.FormControlTypesExtended.EMailfeld;
                            else if (fieldDataType is SqlDbType.NChar && fieldDataCharacterMaximumLength == -1 || fieldDataType is SqlDbType.VarChar && fieldDataCharacterMaximumLength == -1 || fieldDataType is SqlDbType.NVarChar && fieldDataCharacterMaximumLength == -1)
                                formControlTypesExtended = Enumerations.Enumerations.FormControlTypesExtended.Textfeld_mehrzeilig;
                            else
                                formControlTypesExtended = Enumerations.Enumerations.FormControlTypesExtended.Textfeld_einzeilig;
                            break;
                        case SqlDbType.Text:
                        case SqlDbType.NText:
                            formControlTypesExtended = Enumerations.Enumerations.FormControlTypesExtended.Textfeld_mehrzeilig;
                            break;
                        case SqlDbType.UniqueIdentifier:
                            formControlTypesExtended = Enumerations.Enumerations.FormControlTypesExtended.Textfeld_einzeilig;
                            // 36 is the length of a GUID in its hyphenated text form. It is stored
                            // on the item and later becomes the text box Maximum through
                            // SetFormControlMaximum.
                            fieldDataCharacterMaximumLength = 36;
                            break;
                        case SqlDbType.Binary:
                        case SqlDbType.VarBinary:
                        case SqlDbType.Image:
                            // Binary, varbinary and image columns become document fields, which
                            // WriteMappingToTarget creates without a length limit.
                            formControlTypesExtended = Enumerations.Enumerations.FormControlTypesExtended.Dokument;
                            break;
                        case SqlDbType.Bit:
                            formControlTypesExtended = Enumerations.Enumerations.FormControlTypesExtended.Kontrollkästchen;
                            break;
                    }

                    // Every new item starts selected. FieldDataType is kept so that
                    // WriteMappingToTarget can choose numeric bounds, and the character length is
                    // kept for text limits.
                    var transformerItem = new TransformerItem
                    {
                        IsItemSelected = true,
                        TableName = tableName,
                        FieldName = fieldName,
                        FieldDataType = fieldDataType,
                        FieldDataCharacterMaximumLength = fieldDataCharacterMaximumLength,
                        FieldDataNumericPrecision = fieldDataNumericPrecision,
                        FieldDataNumericScale = fieldDataNumericScale,
                        FieldDataDateTimePrecision = fieldDataDateTimePrecision,
                        FormControlName = fieldName,
                        FormControlType = formControlTypesExtended
                    };

                    transformerMapping.TransformerItems.Add(transformerItem);
                }

                conn.Close();
            }

            // Filtering runs once after all tables are read, so system columns from every table
            // are removed together.
            FilterOrganiceSpecificColumns(transformerMapping);

            // Returns a new mapping on each call; nothing is stored on the view model here.
            return transformerMapping;
        }

        /// <summary>
        /// Removes the Organice-specific system columns ("__Org_" fields, ID and creation/modification fields).
        /// </summary>
        private void FilterOrganiceSpecificColumns(TransformerMapping transformerMapping)
        {
            // Columns are removed only when IsDatabaseOrganice is set; otherwise the mapping is
            // returned unchanged.
            if (mainViewModel.PRIS_Mapping.Database.IsDatabaseOrganice)
            {
                // Iterates over a copy so that removing from TransformerItems does not change the
                // collection being enumerated.
                var transformerItemsToRemove = transformerMapping.TransformerItems.ToList();

                foreach (var transformerItem in transformerItemsToRemove)
                {
                    // Matches by column name regardless of table: any name starting with "__Org_",
                    // plus the exact names ID, AngelegtAm, AngelegtDurch, ModifiziertAm and
                    // ModifiziertDurch, compared case-sensitively.
                    if (transformerItem.FieldName.StartsWith("__Org_") || transformerItem.FieldName == "ID" || transformerItem.FieldName == "AngelegtAm" || transformerItem.FieldName == "AngelegtDurch" || transformerItem.FieldName == "ModifiziertAm" || transformerItem.FieldName == "ModifiziertDurch")
                    {
                        transformerMapping.TransformerItems.Remove(transformerItem);
                    }
                }
            }
        }

        /// <summary>
        /// Does nothing unless the mapping, IxtaToModel and its Layout are all non-null. Each item
        /// is cast to TransformerItem in the foreach, so an ITransformerMapping holding another
        /// item type throws InvalidCastException.
        /// </summary>
        public void WriteMappingToTarget(ITransformerMapping transformerMapping)
        {
            if (transformerMapping != null && mainViewModel.IxtaToModel != null && mainViewModel.IxtaToModel.Layout != null)
            {
                // Declared outside the loop, so an item whose FormControlType matches no case
                // below continues with the control left from the previous item, or with this
                // initial empty one.
                var formControl = new FormControl();

                foreach (TransformerItem transformerItem in transformerMapping.TransformerItems)
                {
                    if (transformerItem.IsItemSelected)
                    {
                        // Every case sets the same common fields: the model's LogTimestamp, the
                        // item's FormControlName as input field name, label and title, and a fresh
                        // Guid as Id.
                        switch (transformerItem.FormControlType)
                        {
                            case FormControlTypesExtended.Zahlenfeld_ganzzahlig:
                                // Whole-number columns become a numeric text box whose bounds
                                // depend on the stored SQL type.
                                formControl = new FormControl(FormControlType.Textbox)
                                {
                                    LogTimestamp = mainViewModel.IxtaToModel.LogTimestamp,
                                    TextMode = TextboxMode.IsNumeric,
                                    InputFieldName = transformerItem.FormControlName,
                                    Label = transformerItem.FormControlName,
                                    Title = transformerItem.FormControlName,
                                    Id = Guid.NewGuid()
                                };

                                // TinyInt is bounded 0 to 255 and SmallInt -32768 to 32768. Int
                                // and BigInt share int.MinValue to int.MaxValue. Types not listed
                                // leave Minimum and Maximum unset.
                                switch (transformerItem.FieldDataType)
                                {
                                    case SqlDbType.TinyInt:
                                        formControl.Minimum = 0;
                                        formControl.Maximum = 255;
                                        break;
                                    case SqlDbType.SmallInt:
                                        formControl.Minimum = -32768;
                                        formControl.Maximum = 32768;
                                        break;
                                    case SqlDbType.Int:
                                        formControl.Minimum = int.MinValue;
                                        formControl.Maximum = int.MaxValue;
                                        break;
                                    case SqlDbType.BigInt:
                                        formControl.Minimum = int.MinValue;
                                        formControl.Maximum = int.MaxValue;
                                        break;
                                }
                                break;
                            case FormControlTypesExtended.Zahlenfeld_dezimal:
                                // Decimal columns become a double text box. Items parsed from
                                // "numeric" arrive here as SqlDbType.Decimal.
                                formControl = new FormControl(FormControlType.Textbox)
                                {
                                    LogTimestamp = mainViewModel.IxtaToModel.LogTimestamp,
                                    TextMode = TextboxMode.IsDouble,
                                    InputFieldName = transformerItem.FormControlName,
                                    Label = transformerItem.FormControlName,
                                    Title = transformerItem.FormControlName,
                                    Id = Guid.NewGuid()
                                };

                                // SmallMoney gets ±214749; Real, Float, Decimal and Money all get
                                // the int range as bounds.
                                switch (transformerItem.FieldDataType)
                                {
                                    case SqlDbType.SmallMoney:
                                        formControl.Minimum = -214749;
                                        formControl.Maximum = 214749;
                                        break;
                                    case SqlDbType.Real:
                                        formControl.Minimum = int.MinValue;
                                        formControl.Maximum = int.MaxValue;
                                        break;
                                    case SqlDbType.Float:
                                        formControl.Minimum = int.MinValue;
                                        formControl.Maximum = int.MaxValue;
                                        break;
                                    case SqlDbType.Decimal:
                                        formControl.Minimum = int.MinValue;
                                        formControl.Maximum = int.MaxValue;
                                        break;
                                    case SqlDbType.Money:
                                        formControl.Minimum = int.MinValue;
                                        formControl.Maximum = int.MaxValue;
                                        break;
                                }
                                break;
                            case FormControlTypesExtended.Datumserfassung:
                                // Date-only columns become a DateTime control in date mode; the
                                // next two cases differ only in Mode.
                                formControl = new FormControl(FormControlType.DateTime)
                                {
                                    LogTimestamp = mainViewModel.IxtaToModel.LogTimestamp,
                                    Mode = TimeMode.Date,
                                    InputFieldName = transformerItem.FormControlName,
                                    Label = transformerItem.FormControlName,
                                    Title = transformerItem.FormControlName,
                                    Id = Guid.NewGuid()
                                };
                                break;
                            case FormControlTypesExtended.Datums_Zeiterfassung:
                                formControl = new FormControl(FormControlType.DateTime)
                                {
                                    LogTimestamp = mainViewModel.IxtaToModel.LogTimestamp,
                                    Mode = TimeMode.DateTime,
                                    InputFieldName = transformerItem.FormControlName,
                                    Label = transformerItem.FormControlName,
                                    Title = transformerItem.FormControlName,
                                    Id = Guid.NewGuid()
                                };
                                break;
                            case FormControlTypesExtended.Zeiterfassung:
                                formControl = new FormControl(FormControlType.DateTime)
                                {
                                    LogTimestamp = mainViewModel.IxtaToModel.LogTimestamp,
                                    Mode = TimeMode.Time,
                                    InputFieldName = transformerItem.FormControlName,
                                    Label = transformerItem.FormControlName,
                                    Title = transformerItem.FormControlName,
                                    Id = Guid.NewGuid()
                                };
                                break;
                            case FormControlTypesExtended.Textfeld_einzeilig:
                                // Maximum comes from the column's character length through
                                // SetFormControlMaximum. Example: nvarchar(100) gives 100,
                                // nvarchar(max) gives int.MaxValue and uniqueidentifier gives 36.
                                formControl = new FormControl(FormControlType.Textbox)
                                {
                                    LogTimestamp = mainViewModel.IxtaToModel.LogTimestamp,
                                    TextMode = TextboxMode.IsSingleLine,
                                    InputFieldName = transformerItem.FormControlName,
                                    Label = transformerItem.FormControlName,
                                    Title = transformerItem.FormControlName,
                                    Id = Guid.NewGuid(),
                                    Maximum = SetFormControlMaximum(transformerItem.FieldDataCharacterMaximumLength)
                                };
                                break;
                            case FormControlTypesExtended.Textfeld_mehrzeilig:
                                formControl = new FormControl(FormControlType.Textbox)
                                {
                                    LogTimestamp = mainViewModel.IxtaToModel.LogTimestamp,
                                    TextMode = TextboxMode.IsMultiLine,
                                    InputFieldName = transformerItem.FormControlName,
                                    Label = transformerItem.FormControlName,
                                    Title = transformerItem.FormControlName,
                                    Id = Guid.NewGuid(),
                                    Maximum = SetFormControlMaximum(transformerItem.FieldDataCharacterMaximumLength)
                                };
                                break;
                            // The schema switch in CreateMappingFromSource never assigns this
                            // type, and the same holds for caps-only, radio buttons, option list,
                            // barcode, stars, image, photo, signature, drawing and GPS; these
                            // cases apply only to items given such a type by other means.
                            case FormControlTypesExtended.Textfeld_nurZiffern:
                                formControl = new FormControl(FormControlType.Textbox)
                                {
                                    LogTimestamp = mainViewModel.IxtaToModel.LogTimestamp,
                                    TextMode = TextboxMode.IsNumber,
                                    InputFieldName = transformerItem.FormControlName,
                                    Label = transformerItem.FormControlName,
                                    Title = transformerItem.FormControlName,
                                    Id = Guid.NewGuid(),
                                    Maximum = SetFormControlMaximum(transformerItem.FieldDataCharacterMaximumLength)
                                };
                                break;
                            case FormControlTypesExtended.Textfeld_nurGrossbuchstaben:
                                formControl = new FormControl(FormControlType.Textbox)
                                {
                                    LogTimestamp = mainViewModel.IxtaToModel.LogTimestamp,
                                    TextMode = TextboxMode.IsCapsOnly,
                                    InputFieldName = transformerItem.FormControlName,
                                    Label = transformerItem.FormControlName,
                                    Title = transformerItem.FormControlName,
                                    Id = Guid.NewGuid(),
                                    Maximum = SetFormControlMaximum(transformerItem.FieldDataCharacterMaximumLength)
                                };
                                break;
                            case FormControlTypesExtended.Telefonnummernfeld:
                                formControl = new FormControl(FormControlType.Textbox)
                                {
                                    LogTimestamp = mainViewModel.IxtaToModel.LogTimestamp,
                                    TextMode = TextboxMode.IsPhoneNumber,
                                    InputFieldName = transformerItem.FormControlName,
                                    Label = transformerItem.FormControlName,
                                    Title = transformerItem.FormControlName,
                                    Id = Guid.NewGuid(),
                                    Maximum = SetFormControlMaximum(transformerItem.FieldDataCharacterMaximumLength)
                                };
                                break;
                            case FormControlTypesExtended.EMailfeld:
                                formControl = new FormControl(FormControlType.Textbox)
                                {
                                    LogTimestamp = mainViewModel.IxtaToModel.LogTimestamp,
                                    TextMode = TextboxMode.IsMailInput,
                                    InputFieldName = transformerItem.FormControlName,
                                    Label = transformerItem.FormControlName,
                                    Title = transformerItem.FormControlName,
                                    Id = Guid.NewGuid(),
                                    Maximum = SetFormControlMaximum(transformerItem.FieldDataCharacterMaximumLength)
                                };
                                break;
                            case FormControlTypesExtended.Dokument:
                                // Document controls get no Maximum, so the length of binary
                                // columns is not carried over.
                                formControl = new FormControl(FormControlType.Document)
                                {
                                    LogTimestamp = mainViewModel.IxtaToModel.LogTimestamp,
                                    InputFieldName = transformerItem.FormControlName,
                                    Label = transformerItem.FormControlName,
                                    Title = transformerItem.FormControlName,
                                    Id = Guid.NewGuid()
                                };
                                break;
                            case FormControlTypesExtended.Kontrollkästchen:
                                formControl = new FormControl(FormControlType.Checkbox)
                                {
                                    LogTimestamp = mainViewModel.IxtaToModel.LogTimestamp,
                                    InputFieldName = transformerItem.FormControlName,
                                    Label = transformerItem.FormControlName,
                                    Title = transformerItem.FormControlName,
                                    Id = Guid.NewGuid()
                                };

                                // A checkbox needs at least one selectable value; this one value
                                // uses the control name as both text and content.
                                formControl.Values.Add(new Value { Text = transformerItem.FormControlName, Content = transformerItem.FormControlName });
                                break;
                            case FormControlTypesExtended.Optionsfelder:
                                // Radio-button and option-list controls are created without any
                                // Values, so their choices must be added later.
                                formControl = new FormControl(FormControlType.RadioButton)
                                {
                                    LogTimestamp = mainViewModel.IxtaToModel.LogTimestamp,
                                    InputFieldName = transformerItem.FormControlName,
                                    Label = transformerItem.FormControlName,
                                    Title = transformerItem.FormControlName,
                                    Id = Guid.NewGuid()
                                };
                                break;
                            case FormControlTypesExtended.Auswahlliste:
                                formControl = new FormControl(FormControlType.Options)
                                {
                                    LogTimestamp = mainViewModel.IxtaToModel.LogTimestamp,
                                    InputFieldName = transformerItem.FormControlName,
                                    Label = transformerItem.FormControlName,
                                    Title = transformerItem.FormControlName,
                                    Id = Guid.NewGuid()
                                };
                                break;
                            case FormControlTypesExtended.Barcode_QRCode:
                                formControl = new FormControl(FormControlType.Barcode)
                                {
                                    LogTimestamp = mainViewModel.IxtaToModel.LogTimestamp,
                                    InputFieldName = transformerItem.FormControlName,
                                    Label = transformerItem.FormControlName,
                                    Title = transformerItem.FormControlName,
                                    Id = Guid.NewGuid()
                                };
                                break;
                            case FormControlTypesExtended.Bewertungssterne:
                                formControl = new FormControl(FormControlType.StarRating)
                                {
                                    LogTimestamp = mainViewModel.IxtaToModel.LogTimestamp,
                                    InputFieldName = transformerItem.FormControlName,
                                    Label = transformerItem.FormControlName,
                                    Title = transformerItem.FormControlName,
                                    Id = Guid.NewGuid()
                                };
                                break;
                            case FormControlTypesExtended.Bild:
                                formControl = new FormControl(FormControlType.Image)
                                {
                                    LogTimestamp = mainViewModel.IxtaToModel.LogTimestamp,
                                    InputFieldName = transformerItem.FormControlName,
                                    Label = transformerItem.FormControlName,
                                    Title = transformerItem.FormControlName,
                                    Id = Guid.NewGuid()
                                };
                                break;
                            case FormControlTypesExtended.Foto:
                                formControl = new FormControl(FormControlType.Camera)
                                {
                                    LogTimestamp = mainViewModel.IxtaToModel.LogTimestamp,
                                    InputFieldName = transformerItem.FormControlName,
                                    Label = transformerItem.FormControlName,
                                    Title = transformerItem.FormControlName,
                                    Id = Guid.NewGuid()
                                };
                                break;
                            case FormControlTypesExtended.Unterschrift:
                                formControl = new FormControl(FormControlType.Signature)
                                {
                                    LogTimestamp = mainViewModel.IxtaToModel.LogTimestamp,
                                    InputFieldName = transformerItem.FormControlName,
                                    Label = transformerItem.FormControlName,
                                    Title = transformerItem.FormControlName,
                                    Id = Guid.NewGuid()
                                };
                                break;
                            case FormControlTypesExtended.Zeichnung:
                                formControl = new FormControl(FormControlType.Drawing)
                                {
                                    LogTimestamp = mainViewModel.IxtaToModel.LogTimestamp,
                                    InputFieldName = transformerItem.FormControlName,
                                    Label = transformerItem.FormControlName,
                                    Title = transformerItem.FormControlName,
                                    Id = Guid.NewGuid()
                                };
                                break;
                            case FormControlTypesExtended.GPS_Koordinaten:
                                formControl = new FormControl(FormControlType.Gps)
                                {
                                    LogTimestamp = mainViewModel.IxtaToModel.LogTimestamp,
                                    InputFieldName = transformerItem.FormControlName,
                                    Label = transformerItem.FormControlName,
                                    Title = transformerItem.FormControlName,
                                    Id = Guid.NewGuid()
                                };
                                break;
                        }

                        // Set after the switch, so it applies to whichever control the variable
                        // holds, including one carried over from an earlier item.
                        formControl.ReferenceId = Guid.Parse("99999999-9999-9999-9999-999999999999");

                        // Only the Profi, Standard and Grouped designs place controls; any other
                        // design leaves the app's pages untouched.
                        switch (mainViewModel.IxtaToModel.Layout.PredefinedDesign)
                        {
                            // In the Profi design each field gets its own page, titled
                            // after the field and holding one section with that single control.
                            case Design.Profi:
                                // Controls with an empty InputFieldName, for example from an item
                                // with an empty FormControlName, are skipped and get no page.
                                if (formControl != null && !string.IsNullOrEmpty(formControl.InputFieldName))
                                {
                                    var page = new Page();
                                    page.Id = Guid.NewGuid();
                                    page.ReferenceId = Guid.Parse("99999999-9999-9999-9999-999999999999");
                                    page.Title = transformerItem.FormControlName;
                                    var section = new FormControl(FormControlType.Group);
                                    section.Id = Guid.NewGuid();
                                    section.ReferenceId = Guid.Parse("99999999-9999-9999-9999-999999999999");
                                    page.Content.Add(section);

                                    // First() is the group section added just above, so the
                                    // control lands in that page's only section.
                                    page.Content.First().FormControls.Add(formControl);
                                    mainViewModel.IxtaToModel.Pages.Add(page);
                                }
                                break;
                            case Design.Standard:
                            case Design.Grouped:
                                if (formControl != null && !string.IsNullOrEmpty(formControl.InputFieldName))
                                {
                                    // Standard and Grouped put every field on a single first
                                    // page, which is created on demand when the app has no pages
                                    // yet.
                                    if (mainViewModel.IxtaToModel.Pages.Count == 0)
                                    {
                                        mainViewModel.IxtaToModel.Pages.Add(new Page { Id = Guid.NewGuid(), ReferenceId = Guid.Parse("99999999-9999-9999-9999-999999999999") });
                                    }

                                    // A new "App-Creator" group is appended unless the first
                                    // page's last content item already has that title, so fields
                                    // from one call, or from repeated calls, keep going into the
                                    // same group. Example: a page holding only a group "Kontakt"
                                    // gets an "App-Creator" group after it when the first field
                                    // arrives, and later fields reuse it.
                                    if (mainViewModel.IxtaToModel.Pages.First().Content.Count == 0 || mainViewModel.IxtaToModel.Pages.First().Content.Last().Title != "App-Creator")
                                    {
                                        mainViewModel.IxtaToModel.Pages.First().Content.Add(new FormControl(FormControlType.Group)
                                        {
                                            Title = "App-Creator",
                                            Id = Guid.NewGuid(),
                                            ReferenceId = Guid.Parse("99999999-9999-9999-9999-999999999999")
                                        });
                                    }

                                    // An empty, untitled-for-App-Creator group at the start of the
                                    // first page is marked deleted through DeletedAt instead of
                                    // being removed from Content. The check runs for every field,
                                    // so DeletedAt is overwritten with a later time while that
                                    // group stays empty.
                                    if (mainViewModel.IxtaToModel.Pages.First().Content.First().Title != "App-Creator" && (mainViewModel.IxtaToModel.Pages.First().Content.First().Type == FormControlType.Group && mainViewModel.IxtaToModel.Pages.First().Content.First().FormControls.Count == 0))
                                    {
                                        mainViewModel.IxtaToModel.Pages.First().Content.First().DeletedAt = DateTimeOffset.Now;
                                    }

                                    // After the step above, the last content item is always the
                                    // "App-Creator" group, so each control is added there.
                                    mainViewModel.IxtaToModel.Pages.First().Content.Last().FormControls.Add(formControl);
                                }
                                break;
                        }
                    }
                }
            }
        }

        /// <summary>
        /// Converts a stored column length into a text box Maximum: -1 (MAX types) becomes
        /// int.MaxValue, any other value is passed through, and null becomes 0.
        /// </summary>
        private int SetFormControlMaximum(int? fieldDataCharacterMaximumLength)
        {
            if(fieldDataCharacterMaximumLength.HasValue)
            {
                if (fieldDataCharacterMaximumLength.HasValue && fieldDataCharacterMaximumLength.Value == -1)
                    return int.MaxValue;
                else
                    return fieldDataCharacterMaximumLength.Value;
            }
            // Null is the value stored when CHARACTER_MAXIMUM_LENGTH was DBNull for the column.
            return 0;
        }
    }
}
