using DalnoFen.AppTransformer.Usercontrol.ViewModels;
using DalnoFen.Interfaces.BriteNex;
using DalnoFen.Interfaces.Pris;
using DalnoFen.Models.BriteNex;
using DalnoFen.Models.Pris;
using DalnoFen.Portal;
using DalnoFen.Types;
using System;
using System.Collections.Generic;
using System.Data;
using System.Data.SqlClient;
using System.Linq;
using System.Text;
using static DalnoFen.AppTransformer.Usercontrol.Enumerations.Enumerations;

namespace DalnoFen.AppTransformer.Usercontrol.TransformHelper.Implementations
{
    /// <summary>
    /// Implementation of ITransformerFactoryItem, which describes IxtaTo/SQL mappings and creates a new apps.pris mapping/create IxtaTo and SQL tables.
    /// </summary>
    internal class AppToSql : ITransformerFactoryItem
    {
        #region fields, ctor
        private readonly MainViewModel mainViewModel;
        /// <summary>
        /// ctor with dependency injection.
        /// </summary>
        /// <param name="mainViewModel"></param>
        public AppToSql(MainViewModel mainViewModel)
        {
            this.mainViewModel = mainViewModel;
        }
        #endregion

        #region interface
        /// <summary>
        /// Creates TransformerItems by comparing an existing SQL data structure from the database with a selected project that is divided into pages, form controls, subforms and table rows.
        /// </summary>
        /// <returns>TransformerMapping</returns>
        public ITransformerMapping CreateMappingFromSource()
        {
            // Vars.
            var transformerMapping = new TransformerMapping();
            // The flat list also contains the children of subforms, repetitions and table rows, so
            // nested controls are matched against map items too.
            var formControlsList = mainViewModel.CommonHelper.GetIxtaToFormControlsFlat(mainViewModel.IxtaToModel); // Flat list source of all form controls from all pages recursively with SubFormControl, RepeatableFormControl and FormControlTableRow.

            #region load pris mapping sql table definition / columns
            var mapItems = mainViewModel.PRIS_Mapping.MapItems; // apps.pris mapping instructions (PrisMapping.Mapitems). It contains defintion PrisMapping[FormControlName] => SQL_TableName[FieldName].
            List<string> tableNames = mainViewModel.CommonHelper.GetDefinedTableNames(); // List of table names from current apps.pris mapping.
            var sqlTableInfos = new List<SqlTableInfo>(); // SQL table infos of all tables in current apps.pris mapping.
            foreach (var tableName in tableNames) // For each existing table in apps.pris mapping ...
            {
                // Tables that do not exist yet add no rows, so their columns count as missing.
                sqlTableInfos.AddRange(GetSqlTableInfos(tableName)); // Add TableInfo object with matching TableName.
            }
            #endregion

            // Check fo empty SQL DB mapping (for new apps.pris mapping). New mapping is empty if we have no table created yet. The are no new tables for appending new columns.
            if (mainViewModel.PrisMappingSelectorViewModel.IsCreateNewMappingChkBoxChecked)
            {
                // All form controls get TransformerItems, columns and display name are provided.
                foreach (var formControl in formControlsList) // For each form control element in current IxtaTo target model ...
                {
                    // A new mapping has no existing map items, so every control gets an item aimed
                    // at the first (master) table. Column names and display names are generated
                    // from the control.
                    mainViewModel.TransformerHelper.CreateTransformerItemEntry(transformerMapping, formControl, true, true, true, false, mainViewModel.PRIS_Mapping.Tables.First().Name); // Create transformer item entry.
                }
            }
            else // When appending columns on an already existing SQL database ...
            {
                // Get all form controls to which there is no corresponding map item in the current PRIS mapping file.
                IEnumerable<FormControl> formControlsWithoutCorrespondingMapItems = formControlsList.Where(p => !mapItems.Any(p2 => p2.SourceName == p.InputFieldName)); // Filter out form controls without corresponding map item.

                // Group all form controls by the form control name with all corresponding map items from PRIS mapping.
                formControlsList.GroupJoin(mapItems, // (includes form controls without corresponding map items)
                first => first.InputFieldName, // Left outer join on InputFieldName = SourceName.
                second => second.SourceName, // Right outer join on InputFieldName = SourceName.
                (first, matches) => new
                {
                    first,
                    matches // Group result set by child basis using "into" keyword.
                })
                .Where(a => a.matches.Any()) // Filter out form controls without corresponding map items.
                .Select(a => a.first)
                .ToList();

                // Filter out existing form controls from current IxtaTo not in the current apps.pris map file.
                List<IMapItem> mapItemsWithCorrespondingFormControls = mapItems.GroupJoin(formControlsList, // (includes map items without corresponding form controls)
                first => first.SourceName, // Left outer join on InputFieldName = SourceName.
                second => second.InputFieldName, // Right outer join on InputFieldName = SourceName.
                (first, matches) => new
                {
                    first,
                    matches // Group result set by child basis using "into" keyword
                })
                .Where(a => a.matches.Any()) // Filter out map items without corresponding form controls. This filters in only form controls in the current apps.pris map file.
                .Select(a => a.first)
                .GroupBy(
                p => p.SourceName) // Combine duplicates caused by multiple apps.pris map entries. Keep the first instance only.
                .Select(g => g.First())
                .ToList();

                // For all new form controls, call method CreateTransformerItemEntry with simulated mapping and value property types (Initial TransformerItem list).
                foreach (var formControl in formControlsWithoutCorrespondingMapItems) // For each existing form control element in current IxtaTo target model ...
                {
                    mainViewModel.TransformerHelper.CreateTransformerItemEntry(transformerMapping, formControl, true, true, true, false, mainViewModel.PRIS_Mapping.Tables.First().Name); // Create transformer item entry.
                }

                // For all form controls, which have an existing mapItem, call method CreateTransformerItemEntry with deserialized mapping and value property types (Initial TransformerItem list).
                foreach (var mapItem in mapItemsWithCorrespondingFormControls) // For each MapItem in loaded apps.pris mapping ...
                {
                    // First cannot fail, because the list above keeps only map items whose
                    // SourceName matches a control.
                    FormControl formControl = formControlsList.First(x => x.InputFieldName == mapItem.SourceName); // Get form controls, that belongs a map item.

                    // Map items with no table name are treated as master table items.
                    if (mapItem.Table == mainViewModel.PRIS_Mapping.Tables.First().Name || string.IsNullOrEmpty(mapItem.Table)) // Get form controls that are saved in the master table (group replacement for Control maps this incorrectly original)
                    {
                        mainViewModel.TransformerHelper.CreateTransformerItemEntry(transformerMapping, formControl, false, false, true, false, mainViewModel.PRIS_Mapping.Tables.First().Name); // using simulated mapping and not detailed mapping
                    }
                    else // Get remaining form controls - these form controls were saved detail tables in the mapping ...
                    {
                        // Items saved in a detail table keep that table as their target.
                        mainViewModel.TransformerHelper.CreateTransformerItemEntry(transformerMapping, formControl, false, false, false, false, mapItem.Table); // using simulated mapping and not detailed mapping
                    }
                }

                // For all deleted form controls in IxtaTo, create new TransformerItem.
                IEnumerable<IMapItem> mapItemsWithoutCorrespondingSqlFields = mapItems.Where(x => string.IsNullOrEmpty(x.SourceName)); // Filter out empty SourceName in map items.

                foreach (var mapItem in mapItemsWithoutCorrespondingSqlFields) // For each TransformerItem ... do a line check ...
                {
                    // If the column already exists, the item only documents it and stays
                    // unselected, so no column is added.
                    if (sqlTableInfos.Exists(a => a.ColumnName == mapItem.Field && a.TableName == mapItem.Table)) // If sql column exists AND table exists - then its a deleted form control element ...
                    {
                        SqlTableInfo sqlTableInfo = sqlTableInfos.First(a => a.ColumnName == mapItem.Field && a.TableName == mapItem.Table); // Get first SqlTableInfo with matching name.

                        transformerMapping.TransformerItems.Add(new TransformerItem // Create new TransformerItem for a deleted form control.
                        {
                            IsItemSelected = false,
                            TableName = mapItem.Table,
                            FieldName = mapItem.Field,
                            FormControlName = string.Empty,
                            FormControlType = FormControlTypesExtended.None,
                            FieldDataType = sqlTableInfo.ColumnSqlDbDataType,
                            FieldDataCharacterMaximumLength = sqlTableInfo.ColumnCharacterMaximumLength,
                            FormControl = null
                        });
                    }
                    else // ... else if the sql column or the table is not existing ... then its a new form control element AND new table ...
                    {
                        // Parse Enum EmptyControlValuePropertyType from map value property, because for new transformer items...
                        Enum.TryParse<EmptyControlValuePropertyType>(mapItem.ValueProperty, out EmptyControlValuePropertyType emptyControlValuePropertyType); // ParseEnum-Class native .Net 4.5, Caution: Enum literal values are hard coded.

                        // ... we can simulate a pseudo transformer item here (internal project file fields). Create new TransformerItem for a deleted form control.
                        SqlDbType fieldDataType = GetFieldDataTypeByPropertyValue(emptyControlValuePropertyType); // Get datatype by property value and by the datatype of the source form control.
                        // Example: AppName gives NVarChar with length 100, written later as
                        // NVarChar(100); JSON gives -1, written as NVarChar(MAX).
                        int? characterMaxLength = GetFieldDataMaxLengthByPropertyValue(emptyControlValuePropertyType); // Get data max length by SqlDbType enum type.

                        // New TransformerItem.
                        transformerMapping.TransformerItems.Add(new TransformerItem
                        {
                            IsItemSelected = true,
                            TableName = mapItem.Table,
                            FieldName = mapItem.Field,
                            FormControlName = string.Empty,
                            FormControlType = FormControlTypesExtended.None,
                            FieldDataType = fieldDataType,
                            FieldDataCharacterMaximumLength = characterMaxLength,
                            FormControl = null
                        });
                    }
                }

                // Replace the field names of the transformer items by the field names from the apps.pris mapping file.
                foreach (TransformerItem transformerItem in transformerMapping.TransformerItems) // ... do a line check ...
                {
                    if (transformerItem.FormControl != null && transformerItem.FormControl.InputFieldName != null) // When transformerItem.FormControl object is not empty ...
                    {
                        // Only the first map item per control is used when several exist.
                        IMapItem mapItem = mapItems.FirstOrDefault(x => x.SourceName == transformerItem?.FormControl?.InputFieldName); // Get mapping item by form controls InputFieldName.

                        if (mapItem != null && mapItem.Field != null) // When mapItem and it's field is present and both fields are not identical ...
                        {
                            if (transformerItem.FieldName != mapItem.Field) // When field name form transformer item does not match the field name from the PRIS mapping file item ...
                            {
                                // The field name stored in the mapping wins over the generated
                                // name, so existing columns are matched by their real name in the
                                // check below.
                                transformerItem.FieldName = mapItem.Field; // ... we switch the pseudo field name in transformerMapping "_RecNr", "_MSync" by repalcing the true field name with the field name from the PRIS mapping file item .
                            }
                        }
                    }
                }

                // Un-check non existing column entries. Check the remaining items.
                foreach (TransformerItem transformerItem in transformerMapping.TransformerItems)
                {
                    // This must run after the renaming above; otherwise generated names would not
                    // match existing columns and those columns would be added again.
                    if (sqlTableInfos.Exists(y => y.ColumnName == transformerItem.FieldName && y.TableName == transformerItem.TableName)) // If ColumnName and TableName already exists (TableInfos is from the existing SQL database DB creator ...
                    {
                        transformerItem.IsItemSelected = false; // Then its an existing item - we don't need to add it again.
                    }
                    else if (transformerItem.FormControlType == FormControlTypesExtended.Beschreibungstext
                        || transformerItem.FormControlType == FormControlTypesExtended.Bild
                        || (transformerItem.FormControlType == FormControlTypesExtended.Dokument && !mainViewModel.TransformerViewModel.IsShowNonInputControlsChecked)) // We filter form controls that contain only information ...
                    {
                        transformerItem.IsItemSelected = false; // Then its an existing item - we don't need to add it again.
                    }
                    else
                    {
                        transformerItem.IsItemSelected = true;
                    }
                }
            }

            // Sanitize the field names of all selected transformer items.
            foreach (TransformerItem transformerItem in transformerMapping.TransformerItems)
            {
                // Only selected names are sanitized. Unselected items refer to existing columns
                // whose names must stay exactly as they are in the database.
                if (transformerItem.IsItemSelected)
                {
                    transformerItem.FieldName = mainViewModel.TransformerHelper.SanitizeSqlFieldName(transformerItem.FieldName);
                }
            }

            // Fix IxtaTo form controls inside repeat form controls - they only get names from the parent container with childs but without own information.
            foreach (var formControl in formControlsList) // For each form control in the IxtaTo ...
            {
                // Only horizontal repetitions with children are handled; child items are found by
                // matching FormControlName to the child's InputFieldName.
                if (formControl.Type == DalnoFen.Types.FormControlType.Repeat && formControl.FormControls != null) // If form controls is a repeat form control and has subform controls ...
                {
                    foreach (var repetitionFormControl in formControl.FormControls) // For each child control in the parent repeat form control ...
                    {
                        // Get all TransformerItems, which are in the the childs of the repeat form control (IList<FormControl>).
                        IEnumerable<TransformerItem> transformerItemsInRepeatFormControl = transformerMapping.TransformerItems.Where(x => x.FormControlName == repetitionFormControl.InputFieldName);

                        foreach (var transformerItem in transformerItemsInRepeatFormControl) // Mark all transforemr items as "Inside repeat form control (childs)".
                        {
                            transformerItem.IsInRepeatControl = true; // Mark transformer item as "Inside repeat form control (childs)".
                            // This stores the name of the parent repeat container so that later
                            // steps can group the child items.
                            transformerItem.ParentRepeatControlName = formControl.InputFieldName; // Save the name of the parent repeat form control.
                        }
                    }
                }
            }

            // Return transformerMapping of source app.
            return transformerMapping;
        }

        /// <summary>
        /// Write TransformerItems, which can be send to SQLDB creator.
        /// </summary>
        /// <param name="transformerMapping">ITransformerMapping</param>
        public void WriteMappingToTarget(ITransformerMapping transformerMapping)
        {
            #region add sql table & columns
            // The stored connection string is encrypted and must be decrypted before SqlClient can
            // use it; every database call in this method goes through this builder.
            SqlConnectionStringBuilder connectionStringBuilder = new SqlConnectionStringBuilder(EncryptionHelper.Decrypt(mainViewModel.PRIS_Mapping.Database.ConnectionString));
            string commandText = string.Empty;
            // The first table of the mapping is treated as the master table throughout this class.
            string masterTableName = mainViewModel.PRIS_Mapping.Tables.First().Name; // Get master table name from mapItem.
            List<string> tableNamesList = mainViewModel.PRIS_Mapping.Tables.Select(t => t.Name).ToList();

            // Tables must be created master first, because every detail table's CREATE statement
            // contains a foreign key that references an existing table.
            SortTableNamesList(tableNamesList); // Sort apps.pris mapping tables based on their dependencies and relations.

            // Create sql data tables for every table in apps.pris mapping file if necessary (if not existing).
            foreach (string tableName in tableNamesList) // For each apps.pris mapping table in mapping file ...
            {
                // All tables are created before any columns are added, so the later ALTER
                // statements always find their table.
                if (CheckSqlTableExistance(connectionStringBuilder.ConnectionString, tableName) == false) // If the current apps.pris mapping table from mapping file do not exists in database ...
                {
                    // Write to creator debug window.
                    mainViewModel.CommonHelper.WriteToAppCreatorDebugWindow(string.Format("Erstelle SQL-Tabelle \"{0}\"...", tableName));

                    // Create new table if it do not exists.
                    commandText = CreateSqlTableCommandText2(connectionStringBuilder.ConnectionString, tableName);
                    ExecuteNonQuerySqlCommand(connectionStringBuilder.ConnectionString, commandText);

                    // Write to creator debug window.
                    mainViewModel.CommonHelper.WriteToAppCreatorDebugWindow(string.Format("SQL-Tabelle \"{0}\" erstellt.", tableName));
                }
            }

            // Check for task specific columns, when the apps.pris mapping typ is task mapping. Extend existing tables (master table).
            if (mainViewModel.CreatorViewModel.IsCreateTaskPrisMappingChkBoxChecked)
            {
                // TaskGUID stands for the whole set of task columns. All six are added in one
                // ALTER statement, so when TaskGUID exists the set is assumed to be present, and
                // running this again does not add them twice.
                if (CheckSqlColumnExistance(connectionStringBuilder.ConnectionString, masterTableName, "TaskGUID") == false)
                {
                    mainViewModel.CommonHelper.WriteToAppCreatorDebugWindow(string.Format("Erweitere Master-Tabelle \"{0}\" mit Aufgaben spezifischen Spalten ...", mainViewModel.PRIS_Mapping.Tables.First().Name));
                    // This runs after the table creation loop, so a master table created in the
                    // same run is extended as well.
                    AddTaskSpecificSqlColunmsMasterTable(connectionStringBuilder.ConnectionString, masterTableName);
                    mainViewModel.CommonHelper.WriteToAppCreatorDebugWindow(string.Format("Master-Tabelle \"{0}\" erweitert.", masterTableName));
                }
            }

            // (Extend existing detail tables - new check needed - they may not have been created in the data base yet!).
            foreach (string tableName in tableNamesList) // For each apps.pris mapping table in mapping file ...
            {
                // Check for task specific columns, when the apps.pris mapping typ is task mapping. Extend existing tables (Detail tables).
                if (mainViewModel.CreatorViewModel.IsCreateTaskPrisMappingChkBoxChecked)
                {
                    // The master table is skipped here because it received its task columns in the
                    // block above. Only detail tables lacking TaskReferenceGUID are altered.
                    if (tableName != masterTableName && CheckSqlColumnExistance(connectionStringBuilder.ConnectionString, tableName, "TaskReferenceGUID") == false)
                    {
                        mainViewModel.CommonHelper.WriteToAppCreatorDebugWindow(string.Format("Erweitere Detail-Tabelle \"{0}\" mit Aufgaben spezifischen Spalten ...", tableName));
                        AddTaskSpecificSqlColunmsDetailTable(connectionStringBuilder.ConnectionString, tableName);
                        mainViewModel.CommonHelper.WriteToAppCreatorDebugWindow(string.Format("Detail-Tabelle \"{0}\" erweitert.", tableName));
                    }
                }
            }

            // Create or extend sql data tables. Create sql table columns for every form control (transformerMapping.TransformerItems) if necessary (if not existing). Create sql tables and get the columns. The columns contain the corresponding form control name!
            foreach (string tableName in tableNamesList) // For each apps.pris mapping table in mapping file ...
            {
                // Filter all transformer mapping items exists existing tables.
                var transformerItemsPerTable = transformerMapping.TransformerItems.Where(t => t.TableName == tableName && !CheckSqlColumnExistance(connectionStringBuilder.ConnectionString, t.TableName, t.FieldName)).ToList();
                // Tables with no missing columns are left untouched and produce no log output.
                if (transformerItemsPerTable.Count > 0)
                {
                    // Write to creator debug window.
                    mainViewModel.CommonHelper.WriteToAppCreatorDebugWindow(string.Format("Erweitere SQL-Tabelle \"{0}\"...", tableName));

                    // Create add/alter table commend and execute it on server.
                    commandText = AlterSqlTableColumnsCommandText(transformerItemsPerTable);
                    // The text is empty when none of the remaining items is selected; executing an
                    // empty command would fail.
                    if (commandText != string.Empty) // This (and the internal restriction to filter existing table columns) prevents altering the table columns with empty list.
                    {
                        ExecuteNonQuerySqlCommand(connectionStringBuilder.ConnectionString, commandText);
                    }
                    // Write to creator debug window.
                    mainViewModel.CommonHelper.WriteToAppCreatorDebugWindow(string.Format("SQL-Tabelle \"{0}\" mit {1} Spalten erweitert.", tableName, transformerItemsPerTable.Count(x => x.IsItemSelected == true).ToString()));
                }
            }
            #endregion
        }

        /// <summary>
        /// Method creates or update the final apps.pris mapping with the chosen items from the Creator view and the form controls with possible real or simulated TransformerItem elements.
        /// </summary>
        /// <param name="transformerMapping">TransformerMapping object.</param>
        /// <param name="ixtaToModel">IxtaTo object.</param>
        /// <param name="pRISMapping">apps.pris mapping object.</param>
        /// <param name="mappingType">apps.pris mapping type.</param>
        public void CreateFinalPrisMapping(ITransformerMapping transformerMapping, IxtaTo ixtaToModel, Mapping pRISMapping, DalnoFen.Types.MappingTypes mappingType)
        {
            // Check if new apps.pris mapping is chosen - if true, create new apps.pris mapping with specified options from view model, else update currently selected mapping file.
            if (mainViewModel.PrisMappingSelectorViewModel.IsCreateNewMappingChkBoxChecked)
            {
                // Clear all old map items (Keep tables and database configuration intact).
                mainViewModel.PRIS_Mapping.MapItems.Clear();

                // Map items were cleared just before this, because CreateNewPrisMapping only
                // appends to the list while tables and database settings are kept.
                CreateNewPrisMapping(transformerMapping, ixtaToModel, pRISMapping, mappingType);
            }
            else
            {
                // An existing mapping keeps its map items; ExtendPrisMapping appends only selected
                // transformer items.
                ExtendPrisMapping(transformerMapping, ixtaToModel, pRISMapping, mappingType);
            }
        }
        #endregion

        #region private / internal methods
        /// <summary>
        /// Method get SQL-table column info objects (table column name, table column datatype, character length - if datatype has can have length value).
        /// </summary>
        /// <param name="tableName">Table name string.</param>
        /// <returns>List of SqlTableInfos</returns>
        private List<SqlTableInfo> GetSqlTableInfos(string tableName)
        {
            List<SqlTableInfo> result = new List<SqlTableInfo>();

            using (SqlConnection connection = new SqlConnection(mainViewModel.DatabaseViewModel.SqlConnectionString))
            {
                connection.Open();
                DataTable schema = new DataTable();

                // Query the columns of the table.
                using (SqlDataAdapter dataAdapter = new SqlDataAdapter("SELECT * FROM INFORMATION_SCHEMA.COLUMNS As C WHERE C.TABLE_NAME = @table", connection))
                {
                    // A null table name is sent as an empty string, so the parameter is never null
                    // and the query simply returns no rows.
                    dataAdapter.SelectCommand.Parameters.Add("@table", SqlDbType.NVarChar).Value = tableName ?? string.Empty;
                    dataAdapter.Fill(schema);
                }

                // Each INFORMATION_SCHEMA row is one column of the table; a table that does not
                // exist yields an empty list rather than an error.
                foreach (DataRow row in schema.Rows) // For each column in the table ...
                {
                    var columnName = row["COLUMN_NAME"].ToString(); // Column name of the SQL database.
                    // CHARACTER_MAXIMUM_LENGTH is DBNull for non-character types, so ToString()
                    // yields an empty string, TryParse fails and the value becomes null. Columns
                    // declared as (MAX) report -1, which is kept as -1 here and later turned back
                    // into "(MAX)".
                    int? maxLength = int.TryParse(row["CHARACTER_MAXIMUM_LENGTH"].ToString(), out int characterMaximumLength) ? characterMaximumLength : (int?)null; // Maximum character length (for datatypes nvarchar, nchar), max -1.
                    int.TryParse(row["NUMERIC_PRECISION"].ToString(), out int numericPrecision); // Total count of integer - ignored.
                    int.TryParse(row["NUMERIC_SCALE"].ToString(), out int numericScale); // Total count of decimals - ignored.
                    int.TryParse(row["DATETIME_PRECISION"].ToString(), out int dateTimePrecision); // Time and date length - ignored.
                    // DATA_TYPE holds lower-case names such as "nvarchar" or "uniqueidentifier",
                    // so it is parsed case-insensitively onto SqlDbType. A type name that has no
                    // SqlDbType member of the same name is read as Decimal for "numeric" and as
                    // Variant otherwise.
                    if (!Enum.TryParse(row["DATA_TYPE"].ToString(), true, out SqlDbType sqlDbType)) // Datatype. Parse enum type for database datatype.
                    {
                        sqlDbType = row["DATA_TYPE"].ToString() == "numeric" ? SqlDbType.Decimal : SqlDbType.Variant;
                    }

                    // Add info object.
                    result.Add(new SqlTableInfo(tableName, columnName, sqlDbType, maxLength));
                }

                connection.Close();
            }
            return result;
        }
        /// <summary>
        /// Gets SqlDbType object by task specific property types of EmptyControlValuePropertyType-Enum only.
        /// </summary>
        /// <param name="valuePropertyType">EmptyControlValuePropertyType</param>
        /// <returns>SqlDbType</returns>
        private SqlDbType GetFieldDataTypeByPropertyValue(EmptyControlValuePropertyType valuePropertyType)
        {
            switch (valuePropertyType)
            {
                case EmptyControlValuePropertyType.TimeStamp:
                    // TimeStamp values are stored with their offset as DateTimeOffset.
                    return SqlDbType.DateTimeOffset;
                case EmptyControlValuePropertyType.Id:
                    return SqlDbType.UniqueIdentifier;
                case EmptyControlValuePropertyType.AppId:
                    return SqlDbType.UniqueIdentifier;
                case EmptyControlValuePropertyType.AppName:
                    return SqlDbType.NVarChar;
                case EmptyControlValuePropertyType.AppVersion:
                    return SqlDbType.NVarChar;
                case EmptyControlValuePropertyType.CreatorAppVersion:
                    return SqlDbType.NVarChar;
                case EmptyControlValuePropertyType.XMLVersion:
                    return SqlDbType.NVarChar;
                case EmptyControlValuePropertyType.DoneUserId:
                    return SqlDbType.NVarChar;
                case EmptyControlValuePropertyType.PDFReport:
                    // PDF reports are binary and get VarBinary, with -1 as length, which means
                    // (MAX).
                    return SqlDbType.VarBinary;
                case EmptyControlValuePropertyType.JSON:
                    return SqlDbType.NVarChar;
                default:
                    // Unknown and default values fall back to NVarChar, paired with length -1,
                    // i.e. NVarChar(MAX).
                    return SqlDbType.NVarChar;
            }
        }

        /// <summary>
        /// Gets the character maximum length by task specific property types of EmptyControlValuePropertyType-Enum only.
        /// </summary>
        /// <param name="valuePropertyType">EmptyControlValuePropertyType</param>
        /// <returns>Nullable int</returns>
        private int? GetFieldDataMaxLengthByPropertyValue(EmptyControlValuePropertyType valuePropertyType)
        {
            switch (valuePropertyType)
            {
                case EmptyControlValuePropertyType.TimeStamp:
                    // Fixed-size types get no length, so no suffix is written.
                    return null;
                case EmptyControlValuePropertyType.Id:
                    return null;
                case EmptyControlValuePropertyType.AppId:
                    return null;
                case EmptyControlValuePropertyType.AppName:
                    return 100;
                case EmptyControlValuePropertyType.AppVersion:
                    return 100;
                case EmptyControlValuePropertyType.CreatorAppVersion:
                    return 20;
                case EmptyControlValuePropertyType.XMLVersion:
                    return 20;
                case EmptyControlValuePropertyType.DoneUserId:
                    return 100;
                case EmptyControlValuePropertyType.PDFReport:
                    // -1 is turned into "(MAX)" when the column definition is built.
                    return -1;
                case EmptyControlValuePropertyType.JSON:
                    return -1;
                default:
                    return -1;
            }
        }

        /// <summary>
        /// Method checks if SQL table exists on target database along with the used connection string.
        /// </summary>
        /// <param name="connectionString">Full connection parameter string including server, database, user, passwort.</param>
        /// <param name="tableName">Table name string value to check.</param>
        /// <returns>Bool</returns>
        private bool CheckSqlTableExistance(string connectionString, string tableName)
        {
            string sqlCommand = @"IF EXISTS(
                                                  SELECT 1 FROM INFORMATION_SCHEMA.TABLES 
                                                  WHERE TABLE_NAME = @table) 
                                                  SELECT 1 ELSE SELECT 0";

            using (SqlConnection connection = new SqlConnection(connectionString))
            {
                connection.Open();
                SqlCommand command = new SqlCommand(sqlCommand, connection);

                command.Parameters.Add("@table", SqlDbType.NVarChar).Value = tableName;

                // The query always returns the integer literal 1 or 0 as a single scalar, so the
                // cast to int holds whenever the command succeeds.
                var result = (int)command.ExecuteScalar();
                connection.Close();

                if (result == 1)
                {
                    return true;
                }
                else
                {
                    return false;
                }
            }
        }

        /// <summary>
        /// Method checks if SQL table column exists on target database of a given table name column and the used connection string.
        /// </summary>
        /// <param name="connectionString">Full connection parameter string including server, database, user, passwort.</param>
        /// <param name="tableName">Table name string value to check.</param>
        /// <param name="columnName">Column name string value to check.</param>
        /// <returns>Bool</returns>
        private bool CheckSqlColumnExistance(string connectionString, string tableName, string columnName)
        {
            string sqlCommand = @"IF EXISTS(
                                                  SELECT 1 FROM INFORMATION_SCHEMA.COLUMNS 
                                                  WHERE COLUMN_NAME = @column
                                                  AND TABLE_NAME = @table) 
                                                  SELECT 1 ELSE SELECT 0";

            using (SqlConnection connection = new SqlConnection(connectionString))
            {
                connection.Open();
                SqlCommand command = new SqlCommand(sqlCommand, connection);

                command.Parameters.Add("@column", SqlDbType.NVarChar).Value = columnName;
                command.Parameters.Add("@table", SqlDbType.NVarChar).Value = tableName;

                // The query always returns the integer literal 1 or 0, so the cast to int holds; a
                // column counts as existing only when both its name and its table name match.
                var result = (int)command.ExecuteScalar();
                connection.Close();

                if (result == 1)
                {
                    return true;
                }
                else
                {
                    return false;
                }
            }
        }

        /// <summary>
        /// Method creates a SQL command text to createor alter a SQL table with column definitions. On table alter we need existing TableName and correspnding form control name. Form control names will be lists elements.
        /// </summary>
        /// <param name="transformerItemsPerTable">List of TransformerItems used to set command string value.</param>
        /// <returns>String</returns>
        private string AlterSqlTableColumnsCommandText(List<TransformerItem> transformerItemsPerTable)
        {
            // Vars.
            List<SqlTableInfo> sqlTableInfos;
            string maxLength = string.Empty;

            SqlCommandBuilder cBuilder = new SqlCommandBuilder();

            // Tets/compose the column data type with max length.
            StringBuilder columnListstringBuilder = new StringBuilder();
            foreach (TransformerItem transformerItem in transformerItemsPerTable) // For each transformer item object which were selected by user (Select check box ...) ...
            {
                if (transformerItem.IsItemSelected == true) // Only for selected transformer items ...
                {
                    // Parse values.
                    if (transformerItem.FieldDataCharacterMaximumLength == -1)
                    {
                        // -1 is the marker for (MAX) lengths, both in the values read from the
                        // database and in GetFieldDataMaxLengthByPropertyValue.
                        maxLength = "(MAX)"; // Var maxLength is null based on select command in the procedure wehere all non null columns are filtered.
                    }
                    else if (transformerItem.FieldDataCharacterMaximumLength > 0)
                    {
                        maxLength = string.Format("({0})", transformerItem.FieldDataCharacterMaximumLength.ToString());
                    }
                    else
                    {
                        maxLength = string.Empty;
                    }

                    // SqlDbType names the type when written into the text, e.g. field "Name",
                    // NVarChar, length 100 gives "[Name] NVarChar(100),". Each entry ends with a
                    // comma, and the last one is removed later.
                    columnListstringBuilder.Append(string.Format("{0} {1}{2},", cBuilder.QuoteIdentifier(transformerItem.FieldName), transformerItem.FieldDataType, maxLength));
                }
            }

            // Get database define sql table infos again - only column names can have changed in db settings.
            List<string> tableNames = mainViewModel.CommonHelper.GetDefinedTableNames(); // List of table names from current apps.pris mapping.
            sqlTableInfos = new List<SqlTableInfo>(); // SQL table infos of all tables in current apps.pris mapping.
            foreach (var tableName in tableNames) // For each existing table in apps.pris mapping ...
            {
                sqlTableInfos.AddRange(GetSqlTableInfos(tableName)); // Add TableInfo object with matching TableName.
            }

            // Return command text. ALTER TABLE.
            if (columnListstringBuilder.Length > 0) // Ensure, that command is not created, when table exists and all columns exist.
            {
                // Removes the trailing comma of the last column definition, e.g. "[A]
                // NVarChar(100),[B] UniqueIdentifier," becomes "[A] NVarChar(100),[B]
                // UniqueIdentifier".
                columnListstringBuilder.Remove(columnListstringBuilder.Length - 1, 1); // Remove last character.
                // The table name is taken from the first item. The caller passes only items of one
                // table, so all items share it, e.g. "ALTER TABLE [Detail] ADD [A]
                // NVarChar(100),[B] Bit;".
                return string.Format("ALTER TABLE {0} ADD {1};", cBuilder.QuoteIdentifier(transformerItemsPerTable.First().TableName), columnListstringBuilder);
            }
            else
                return string.Empty;
        }

        /// <summary>
        /// Method creates a SQL command text to extend a SQL master table with task specific columns if this apps.pris mapping is a task mapping (Right now, this is the only apps.pris setting specified by user?).
        /// </summary>
        /// <param name="connectionString">Full connection parameter string including server, database, user, passwort.</param>
        private void AddTaskSpecificSqlColunmsMasterTable(string connectionString, string masterTableName)
        {
            // Vars.
            SqlCommandBuilder cBuilder = new SqlCommandBuilder();

            // The master gets all six task columns in one statement; TaskGUID is the column
            // WriteMappingToTarget checks for first.
            string commandText = string.Format("ALTER TABLE {0} ADD [TaskGUID] UniqueIdentifier,[TaskType] NVarChar(100),[TaskSubject] NVarChar(50),[TaskDeadline] DateTime,[TaskUser] NVarChar(50),[TaskDone] Bit;", cBuilder.QuoteIdentifier(masterTableName));

            if (commandText != string.Empty) // Ensure, that command is not created, when table exists and all columns exist.
            {
                ExecuteNonQuerySqlCommand(connectionString, commandText);
            }
        }

        /// <summary>
        /// Method creates a SQL command text to extend a SQL detail table with task specific columns if this apps.pris mapping is a task mapping (Right now, this is the only apps.pris setting specified by user?).
        /// </summary>
        /// <param name="connectionString">Full connection parameter string including server, database, user, passwort.</param>
        private void AddTaskSpecificSqlColunmsDetailTable(string connectionString, string detailTableName)
        {
            // Vars.
            SqlCommandBuilder cBuilder = new SqlCommandBuilder();

            // Seach for apps.pris mapping table with non relation to a main table (master table).
            string commandText = string.Format("ALTER TABLE {0} ADD [TaskReferenceGUID] UniqueIdentifier DEFAULT NEWID();", cBuilder.QuoteIdentifier(detailTableName));

            if (commandText != string.Empty) // Ensure, that command is not created, when table exists and all columns exist.
            {
                ExecuteNonQuerySqlCommand(connectionString, commandText);
            }
        }

        /// <summary>
        /// Sorts tables in the list based on their relations and dependencies.
        /// </summary>
        /// <param name="tableNames">A list of table names to be sorted.</param>
        /// <remarks>
        /// If the number of relations in `mainViewModel.PRIS_Mapping.Relations` is greater than `mainViewModel.PRIS_Mapping.Tables.Count - 1`,
        /// this method sorts the given list of table names to ensure the tables are in a proper order based on their relations.
        /// It starts with the first table name in the list and checks the relations in `mainViewModel.PRIS_Mapping.Relations`.
        /// If a relation has a `MasterTable` that matches the first table name, it adds the `DetailTable` of that relation to a new list.
        /// Then, it adds the remaining tables from the `mainViewModel.PRIS_Mapping.Relations` list to the new list if they are not already present.
        /// If the number of tables in the new list is the same as the initial tablenames list, the original list is replaced with the new one.
        /// </remarks>
        private void SortTableNamesList(List<string> tableNames)
        {
            // Sorting happens only when there are at least as many relations as tables. For
            // example, 3 tables with 2 relations fails 2 > 2, and the list stays in mapping order.
            if (mainViewModel.PRIS_Mapping.Relations.Count > mainViewModel.PRIS_Mapping.Tables.Count - 1)
            {
                var masterTableName = mainViewModel.PRIS_Mapping.Tables.FirstOrDefault().Name;
                var finalTableNameslist = new List<string>();
                // The first entry comes from TransformerTableNames, while the relation filter
                // below uses the first mapping table; both are expected to name the master.
                finalTableNameslist.Add(mainViewModel.TransformerViewModel.TransformerTableNames.First()); // Add master table.
                // Detail tables of the master come directly after it; detail tables of other
                // masters follow in relation order.
                foreach (var relation in mainViewModel.PRIS_Mapping.Relations.Where(x => x.MasterTable == masterTableName)) // Add matching tables from PRIS mapping relation as masterTable.
                {
                    finalTableNameslist.Add(relation.DetailTable);
                }
                // Add remaining tables where masterTable is not the masterTableName.
                foreach (var relation in mainViewModel.PRIS_Mapping.Relations.Where(x => x.MasterTable != masterTableName)) // Add matching tables from PRIS mapping relation as masterTable.
                {
                    finalTableNameslist.Add(relation.DetailTable);
                }

                // If the count of elements in finalTableNameslist is the same as the count of elements in tableNames, tableNames will be replaced with finalTableNameslist.
                if (finalTableNameslist.Count() == tableNames.Count())
                {
                    tableNames.Clear();
                    tableNames.AddRange(finalTableNameslist);
                }
            }
        }

        /// <summary>
        /// Method creates a SQL command text to create a new SQL table with column ID and foreign key column (if a master table is available) definitions.
        /// </summary>
        /// <param name="connectionString">Full connection parameter string including server, database, user, passwort.</param>
        /// <param name="tableName">Table name column name string value to check.</param>
        private string CreateSqlTableCommandText2(string connectionString, string tableName)
        {
            // Vars.
            SqlCommandBuilder cBuilder = new SqlCommandBuilder();

            // Get master table name and variables.
            var masterTableName = mainViewModel.TransformerViewModel.TransformerTableNames.First(); // Select master table name from form mapping.

            // Setup columns.
            StringBuilder stringBuilder = new StringBuilder();

            // Every created table gets an identity integer key named ID, which the foreign keys of
            // detail tables reference.
            stringBuilder.Append("[ID] Int NOT NULL IDENTITY PRIMARY KEY,"); // Identity column.
            // The master table is the first entry of TransformerTableNames and gets no foreign key
            // column.
            if (tableName != masterTableName) // Skip foreign key construct on master tables itself.
            {
                // A detail table is linked to the master named by its relation, or to the overall
                // master when it has no relation. For example, relation MasterTable "Main" gives
                // the column [Main_ID] Int NOT NULL referencing [Main](ID).
                IRelation relation = mainViewModel.PRIS_Mapping.Relations.FirstOrDefault(x => x.DetailTable == tableName);

                if (relation != null)
                {
                    // The column name is "<master>_ID", matching the ForeignKeyField that
                    // ExtendPrisMapping and CreateNewPrisMapping write into the mapping.
                    stringBuilder.Append(string.Format("{0} Int NOT NULL FOREIGN KEY REFERENCES {1}(ID),", cBuilder.QuoteIdentifier(string.Format("{0}_ID", relation.MasterTable)), cBuilder.QuoteIdentifier(relation.MasterTable))); // Foreign key column.
                }
                else
                {
                    stringBuilder.Append(string.Format("{0} Int NOT NULL FOREIGN KEY REFERENCES {1}(ID),", cBuilder.QuoteIdentifier(string.Format("{0}_ID", masterTableName)), cBuilder.QuoteIdentifier(masterTableName))); // Foreign key column.
                }
            }

            // Return command text and MSSQL option to check if table exists on server(otherwise permit to drop the table).
            return string.Format("CREATE TABLE {0} ({1});", cBuilder.QuoteIdentifier(tableName), stringBuilder); // No support for statement "IF NOT EXISTS ..." because we ust need an else for an existing table to add columns.
        }

        /// <summary>
        /// Method creates a SQL command text to create a new SQL table with column ID and foreign key column (if a master table is available) definitions.
        /// </summary>
        /// <param name="connectionString">Connection parameter string value.</param>
        /// <param name="tableName">Table name column name string value to check.</param>
        private string CreateSqlTableCommandText(string connectionString, string tableName)
        {
            // Vars.
            SqlCommandBuilder cBuilder = new SqlCommandBuilder();

            // Get master table name and variables.
            var masterTableName = mainViewModel.TransformerViewModel.TransformerTableNames.First(); // Select master table name from form mapping.

            // Setup columns.
            StringBuilder stringBuilder = new StringBuilder();

            stringBuilder.Append("[ID] Int NOT NULL IDENTITY PRIMARY KEY,"); // Identity column.
            if (tableName != masterTableName) // Skip foreign key construct on master tables itself.
            {
                // Here the foreign key column is named "<master>ID" without an underscore, e.g.
                // "Main" gives [MainID].
                stringBuilder.Append(string.Format("{0} Int NOT NULL FOREIGN KEY REFERENCES {1}(ID),", cBuilder.QuoteIdentifier(string.Format("{0}ID", masterTableName)), cBuilder.QuoteIdentifier(masterTableName))); // Foreign key column.
            }

            // Return command text and MSSQL option to check if table exists on server(otherwise permit to drop the table).
            return string.Format("CREATE TABLE {0} ({1});", cBuilder.QuoteIdentifier(tableName), stringBuilder); // No support for statement "IF NOT EXISTS ..." because we ust need an else for an existing table to add columns.
        }

        /// <summary>
        /// Method creates a SqlCommand to execute on the SQL server. It extends its run time performance by using NonQuery type.
        /// </summary>
        /// <param name="connectionString">Connection parameter string value.</param>
        /// <param name="commandText">Command string value to execute on SQL server.</param>
        private void ExecuteNonQuerySqlCommand(string connectionString, string commandText)
        {
            using (SqlConnection connection = new SqlConnection(connectionString))
            using (SqlCommand command = new SqlCommand(commandText, connection))
            {
                connection.Open();
                // Each command runs on its own connection with no transaction; a failed statement
                // leaves earlier ones applied.
                command.ExecuteNonQuery();
                connection.Close();
            }
        }

        /// <summary>
        /// Method extends the selected apps.pris mapping with the selected TransformerItem elements from the Creator view.
        /// </summary>
        /// <param name="transformerMapping">TransformerMapping object.</param>
        /// <param name="ixtaToModel">IxtaTo object.</param>
        /// <param name="pRISMapping">apps.pris mapping object.</param>
        /// <param name="mappingType">apps.pris mapping type.</param>
        public void ExtendPrisMapping(ITransformerMapping transformerMapping, IxtaTo ixtaToModel, Mapping pRISMapping, DalnoFen.Types.MappingTypes mappingType)
        {
            #region tables
            foreach (Table table in mainViewModel.PRIS_Mapping.Tables)
            {
                // Insert missing identities fields.
                if (string.IsNullOrEmpty(table.PrimaryKeyField))
                {
                    // Example: master "Main" keeps no foreign key, while a detail table gets
                    // ForeignKeyField "Main_ID", the same name used for the created column.
                    table.PrimaryKeyField = "ID";
                    if (table.Name != mainViewModel.PRIS_Mapping.Tables.First().Name) // Detail tables get a foreign key field.
                    {
                        table.ForeignKeyField = string.Format("{0}_ID", mainViewModel.PRIS_Mapping.Relations.FirstOrDefault(r => r.DetailTable == table.Name)?.MasterTable ?? mainViewModel.PRIS_Mapping.Tables.First().Name);
                    }
                }
                // Existing identity fields are kept; only empty ones are filled.
                if (string.IsNullOrEmpty(table.IdentityField) && mainViewModel.PRIS_Mapping.Database.IsDatabaseOrganice) // Add database organize features
                {
                    table.IdentityField = "__Org_RecordNo"; // For database organice.
                }
                // Only detail tables of task mappings get TaskReferenceGUID, the column added by
                // AddTaskSpecificSqlColunmsDetailTable.
                if (string.IsNullOrWhiteSpace(table.TaskIdField) && table.Name != mainViewModel.PRIS_Mapping.Tables.First().Name && pRISMapping.MappingType == DalnoFen.Types.MappingTypes.Task) // Detail tables only.
                {
                    table.TaskIdField = "TaskReferenceGUID";
                }
            }
            #endregion

            #region relations
            // Tables without any relation to another table.
            IEnumerable<ITable> tablesWithoutRelation = pRISMapping.Tables.Where(x => !pRISMapping.Relations.Any(y => y.MasterTable == x.Name || y.DetailTable == x.Name));
            // When the master is the only table without a relation, it receives a relation with no
            // detail table.
            if (tablesWithoutRelation.Count() == 1 && tablesWithoutRelation.First().Name == pRISMapping.Tables.First().Name) // Only the master table has no relation ...
            {
                pRISMapping.Relations.Add(new Relation { MasterTable = pRISMapping.Tables.First().Name });
            }
            else
            {
                // Otherwise every unrelated detail table is attached to the master; an unrelated
                // master gets no relation in this branch.
                foreach (ITable table in tablesWithoutRelation) // Relate each detail table to the master table.
                {
                    if (table.Name != pRISMapping.Tables.First().Name)
                    {
                        pRISMapping.Relations.Add(new Relation { MasterTable = pRISMapping.Tables.First().Name, DetailTable = table.Name });
                    }
                }
            }
            #endregion

            #region map items from selected transformer items
            // Only selected items are appended, so existing map items are not duplicated.
            foreach (TransformerItem item in transformerMapping.TransformerItems.Where(x => x.IsItemSelected))
            {
                // Create new apps.pris map item.
                MapItem mapItem = new MapItem
                {
                    SourceName = item.FormControlName,
                    Table = item.TableName,
                    Field = item.FieldName,
                    UseForTasks = true,
                    UseForUpdate = true,
                };

                switch (item.FormControlType)
                {
                    case FormControlTypesExtended.Kontrollkästchen:
                        mapItem.IndexName = item.FormControlValueIndexName;
                        break;
                    case FormControlTypesExtended.Foto:
                    case FormControlTypesExtended.Audio_Aufnahme:
                    case FormControlTypesExtended.Zeichnung:
                        if (!string.IsNullOrEmpty(item.FormControlValueIndexName))
                        {
                            mapItem.IndexName = item.FormControlValueIndexName;
                        }
                        // The suffix of the field name decides which value property the column
                        // holds; the three suffixes exclude each other, so at most one applies.
                        if (mapItem.Field.EndsWith("_Beschreibung"))
                        {
                            mapItem.ValueProperty = FormControlValuePropertyTypes.Description.ToString(); // Mapping value for further export to pris mobile.
                        }
                        if (mapItem.Field.EndsWith("_FileName"))
                        {
                            mapItem.ValueProperty = FormControlValuePropertyTypes.FileName.ToString(); // Mapping value for further export to pris mobile.
                        }
                        if (mapItem.Field.EndsWith("_FileFormat"))
                        {
                            mapItem.ValueProperty = FormControlValuePropertyTypes.FileFormat.ToString(); // Mapping value for further export to pris mobile.
                        }
                        break;
                    case FormControlTypesExtended.GPS_Koordinaten:
                        // Save value properties for GPS location form control.
                        if (item.FormControlValuePropertyType != FormControlValuePropertyTypes.None)
                        {
                            // Only the listed location properties are written; any other value
                            // leaves ValueProperty unset.
                            switch (item.FormControlValuePropertyType)
                            {
                                case FormControlValuePropertyTypes.Accuracy:
                                case FormControlValuePropertyTypes.Altitude:
                                case FormControlValuePropertyTypes.Latitude:
                                case FormControlValuePropertyTypes.Longitude:
                                case FormControlValuePropertyTypes.LocationName:
                                case FormControlValuePropertyTypes.Timestamp:
                                    mapItem.ValueProperty = item.FormControlValuePropertyType.ToString();
                                    break;
                            }
                        }
                        break;
                    case FormControlTypesExtended.Punkteskala:
                        mapItem.IndexName = item.FormControlValueIndexName;
                        break;
                }
                pRISMapping.MapItems.Add(mapItem);
            }
            #endregion
        }

        /// <summary>
        /// Method writes the final apps.pris mapping with the chosen items from the Creator view and the form controls with possible real or simulated TransformerItem elements.
        /// </summary>
        /// <param name="transformerMapping">TransformerMapping object.</param>
        /// <param name="ixtaToModel">IxtaTo object.</param>
        /// <param name="pRISMapping">apps.pris mapping object.</param>
        /// <param name="mappingType">apps.pris mapping type.</param>
        public void CreateNewPrisMapping(ITransformerMapping transformerMapping, IxtaTo ixtaToModel, Mapping pRISMapping, DalnoFen.Types.MappingTypes mappingType)
        {
            #region root element
            // App properties.
            if (ixtaToModel.Id != null)
            {
                // A null app id falls back to the fixed value below.
                pRISMapping.AppId = (Guid)ixtaToModel.Id;
            }
            else
            {
                // A fixed placeholder id marks mappings whose app has no id.
                pRISMapping.AppId = Guid.Parse("99999999-9999-9999-9999-999999999999"); // Non GUID app id. Mapping can not be used in telvolia.pris portal and for app uploads to portal.
            }

            switch (mappingType)
            {
                case DalnoFen.Types.MappingTypes.Result:
                    pRISMapping.MappingType = DalnoFen.Types.MappingTypes.Result;
                    pRISMapping.IsTaskMapping = false;
                    pRISMapping.TaskMapping = new TaskMapping();
                    // The timestamp format ddMMyyyy-HHmmss makes generated names unique per
                    // second.
                    pRISMapping.Name = string.Format("Ergebnis-Mapping_Auto-Creator_{0}", DateTime.Now.ToString("ddMMyyyy-HHmmss"));
                    break;
                case DalnoFen.Types.MappingTypes.Task:
                    pRISMapping.MappingType = DalnoFen.Types.MappingTypes.Task;
                    pRISMapping.IsTaskMapping = true;
                    pRISMapping.TaskMapping = new TaskMapping();
                    pRISMapping.Name = string.Format("Aufgaben-Mapping_Auto-Creator_{0}", DateTime.Now.ToString("ddMMyyyy-HHmmss"));
                    break;
                default:
                    // Other types leave the name, the task flag and TaskMapping untouched, so the
                    // task block below is skipped.
                    pRISMapping.MappingType = DalnoFen.Types.MappingTypes.Result;
                    break;
            }
            #endregion

            #region tables
            foreach (Table table in mainViewModel.PRIS_Mapping.Tables)
            {
                // Insert missing identities fields.
                if (string.IsNullOrEmpty(table.PrimaryKeyField))
                {
                    table.PrimaryKeyField = "ID"; // Fix for sql table create script.
                }
                // The master keeps no foreign key field, so no foreign key is appended to it when
                // its table is created.
                if (table.Name != mainViewModel.PRIS_Mapping.Tables.First().Name) // Only detail tables are concerned here(remains null for master table to prevent appending foreign keys on newly created sql table).
                {
                    if (string.IsNullOrEmpty(table.ForeignKeyField))
                    {
                        table.ForeignKeyField = string.Format("{0}_ID", mainViewModel.PRIS_Mapping.Relations.FirstOrDefault(r => r.DetailTable == table.Name)?.MasterTable ?? mainViewModel.PRIS_Mapping.Tables.First().Name);
                    }
                }
                if (mainViewModel.PRIS_Mapping.Database.IsDatabaseOrganice) // Add database organize features
                {
                    // This always overwrites the identity field, unlike ExtendPrisMapping, which
                    // fills it only when empty.
                    table.IdentityField = "__Org_RecordNo"; // For database organice.
                }
                if (table.Name != mainViewModel.PRIS_Mapping.Tables.First().Name && pRISMapping.MappingType == DalnoFen.Types.MappingTypes.Task) // Add task identity field if "Aufgaben" is selectedz
                {
                    table.TaskIdField = "TaskReferenceGUID"; // Detail tables only.
                }
            }
            #endregion

            #region relations
            // Tables without any relation to another table.
            IEnumerable<ITable> tablesWithoutRelation = pRISMapping.Tables.Where(x => !pRISMapping.Relations.Any(y => y.MasterTable == x.Name || y.DetailTable == x.Name));
            if (tablesWithoutRelation.Count() == 1 && tablesWithoutRelation.First().Name == pRISMapping.Tables.First().Name) // Only the master table has no relation ...
            {
                pRISMapping.Relations.Add(new Relation { MasterTable = pRISMapping.Tables.First().Name });
            }
            else
            {
                foreach (ITable table in tablesWithoutRelation) // Relate each detail table to the master table.
                {
                    if (table.Name != pRISMapping.Tables.First().Name)
                    {
                        pRISMapping.Relations.Add(new Relation { MasterTable = pRISMapping.Tables.First().Name, DetailTable = table.Name });
                    }
                }
            }
            #endregion

            #region map items from transformer items
            // All items are considered here, including unselected ones; only the non-input types
            // below are dropped when unselected.
            foreach (TransformerItem item in transformerMapping.TransformerItems) // For each transformer item ...
            {
                // Create new apps.pris map item.
                MapItem mapItem = new MapItem
                {
                    SourceName = item.FormControlName,
                    Table = item.TableName,
                    Field = item.FieldName,
                    UseForTasks = true,
                    UseForUpdate = true, // Update works by using the corresponding task element GUID. Spec may has changed. Prior specs required an serch key to identify the target record.
                };

                // For every control, which needs special mapping configurations (depending on FormControl (in this case FormControl Type), FormControl Value and FormControlValuePropertyType)...
                switch (item.FormControlType)
                {
                    case FormControlTypesExtended.Kontrollkästchen:
                        mapItem.IndexName = item.FormControlValueIndexName;
                        break;
                    case FormControlTypesExtended.Bild:
                        if (!item.IsItemSelected)
                        {
                            // Setting the item to null drops it from the mapping through the null
                            // check at the end of the loop.
                            mapItem = null; // Non input controls are only mapped when selected.
                        }
                        break;
                    case FormControlTypesExtended.Dokument:
                        if (!item.IsItemSelected)
                        {
                            mapItem = null; // Non input controls are only mapped when selected.
                        }
                        break;
                    case FormControlTypesExtended.Beschreibungstext:
                        if (!item.IsItemSelected)
                        {
                            mapItem = null; // Non input controls are only mapped when selected.
                        }
                        break;
                    case FormControlTypesExtended.Foto:
                        if (!string.IsNullOrEmpty(item.FormControlValueIndexName))
                        {
                            mapItem.IndexName = item.FormControlValueIndexName;
                        }
                        if (mapItem.Field.EndsWith("_Beschreibung"))
                        {
                            mapItem.ValueProperty = FormControlValuePropertyTypes.Description.ToString(); // Mapping value for further export to pris mobile.
                        }
                        if (mapItem.Field.EndsWith("_FileName"))
                        {
                            mapItem.ValueProperty = FormControlValuePropertyTypes.FileName.ToString(); // Mapping value for further export to pris mobile.
                        }
                        if (mapItem.Field.EndsWith("_FileFormat"))
                        {
                            mapItem.ValueProperty = FormControlValuePropertyTypes.FileFormat.ToString(); // Mapping value for further export to pris mobile.
                        }
                        break;
                    case FormControlTypesExtended.Audio_Aufnahme:
                        if (!string.IsNullOrEmpty(item.FormControlValueIndexName))
                        {
                            mapItem.IndexName = item.FormControlValueIndexName;
                        }
                        if (mapItem.Field.EndsWith("_Beschreibung"))
                        {
                            mapItem.ValueProperty = FormControlValuePropertyTypes.Description.ToString(); // Mapping value for further export to pris mobile.
                        }
                        if (mapItem.Field.EndsWith("_FileName"))
                        {
                            mapItem.ValueProperty = FormControlValuePropertyTypes.FileName.ToString(); // Mapping value for further export to pris mobile.
                        }
                        if (mapItem.Field.EndsWith("_FileFormat"))
                        {
                            mapItem.ValueProperty = FormControlValuePropertyTypes.FileFormat.ToString(); // Mapping value for further export to pris mobile.
                        }
                        break;
                    case FormControlTypesExtended.Zeichnung:
                        if (!string.IsNullOrEmpty(item.FormControlValueIndexName))
                        {
                            mapItem.IndexName = item.FormControlValueIndexName;
                        }
                        if (mapItem.Field.EndsWith("_Beschreibung"))
                        {
                            mapItem.ValueProperty = FormControlValuePropertyTypes.Description.ToString(); // Mapping value for further export to pris mobile.
                        }
                        if (mapItem.Field.EndsWith("_FileName"))
                        {
                            mapItem.ValueProperty = FormControlValuePropertyTypes.FileName.ToString(); // Mapping value for further export to pris mobile.
                        }
                        if (mapItem.Field.EndsWith("_FileFormat"))
                        {
                            mapItem.ValueProperty = FormControlValuePropertyTypes.FileFormat.ToString(); // Mapping value for further export to pris mobile.
                        }
                        break;
                    case FormControlTypesExtended.GPS_Koordinaten:
                        // Save value properties for GPS location form control.
                        switch (item.FormControlValuePropertyType)
                        {
                            // None leaves ValueProperty unset, so the item maps the control's
                            // plain value.
                            case FormControlValuePropertyTypes.None:
                                break;
                            case FormControlValuePropertyTypes.Accuracy:
                                mapItem.ValueProperty = item.FormControlValuePropertyType.ToString();
                                break;
                            case FormControlValuePropertyTypes.Altitude:
                                mapItem.ValueProperty = item.FormControlValuePropertyType.ToString();
                                break;
                            case FormControlValuePropertyTypes.Latitude:
                                mapItem.ValueProperty = item.FormControlValuePropertyType.ToString();
                                break;
                            case FormControlValuePropertyTypes.Longitude:
                                mapItem.ValueProperty = item.FormControlValuePropertyType.ToString();
                                break;
                            case FormControlValuePropertyTypes.LocationName:
                                mapItem.ValueProperty = item.FormControlValuePropertyType.ToString();
                                break;
                            case FormControlValuePropertyTypes.Timestamp:
                                mapItem.ValueProperty = item.FormControlValuePropertyType.ToString();
                                break;
                        }
                        break;
                    case FormControlTypesExtended.Punkteskala:
                        mapItem.IndexName = item.FormControlValueIndexName;
                        break;
                    case FormControlTypesExtended.None:
                        break;
                    case FormControlTypesExtended.Zahlenfeld_ganzzahlig:
                        break;
                    case FormControlTypesExtended.Zahlenfeld_dezimal:
                        break;
                    case FormControlTypesExtended.Datumserfassung:
                        break;
                    case FormControlTypesExtended.Zeiterfassung:
                        break;
                    case FormControlTypesExtended.Datums_Zeiterfassung:
                        break;
                    case FormControlTypesExtended.Zeitstempel:
                        break;
                    case FormControlTypesExtended.Textfeld_einzeilig:
                        break;
                    case FormControlTypesExtended.Textfeld_mehrzeilig:
                        break;
                    case FormControlTypesExtended.Textfeld_nurZiffern:
                        break;
                    case FormControlTypesExtended.Textfeld_nurGrossbuchstaben:
                        break;
                    case FormControlTypesExtended.Telefonnummernfeld:
                        break;
                    case FormControlTypesExtended.EMailfeld:
                        break;
                }
                // Null means the item was dropped as an unselected non-input control.
                if (mapItem != null)
                {
                    pRISMapping.MapItems.Add(mapItem);
                }
            }
            #endregion

            #region tasks extended items
            // Write task editor information to apps.pris mapping file.
            if (pRISMapping.MappingType == DalnoFen.Types.MappingTypes.Task)
            {
                // These field names refer to the task columns added to the master table in
                // WriteMappingToTarget.
                pRISMapping.TaskMapping.Table = pRISMapping.Tables.First().Name;
                pRISMapping.TaskMapping.TaskIdField = "TaskGUID";
                pRISMapping.TaskMapping.AppNameField = "TaskType";
                pRISMapping.TaskMapping.AppNameValue = pRISMapping.AppName;

                pRISMapping.TaskMapping.TaskProperties.Add(new TaskProperty
                {
                    Field = "TaskSubject",
                    Name = TaskPropertiesEnum.Name
                });
           
            
                pRISMapping.TaskMapping.TaskProperties.Add(new TaskProperty
                {
                    Field = "TaskDeadline",
                    Name = TaskPropertiesEnum.DeadLine
                });
         
      
                pRISMapping.TaskMapping.TaskProperties.Add(new TaskProperty
                {
                    Field = "TaskUser",
                    Name = TaskPropertiesEnum.User
                });
          

                // TaskDone is a Bit column, so "1" marks a task as done.
                pRISMapping.TaskMapping.DoneItems.Add(new DoneItem
                {
                    Field = "TaskDone",
                    Value = "1"
                });
            }

            #endregion
        }

        #endregion
    }
}
