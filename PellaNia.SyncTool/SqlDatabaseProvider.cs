/*
 * Moves data between SQL Server tables described by a mapping and the task and result objects.
 * GetTasksAsync selects task rows, then GetTaskDataAsync, GetRepeatTaskDataAsync and
 * ReadTaskValuesAsync walk the mapping's relations up and across to gather values into each
 * TaskData, and MarkCreatedTaskAsync later writes sync data and a reference id back.
 * InsertRecordAsync and UpdateRecordAsync push MappedResult trees down through master and detail
 * tables on one shared connection, counting rows in instance fields. Column types that
 * GetSqlColumnTypesAsync caches in the shared _databases list decide how
 * AddSqlParameterToCommandAsync converts each text value. A database holding an __Org_Documents
 * table also gets document-row and empty-date handling.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Data.SqlClient;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Threading.Tasks;
using System.Transactions;
using PellaNia.SyncTool.DatabaseObjects;
using PellaNia.SyncTool.MappingObjects;
using DalnoFen.Interfaces.Pris;
using DalnoFen.Portal;
using DalnoFen.Models.BriteNex;
using DalnoFen.Interfaces.BriteNex;

namespace PellaNia.SyncTool
{
    /// <summary>
    /// Keeps no connection open between calls. The query and write methods each get a SqlConnection
    /// from GetConnection, and the two write paths pass that one connection down their recursive
    /// helpers. The counters and the column-type cache are instance state, so an instance reused
    /// for many results keeps adding to both.
    /// </summary>
    internal class SqlDatabaseProvider
    {
        /// <summary>
        /// Holds either a plain connection string, recognised in GetConnection by containing "data
        /// source=" in any case, or a value that is handed to EncryptionHelper.Decrypt. GetDataType
        /// also compares it verbatim with cached Database.ConnectionString values.
        /// </summary>
        private readonly string _sqlConnectionString;
        /// <summary>
        /// May be null. Every use goes through ?., so without a view model nothing is logged.
        /// WriteDebugLog's level test then compares null with Debug, which is unequal, so it
        /// returns at once.
        /// </summary>
        private readonly MainViewModel _mainViewModel;
        /// <summary>
        /// Goes up by one for each row that InsertRelatedRecordAsync writes, at every depth of its
        /// recursion. It is set to 0 only by the catch blocks in InsertRecordAsync and
        /// UpdateRecordAsync.
        /// </summary>
        private int _insertedRecords;
        /// <summary>
        /// Goes up by one for each batch that UpdateRelatedRecordAsync runs without error,
        /// including the nested repeat-group and parent updates. It is zeroed only in
        /// UpdateRecordAsync's catch.
        /// </summary>
        private int _updatedRecords;
        /// <summary>
        /// Set only by the four-argument constructor. Each entry's Field is a task-table column:
        /// GetTasksAsync selects it and renames it to the entry's Name, and UpdateTaskRecordAsync
        /// writes the entry's Value into it.
        /// </summary>
        private readonly List<TaskProperty> _taskProperties;
        /// <summary>
        /// Cache of column types per connection string, owned by the caller. GetSqlColumnTypesAsync
        /// appends tables and new Database objects to it, so the caller's list grows as mappings
        /// are processed.
        /// </summary>
        private List<Database> _databases;
        /// <summary>
        /// Computed once by probing for an __Org_Documents user table. It switches date handling,
        /// the reading of Guid columns and the writing of binary values to the document-table
        /// scheme.
        /// </summary>
        private readonly bool _isOrgAniceDatabase;
        /// <summary>
        /// Probed only when _isOrgAniceDatabase is true. It decides whether
        /// InsertOrgAniceDocumentAsync includes DocExtension in its column list.
        /// </summary>
        private readonly bool _hasDocExtensionColumn;

        /// <summary>
        /// Sortable-format text of the empty date. ReadTaskValuesAsync parses it with
        /// DateTime.Parse for each DateTime value it checks, and AddSqlParameterToCommandAsync
        /// clamps to the same day when writing.
        /// </summary>
        private const string _orgAniceEmptyDate = "1899-12-30T00:00:00";

        /// <summary>
        /// This overload leaves _taskProperties null. Each of the two probes uses its own
        /// short-lived connection, which is disposed before the constructor returns.
        /// </summary>
        public SqlDatabaseProvider(string sqlConnectionString, MainViewModel mvModel, List<Database> databases)
        {
            _sqlConnectionString = sqlConnectionString;
            _mainViewModel = mvModel;
            _databases = databases;
            _insertedRecords = 0;
            _updatedRecords = 0;

            // This check opens a connection in the constructor, so creating the provider throws
            // when the connection string is empty and GetConnection returns null. The DocExtension
            // probe runs only for orgAnice databases; otherwise the field stays false.
            _isOrgAniceDatabase = IsOrgAniceDatabase();

            if (_isOrgAniceDatabase)
            {
                _hasDocExtensionColumn = HasDocExtensionColumn();
            }
        }

        /// <summary>
        /// The chained constructor runs first, so the database probes finish before the task
        /// property list is stored. GetTasksAsync and UpdateTaskRecordAsync both read this list.
        /// </summary>
        public SqlDatabaseProvider(string sqlConnectionString, MainViewModel mvModel, List<Database> databases, List<TaskProperty> taskProperties) : this(sqlConnectionString, mvModel, databases)
        {
            _taskProperties = taskProperties;
        }

        /// <summary>
        /// Writes one result tree as new rows, starting at the root table. It returns
        /// _insertedRecords, which is the instance total rather than this call's count. Every
        /// exception is caught and logged here, so none reaches the caller.
        /// </summary>
        public async Task<int> InsertRecordAsync(List<MappedResult> results, IMapping mapping, string resultId)
        {
            try
            {
                // Column types must be cached before any parameter is bound, because GetDataType
                // reads them to choose each value's conversion. A column that is not found in the
                // cache is bound as plain text.
                await GetSqlColumnTypesAsync(mapping);

                using (SqlConnection connection = GetConnection())
                {
                    if (connection == null)
                    {
                        _mainViewModel?.AddLogInfo("Cannot create SQL connection!", LogLevelEnum.Error);
                        return 0;
                    }
                    // This single opened connection is handed to every recursive
                    // InsertRelatedRecordAsync call and to the document inserts, which need it
                    // already open. It closes when the using block ends.
                    connection.Open();

                    try
                    {
                        // An empty master name and related id, together with firstTable true, make
                        // InsertRelatedRecordAsync pick the root table itself.
                        await InsertRelatedRecordAsync(connection, results, mapping, string.Empty, string.Empty, resultId, true);

                        _mainViewModel?.AddLogInfo("All records are written to database.", LogLevelEnum.Info);
                    }
                    catch (Exception)
                    {
                        // Only the count is reset; earlier inserts on this connection remain.
                        _insertedRecords = 0;
                        _mainViewModel?.AddLogInfo("Failed to insert result to database!", LogLevelEnum.Error);
                    }
                }
            }
            catch (TransactionAbortedException e)
            {
                _mainViewModel?.AddLogInfo($"TransactionAbortedException Message: {e.Message}", LogLevelEnum.Error);
            }
            catch (Exception e)
            {
                _mainViewModel?.AddLogInfo(e.Message, LogLevelEnum.Error);
            }

            return _insertedRecords;
        }

        /// <summary>
        /// Finds the task rows for taskId and updates or inserts the linked records for each. It
        /// then writes the configured task values into each task row. All of this runs on one
        /// connection, and no transaction encloses it.
        /// </summary>
        public async Task<int[]> UpdateRecordAsync(List<MappedResult> results, IMapping mapping, IMapping taskMapping,
            Guid? taskId, string resultId)
        {
            try
            {
                // Both mappings need cached column types: mapping drives the record writes, and
                // taskMapping drives the parameter types in UpdateTaskRecordAsync.
                await GetSqlColumnTypesAsync(mapping);
                await GetSqlColumnTypesAsync(taskMapping);

                // A null taskId turns into an empty string here, so GetTasksAsync runs its
                // new-task query instead of a lookup and also loads related data. A given id
                // returns only task-table columns, because related data is skipped for a lookup by
                // id without syncTime.
                List<TaskData> tasks = await GetTasksAsync(taskMapping, taskId.ToString());
                // An unknown taskId means nothing is written, and the result is {0, 0}.
                if (tasks.Count == 0)
                {
                    _mainViewModel?.AddLogInfo($"ReferenceId {taskId.ToString()} was not found in database table. No record will be updated.", LogLevelEnum.Error);
                    return new int[] { 0, 0 };
                }

                using (SqlConnection connection = GetConnection())
                {
                    if (connection == null)
                    {
                        _mainViewModel?.AddLogInfo("Cannot create SQL connection!", LogLevelEnum.Error);
                        return new int[] { 0, 0 };
                    }

                    connection.Open();

                    try
                    {
                        // Several task rows can carry the same reference id. Each matching row is
                        // processed in turn with the same results.
                        foreach (TaskData task in tasks)
                        {
                            // GetTasksAsync adds both properties when they are absent, defaulting
                            // to the task table and the row's primary key. So these come out empty
                            // only when the key value is missing or empty, or when a configured
                            // task property with one of these names holds an empty value.
                            string linkedTableName = task.TaskProperties?.FirstOrDefault(p => p.Name == "LinkedRecordTableField")?.Value;
                            string linkedRecordId = task.TaskProperties?.FirstOrDefault(p => p.Name == "LinkedRecordIdField")?.Value;

                            // Without a linked table or row id, the result is inserted as new
                            // records instead of updating a row.
                            if (string.IsNullOrEmpty(linkedTableName) || string.IsNullOrEmpty(linkedRecordId))
                            {
                                _mainViewModel?.AddLogInfo("Task table '" + linkedTableName + "' or column with task ID '" + linkedRecordId + "' is not set, the result '" + resultId + "' will be INSERTED", LogLevelEnum.Debug, logIndent: true);
                                await InsertRelatedRecordAsync(connection, results, mapping, string.Empty, string.Empty, resultId, true);
                            }
                            else
                            {
                                // A fresh ignoredTables list is passed for each task.
                                // UpdateRelatedRecordAsync fills it with the tables it updates, so
                                // its own follow-up inserts skip them.
                                await UpdateRelatedRecordAsync(connection, results, mapping, linkedTableName, linkedRecordId, new List<string>(), resultId);
                            }
                            // Primary key of the task table, used to find the task row's key value
                            // among its properties.
                            string primaryKeyField = taskMapping.Tables.FirstOrDefault(t => t.Name == taskMapping.TaskMapping.Table)
                                ?.PrimaryKeyField;

                            // If no property carries the primary key's name, the value is null and
                            // UpdateTaskRecordAsync writes nothing for this task.
                            await UpdateTaskRecordAsync(connection, taskMapping, task.TaskProperties?.FirstOrDefault(p => p.Name == primaryKeyField)?.Value);
                        }
                        _mainViewModel?.AddLogInfo("All records are written to database.", LogLevelEnum.Info, logIndent: true);

                    }
                    catch (Exception e)
                    {
                        _insertedRecords = 0;
                        _updatedRecords = 0;
                        _mainViewModel?.AddLogInfo("Failed to insert/update result to database! Transaction rollback.", LogLevelEnum.Error, logIndent: true);
                        _mainViewModel?.AddLogInfo($" Message: {e.Message}", LogLevelEnum.Error);
                    }
                }
            }
            catch (TransactionAbortedException e)
            {
                _mainViewModel?.AddLogInfo($"TransactionAbortedException Message: {e.Message}", LogLevelEnum.Error);
            }
            catch (Exception e)
            {
                _mainViewModel?.AddLogInfo(e.Message, LogLevelEnum.Error);
            }

            // The order is {updated, inserted}. Both counts accumulate on this instance across
            // calls and are reset only on failure.
            return new int[] { _updatedRecords, _insertedRecords };
        }

        /// <summary>
        /// Returns task rows in one of three modes: a lookup by taskId, a change-detection list of
        /// tasks that already have a reference id (getTaskUpdateIds), or the list of new tasks
        /// without one. Configuration problems log and return an empty list. Any exception during
        /// the query or the data loading is logged, and the tasks read so far are returned.
        /// </summary>
        public async Task<List<TaskData>> GetTasksAsync(IMapping mapping, string taskId = null, bool getTaskUpdateIds = false, string syncTime = null, bool getFullTaskUpdate = false)
        {
            List<TaskData> tasks = new List<TaskData>();

            // The checks below run before any query, and each returns the empty list. Only the log
            // tells a misconfigured mapping apart from a table with no matching rows.
            if (string.IsNullOrEmpty(mapping.TaskMapping.Table))
            {
                _mainViewModel?.AddLogInfo($"Property 'TaskMapping.Table' in mapping '{mapping.Name}' for IxtaTo '{mapping.AppName}' is not set!", LogLevelEnum.Error);
                return tasks;
            }

            if (string.IsNullOrEmpty(mapping.TaskMapping.TaskIdField))
            {
                _mainViewModel?.AddLogInfo($"Property 'TaskMapping.TaskIdField' in mapping '{mapping.Name}' for IxtaTo '{mapping.AppName}' is not set!", LogLevelEnum.Error);
                return tasks;
            }

            // Change detection needs both hash columns and the sync-time column. If any of them is
            // missing, the call ends with a Debug-level message, not an error.
            if (getTaskUpdateIds && (string.IsNullOrEmpty(mapping.TaskMapping.TaskDetailDataHashValueField) || string.IsNullOrEmpty(mapping.TaskMapping.TaskMetaDataHashValueField) || string.IsNullOrEmpty(mapping.TaskMapping.TaskSynchronizedTimeField)))
            {
                _mainViewModel?.AddLogInfo(
                    $" Task mapping properties TaskDetailDataHashValueField or TaskMetaDataHashValueField or TaskSynchronizedTimeField is not set in mapping '{mapping.Name}' for IxtaTo '{mapping.AppName}' is not set!", LogLevelEnum.Debug);
                return tasks;
            }

            try
            {
                // The primary key is selected last, and its value later becomes the default
                // LinkedRecordIdField.
                string primaryKeyField = mapping.Tables.FirstOrDefault(t => t.Name == mapping.TaskMapping.Table)
                    ?.PrimaryKeyField;
                if (string.IsNullOrEmpty(primaryKeyField))
                {
                    _mainViewModel?.AddLogInfo($"PrimaryKeyField for task table {mapping.TaskMapping.Table} was not found!", LogLevelEnum.Error);
                    return tasks;
                }

                // Collects parameters for non-boolean done values while the SQL text is built,
                // because the command that receives them is created only after the query string is
                // complete.
                var doneItemParameters = new Dictionary<string, object>();
                string taskQuery = "SELECT ";
                // This assumes the task-property constructor was used; with the three-argument
                // constructor, _taskProperties is null and this throws. The primary key column
                // comes last and is not bracketed.
                _taskProperties.ForEach(p => taskQuery += $"[{p.Field}], ");
                taskQuery += primaryKeyField;

                // The branches are exclusive and checked in order: a taskId wins over
                // getTaskUpdateIds, which wins over the AppNameField filter.
                if (!string.IsNullOrEmpty(taskId))
                {
                    taskQuery += $" FROM [{mapping.TaskMapping.Table}] WHERE [{mapping.TaskMapping.TaskIdField}] = @taskIdParameter";
                }
                else if (getTaskUpdateIds)
                {
                    // Tasks that already have a reference id are selected here for change
                    // detection, excluding rows whose done fields hold their done value.
                    taskQuery +=
                        $", [{mapping.TaskMapping.TaskIdField}], [{mapping.TaskMapping.TaskDetailDataHashValueField}], [{mapping.TaskMapping.TaskMetaDataHashValueField}], [{mapping.TaskMapping.TaskSynchronizedTimeField}] FROM [{mapping.TaskMapping.Table}] WHERE (LEN(ISNULL(CAST([{mapping.TaskMapping.TaskIdField}] as nvarchar(36)),'')) > 0)";
                    // Each done item adds an AND condition, so a row is excluded when any done
                    // field equals its done value. A NULL in a done field also excludes the row,
                    // since the comparison is then unknown. Example: done items IsDone="true" and
                    // Status="Closed" give AND [IsDone] != 1 AND [Status] != @doneItem0Parameter.
                    foreach (var doneItem in mapping.TaskMapping.DoneItems)
                    {
                        // Sql field is set Not True (0)
                        string valueOfDoneField = doneItem.Value;
                        string valueOfDoneFieldLower = valueOfDoneField.Trim().ToLowerInvariant();
                        // "true" and "false" become the literals 1 and 0 inlined into the SQL. Any
                        // other value is bound as a numbered parameter such as
                        // @doneItem0Parameter.
                        if (valueOfDoneFieldLower == "true" || valueOfDoneFieldLower == "false")
                        {
                            valueOfDoneField = valueOfDoneFieldLower == "true" ? "1" : "0";
                        }
                        else
                        {
                            string doneItemParameterName = $"@doneItem{doneItemParameters.Count}Parameter";
                            doneItemParameters.Add(doneItemParameterName, valueOfDoneField);
                            valueOfDoneField = doneItemParameterName;
                        }
                        taskQuery +=
                            $" AND [{doneItem.Field}] != {valueOfDoneField}";
                    }
                }
                else if (!string.IsNullOrEmpty(mapping.TaskMapping.AppNameField))
                {
                    // New tasks are those whose reference id is NULL or empty; the cast makes GUID
                    // and text columns comparable.
                    taskQuery +=
                        $" FROM [{mapping.TaskMapping.Table}] WHERE (LEN(ISNULL(CAST([{mapping.TaskMapping.TaskIdField}] as nvarchar(36)),'')) = 0) AND [{mapping.TaskMapping.AppNameField}] = @appNameValueParameter";
                }
                else
                {
                    // Without an AppNameField, every task row lacking a reference id is returned
                    // with no further filter.
                    taskQuery +=
                        $" FROM [{mapping.TaskMapping.Table}] WHERE (LEN(ISNULL(CAST([{mapping.TaskMapping.TaskIdField}] as nvarchar(36)),'')) = 0) ";
                }

                using (SqlConnection connection = GetConnection())
                {
                    if (connection == null)
                    {
                        throw new Exception("Sql connection string is null or empty");
                    }
                    using (SqlCommand command = new SqlCommand(taskQuery, connection))
                    {
                        if (!string.IsNullOrEmpty(taskId))
                        {
                            command.Parameters.AddWithValue("@taskIdParameter", taskId);
                        }

                        // Set AppName value only on GetTasks without taskId
                        else if (!string.IsNullOrEmpty(mapping.TaskMapping.AppNameField))
                        {
                            // A null AppNameValue is bound as DBNull. Under the default ANSI_NULLS
                            // setting, [field] = NULL is never true, so no task rows come back.
                            command.Parameters.AddWithValue("@appNameValueParameter",
                                (object)mapping.TaskMapping.AppNameValue ?? DBNull.Value);
                        }
                        foreach (var doneItemParameter in doneItemParameters)
                        {
                            command.Parameters.AddWithValue(doneItemParameter.Key, doneItemParameter.Value);
                        }
                        WriteDebugLog(taskQuery, command.Parameters);

                        connection.Open();
                        // SequentialAccess requires columns to be read in ordinal order, and each
                        // column is read only once per row here.
                        using (SqlDataReader reader = await command.ExecuteReaderAsync(CommandBehavior.SequentialAccess))
                        {
                            // Each row becomes one TaskData. Database NULLs become empty strings,
                            // because DBNull.ToString() is empty and NULL dates are skipped.
                            while (await reader.ReadAsync())
                            {
                                TaskData task = new TaskData();
                                for (int n = 0; n < reader.FieldCount; n++)
                                {
                                    string value = string.Empty;
                                    string columnName = reader.GetName(n);

                                    // Check value data type and convert it
                                    if (Type.GetTypeCode(reader.GetFieldType(n)) == TypeCode.DateTime)
                                    {
                                        if (!reader.IsDBNull(n))
                                        {
                                            DateTime dateTime = reader.GetDateTime(n);
                                            value = dateTime.ToString("s");
                                        }
                                    }
                                    else
                                    {
                                        value = reader[n].ToString();
                                    }

                                    // The reference id, hash and sync-time columns fill dedicated
                                    // TaskData fields and are kept out of TaskProperties. Column
                                    // names are compared with the mapping's names
                                    // case-sensitively.
                                    if (columnName == mapping.TaskMapping.TaskIdField)
                                    {
                                        task.ReferenceId = value;
                                        continue;
                                    }

                                    if (columnName == mapping.TaskMapping.TaskDetailDataHashValueField)
                                    {
                                        task.DetailHash = value;
                                        continue;
                                    }

                                    if (columnName == mapping.TaskMapping.TaskMetaDataHashValueField)
                                    {
                                        task.MetaHash = value;
                                        continue;
                                    }

                                    if (columnName == mapping.TaskMapping.TaskSynchronizedTimeField)
                                    {
                                        task.SyncTime = value;
                                        continue;
                                    }

                                    // Columns listed in _taskProperties are renamed to their
                                    // configured Name. Any other column, such as the primary key
                                    // when it is not configured, keeps its column name.
                                    string propName = _taskProperties.FirstOrDefault(p => p.Field == columnName)?.Name;
                                    task.TaskProperties.Add(new TaskProperty
                                    {
                                        Name = string.IsNullOrEmpty(propName) ? columnName : propName,
                                        Value = value
                                    });
                                }

                                // Insert table name
                                if (task.TaskProperties.All(p => p.Name != "LinkedRecordTableField"))
                                {
                                    // The default link points at the task table itself. So by
                                    // default the task row is both the source of the task data and
                                    // the record that UpdateRecordAsync updates.
                                    task.TaskProperties.Add(new TaskProperty { Name = "LinkedRecordTableField", Value = mapping.TaskMapping.Table });
                                }

                                // Insert primary key name
                                if (task.TaskProperties.All(p => p.Name != "LinkedRecordIdField"))
                                {
                                    // Takes the value of the primary key property added above. If
                                    // the key column was renamed through _taskProperties, the
                                    // lookup by column name finds nothing and the value is null.
                                    task.TaskProperties.Add(
                                        new TaskProperty
                                        {
                                            Name = "LinkedRecordIdField",
                                            Value = task.TaskProperties.FirstOrDefault(p => p.Name == primaryKeyField)?.Value
                                        });
                                }
                                tasks.Add(task);
                            }
                        }
                    }
                }

                // The | operator evaluates both sides. Related data is loaded for list queries,
                // when a syncTime is given, or when a full update is requested, but not for a
                // plain lookup by id.
                if ((string.IsNullOrEmpty(taskId) || !string.IsNullOrEmpty(syncTime)) | getFullTaskUpdate)
                {
                    // Each task's walk starts at its linked table and key, which are by default
                    // the task table and the task row's own primary key, as set above.
                    foreach (TaskData task in tasks)
                    {
                        // These names are compared in lower case, while UpdateRecordAsync matches
                        // "LinkedRecordTableField" exactly.
                        string detailTableName = task.TaskProperties.FirstOrDefault(p => p.Name.ToLower() == "linkedrecordtablefield")?.Value;
                        string detailRecordId = task.TaskProperties.FirstOrDefault(p => p.Name.ToLower() == "linkedrecordidfield")?.Value;

                        // isTaskTable true makes GetTaskDataAsync treat detailTableName as the
                        // master table itself, instead of looking up its master through a
                        // relation.
                        await GetTaskDataAsync(task, mapping, detailTableName, detailRecordId, true, syncTime);
                    }
                }
            }
            catch (Exception e)
            {
                _mainViewModel?.AddLogInfo(e.Message, LogLevelEnum.Error);
            }
            return tasks;
        }

        /// <summary>
        /// Writes the sync time and hashes, when all three sync columns are configured, and then
        /// the reference id to one task row. Each step has its own TransactionScope, so the first
        /// can stay committed if the second fails. Returns false if any step fails or throws.
        /// </summary>
        public async Task<bool> MarkCreatedTaskAsync(IMapping mapping, string primaryKeyFieldValue, Guid taskId, string metaHash, string detailHash)
        {
            try
            {
                string primaryKeyField = mapping.Tables.FirstOrDefault(t => t.Name == mapping.TaskMapping.Table)
                    ?.PrimaryKeyField;

                if (!string.IsNullOrEmpty(mapping.TaskMapping.TaskSynchronizedTimeField) && !string.IsNullOrEmpty(mapping.TaskMapping.TaskMetaDataHashValueField)
                                                                                        && !string.IsNullOrEmpty(mapping.TaskMapping.TaskDetailDataHashValueField))
                {
                    _mainViewModel?.AddLogInfo($"Set update data (sync time, hash values) for task {primaryKeyFieldValue} in database");

                    if (!await UpdateTaskSyncDataAsync(mapping.TaskMapping.Table,
                            mapping.TaskMapping.TaskSynchronizedTimeField, mapping.TaskMapping.TaskMetaDataHashValueField, metaHash,
                            mapping.TaskMapping.TaskDetailDataHashValueField, detailHash, primaryKeyField, primaryKeyFieldValue))
                    {
                        return false;
                    }

                    // The sync data was written, but an empty taskId stops before the reference
                    // id, so the task stays unmarked.
                    if (taskId == Guid.Empty)
                    {
                        return false;
                    }
                }

                // Reached either after the sync data was written, or directly when a sync column
                // is not configured. In the direct case a Guid.Empty taskId is written as NULL,
                // which clears the reference id.
                _mainViewModel?.AddLogInfo($"Mark created task {primaryKeyFieldValue} in database with task reference Id {taskId}");

                return await UpdateTaskReferenceIdAsync(mapping.TaskMapping.Table, mapping.TaskMapping.TaskIdField,
                    taskId, primaryKeyField, primaryKeyFieldValue);
            }
            catch (TransactionAbortedException e)
            {
                _mainViewModel?.AddLogInfo($"TransactionAbortedException Message: {e.Message}", LogLevelEnum.Error);
                return false;
            }
            catch (Exception e)
            {
                _mainViewModel?.AddLogInfo(e.Message, LogLevelEnum.Error);
                return false;
            }
        }

        /// <summary>
        /// Builds the list of selectable values from a lookup table. The reader's column positions
        /// follow the order in which the SELECT adds them: the value first, then the optional
        /// display column, then the optional default flag.
        /// </summary>
        public async Task<IList<IValue>> GetDataListItemsAsync(IMapping mapping)
        {
            var items = new List<IValue>();

            string sqlSelect = $"SELECT [{mapping.DataListMapping.ValueColumn}]";

            if (!string.IsNullOrEmpty(mapping.DataListMapping.DisplayMemberColumn))
            {
                sqlSelect += $", [{mapping.DataListMapping.DisplayMemberColumn}]";
            }

            if (!string.IsNullOrEmpty(mapping.DataListMapping.DefaultValueColumn))
            {
                sqlSelect += $", [{mapping.DataListMapping.DefaultValueColumn}]";
            }

            sqlSelect += $" FROM [{mapping.DataListMapping.DataListTable}]";
            if (!string.IsNullOrEmpty(mapping.DataListMapping.WhereClause))
            {
                // The configured filter is inlined as raw SQL after every ";" and "--" is removed;
                // for example, "Active = 1;" becomes "Active = 1".
                sqlSelect +=
                    $" WHERE {mapping.DataListMapping.WhereClause.Replace(";", string.Empty).Replace("--", string.Empty)}";
            }
            if (!string.IsNullOrEmpty(mapping.DataListMapping.SortationOrderColumn))
            {
                // Sorting is qualified with the table name. Without a SortationOrderColumn, the
                // rows come back in whatever order SQL Server returns them.
                sqlSelect +=
                    $" ORDER BY [{mapping.DataListMapping.DataListTable}].[{mapping.DataListMapping.SortationOrderColumn}]";
            }

            try
            {
                using (SqlConnection connection = GetConnection())
                {
                    if (connection == null)
                    {
                        throw new Exception("Sql connection string is null or empty");
                    }

                    using (SqlCommand command = new SqlCommand(sqlSelect, connection))
                    {
                        WriteDebugLog(sqlSelect, command.Parameters);
                        connection.Open();

                        using (SqlDataReader reader = await command.ExecuteReaderAsync(CommandBehavior.SequentialAccess))
                        {
                            while (await reader.ReadAsync())
                            {
                                // Content is the first column as text. A NULL becomes an empty
                                // string through DBNull.ToString().
                                var item = new Value
                                {
                                    Content = reader.GetValue(0).ToString()
                                };

                                if (!string.IsNullOrEmpty(mapping.DataListMapping.DisplayMemberColumn))
                                {
                                    item.Text = reader.GetValue(1).ToString();
                                }

                                if (!string.IsNullOrEmpty(mapping.DataListMapping.DefaultValueColumn))
                                {
                                    // The default-value column must be bit; GetBoolean throws for
                                    // other types. It is read from index 2 when DisplayMemberColumn
                                    // is set, otherwise from index 1.
                                    item.IsDefault = reader.GetBoolean(string.IsNullOrEmpty(mapping.DataListMapping.DisplayMemberColumn) ? 1 : 2);
                                }

                                items.Add(item);
                            }
                        }
                    }
                }
            }
            catch (Exception e)
            {
                // Rows read before an exception stay in the returned list, so a failure part-way
                // through the read yields a partial list rather than an empty one.
                _mainViewModel?.AddLogInfo(e.Message, LogLevelEnum.Error);
            }

            return items;
        }

        /// <summary>
        /// Sets or clears the reference id column on the row identified by its key, and returns
        /// true only when at least one row changed. MarkCreatedTaskAsync uses it for new tasks, and
        /// ReadTaskValuesAsync uses it for repeat rows that were given a generated id.
        /// </summary>
        private async Task<bool> UpdateTaskReferenceIdAsync(string table, string taskReferenceIdField, Guid referenceId, string primaryKeyField, string primaryKeyFieldValue)
        {
            string sqlQuery = $"UPDATE [{table}] SET [{taskReferenceIdField}] = @taskReferenceIdParameter WHERE [{primaryKeyField}] = @primaryKeyFieldValueParameter";
            // TransactionScopeAsyncFlowOption.Enabled lets the ambient transaction survive the
            // await below. Without Complete, which runs only when a row changed, the update is
            // rolled back on Dispose.
            using (TransactionScope scope = new TransactionScope(TransactionScopeAsyncFlowOption.Enabled))
            {
                using (SqlConnection connection = GetConnection())
                {
                    if (connection == null)
                    {
                        _mainViewModel?.AddLogInfo("Cannot create SQL connection!", LogLevelEnum.Error);
                        return false;
                    }
                    using (SqlCommand command = new SqlCommand(sqlQuery, connection))
                    {
                        // Guid.Empty is bound as DBNull, so passing it clears the column instead
                        // of storing a value.
                        command.Parameters.AddWithValue("@taskReferenceIdParameter", (referenceId == Guid.Empty) ? (object)DBNull.Value : referenceId);
                        command.Parameters.AddWithValue("@primaryKeyFieldValueParameter", primaryKeyFieldValue ?? (object)DBNull.Value);
                        WriteDebugLog(sqlQuery, command.Parameters);

                        // Opening the connection inside the scope enlists it in the ambient
                        // transaction, so the UPDATE commits only through scope.Complete().
                        connection.Open();
                        int rows = await command.ExecuteNonQueryAsync();
                        // More than one matching row also counts as success, and every such row
                        // receives the id.
                        if (rows > 0)
                        {
                            scope.Complete();
                            _mainViewModel?.AddLogInfo($"The task {primaryKeyFieldValue} was marked with task reference Id {referenceId}", LogLevelEnum.Info);
                            return true;
                        }
                        else
                        {
                            _mainViewModel?.AddLogInfo("Task reference Id was NOT set!", LogLevelEnum.Error);
                            return false;
                        }
                    }
                }
            }
        }

        /// <summary>
        /// Stamps the task row with the server time and, when given, the new hash values, inside
        /// its own TransactionScope. It returns true when at least one row matched the key.
        /// </summary>
        private async Task<bool> UpdateTaskSyncDataAsync(string table, string taskSyncTimeField, string taskMetaHashField, string taskMetaHash,
            string taskDetailHashField, string taskDetailHash, string primaryKeyField, string primaryKeyFieldValue)
        {
            // CURRENT_TIMESTAMP is the database server's local time, not the client's. Hash
            // columns are set only for non-empty hashes.
            string sqlQuery = $"UPDATE [{table}] SET [{taskSyncTimeField}] = CURRENT_TIMESTAMP";
            // Example: taskMetaHash "a1" with an empty taskDetailHash gives SET [SyncField] =
            // CURRENT_TIMESTAMP, [MetaField] = @taskMetaHashParameter, and the detail hash column
            // is left unchanged.
            if (!string.IsNullOrEmpty(taskMetaHash))
            {
                sqlQuery += $", [{taskMetaHashField}] = @taskMetaHashParameter";
            }

            if (!string.IsNullOrEmpty(taskDetailHash))
            {
                sqlQuery += $", [{taskDetailHashField}] = @taskDetailHashParameter";
            }

            sqlQuery += $" WHERE [{primaryKeyField}] = @primaryKeyFieldValueParameter";
            using (TransactionScope scope = new TransactionScope(TransactionScopeAsyncFlowOption.Enabled))
            {
                using (SqlConnection connection = GetConnection())
                {
                    if (connection == null)
                    {
                        _mainViewModel?.AddLogInfo("Cannot create SQL connection!", LogLevelEnum.Error);
                        return false;
                    }
                    using (SqlCommand command = new SqlCommand(sqlQuery, connection))
                    {
                        // Parameters are added under the same conditions as the SET fragments
                        // above, so the SQL text and the parameter list stay matched.
                        if (!string.IsNullOrEmpty(taskMetaHash))
                        {
                            command.Parameters.AddWithValue("@taskMetaHashParameter", taskMetaHash);
                        }
                        if (!string.IsNullOrEmpty(taskDetailHash))
                        {
                            command.Parameters.AddWithValue("@taskDetailHashParameter", taskDetailHash);
                        }
                        command.Parameters.AddWithValue("@primaryKeyFieldValueParameter", primaryKeyFieldValue ?? (object)DBNull.Value);
                        WriteDebugLog(sqlQuery, command.Parameters);

                        connection.Open();
                        int rows = await command.ExecuteNonQueryAsync();
                        if (rows > 0)
                        {
                            // Complete commits the update when the scope is disposed. With zero
                            // rows the scope ends uncompleted, and the transaction is rolled back.
                            scope.Complete();
                            if (!string.IsNullOrEmpty(taskMetaHash) || !string.IsNullOrEmpty(taskDetailHash))
                            {
                                _mainViewModel?.AddLogInfo($"The tasks {primaryKeyFieldValue} last sync time and hash value(s) was updated.", LogLevelEnum.Info);
                            }
                            else
                            {
                                _mainViewModel?.AddLogInfo($"The tasks {primaryKeyFieldValue} last sync time was updated.", LogLevelEnum.Info);
                            }
                            return true;
                        }
                        else
                        {
                            _mainViewModel?.AddLogInfo($"The tasks {primaryKeyFieldValue} last sync time and hash values was NOT UPDATED!", LogLevelEnum.Error);
                            return false;
                        }
                    }
                }
            }
        }

        /// <summary>
        /// Fills task.TaskDataEntries with mapped values from the master table of detailTableName
        /// and then, recursively, from that table's parents and sibling detail tables. Example:
        /// with relation Order→Line and task table Order, isTaskTable makes Order the master. Its
        /// mapped columns are read by primary key, and the Order→Line relation then reads, as
        /// repeat groups, the Line rows whose foreign key equals that key.
        /// </summary>
        private async Task GetTaskDataAsync(TaskData task, IMapping mapping, string detailTableName, string primaryKeyFieldValue, bool isTaskTable = false, string syncTime = null)
        {
            string masterTableName = isTaskTable ? detailTableName : mapping.Relations.FirstOrDefault(r => r.DetailTable == detailTableName)?.MasterTable;

            if (string.IsNullOrEmpty(masterTableName))
            {
                return;
            }

            // A master table without a PrimaryKeyField in the mapping ends the walk here; nothing
            // is read from it or from anything beyond it.
            string masterTablePrimaryKeyField = mapping.Tables.FirstOrDefault(t => t.Name == masterTableName)
                ?.PrimaryKeyField;
            if (string.IsNullOrEmpty(masterTablePrimaryKeyField))
            {
                return;
            }

            // The master's ForeignKeyField is the column that points to its own parent. When set,
            // it is selected last and used to climb one level.
            string masterTableForeignKeyField = mapping.Tables.FirstOrDefault(t => t.Name == masterTableName)
                ?.ForeignKeyField;

            string modificationTimeField = null;
            if (!string.IsNullOrEmpty(syncTime))
            {
                modificationTimeField = mapping.Tables.FirstOrDefault(t => t.Name == masterTableName)
                    ?.TaskModificationTimeField;
            }

            // Only items that have both a column (Field) and a SourceName for this table are read;
            // other items contribute nothing.
            List<IMapItem> mappedItems = mapping.MapItems.Where(i => !string.IsNullOrEmpty(i.Field)
                                                                     && !string.IsNullOrEmpty(i.SourceName)
                                                                     && i.Table == masterTableName).ToList();

            // Starting from null works because += on a null string concatenates as if it were
            // empty. Example: items A and B with foreign key P give "[A], [B], [P]".
            string dataInsQuery = null;
            mappedItems.ForEach(m => dataInsQuery += $"[{m.Field}], ");
            if (!string.IsNullOrEmpty(masterTableForeignKeyField))
            {
                dataInsQuery += $"[{masterTableForeignKeyField}]";
            }
            else if (!string.IsNullOrEmpty(dataInsQuery))
            {
                // Without a foreign key, the trailing ", " is trimmed. With no mapped items and no
                // foreign key, the SELECT list is empty and the query fails.
                dataInsQuery = dataInsQuery.Substring(0, dataInsQuery.Length - 2);
            }
            string query = $"SELECT {dataInsQuery} FROM [{masterTableName}] WHERE [{masterTablePrimaryKeyField}] = @primaryKeyFieldValueParameter";
            // A null key value is bound as DBNull by ReadTaskValuesAsync, and = NULL then matches
            // no row.
            var queryParameters = new Dictionary<string, object> { { "@primaryKeyFieldValueParameter", primaryKeyFieldValue } };
            if (!string.IsNullOrEmpty(modificationTimeField) && !string.IsNullOrEmpty(syncTime))
            {
                // The modification-time field is not bracketed. syncTime is the "s" formatted text
                // read earlier, compared by SQL Server's conversion rules.
                query += $" AND {modificationTimeField} > @syncTimeParameter";
                queryParameters.Add("@syncTimeParameter", syncTime);
            }

            // The returned foreign key value comes from the last row read. It is null when no row
            // matched, for example when the syncTime filter excludes the row, and in that case the
            // walk does not climb.
            string foreignValue = await ReadTaskValuesAsync(task, mappedItems, query, masterTableForeignKeyField, false, null, null, null, queryParameters);

            if (!string.IsNullOrEmpty(masterTableForeignKeyField) && !string.IsNullOrEmpty(foreignValue))
            {
                // This walks upward through the foreign key to the parent table, collecting its
                // values into the same task.
                await GetTaskDataAsync(task, mapping, masterTableName, foreignValue, false, syncTime);
            }

            // Sibling detail tables of this master are read as repeat data, keyed by
            // primaryKeyFieldValue, which on an upward step is the parent's key.
            foreach (IRelation masterRelation in mapping.Relations.Where(r => r.MasterTable == masterTableName))
            {
                // The table that led here is skipped, so the walk does not return to the detail
                // table it came from.
                if (masterRelation.DetailTable != detailTableName)
                {
                    await GetRepeatTaskDataAsync(task, mapping, masterRelation.DetailTable, primaryKeyFieldValue, syncTime);
                }
            }
        }

        /// <summary>
        /// Reads every row of a child table whose foreign key equals the parent key and stores each
        /// row as a numbered repeat group in the task. Tables with no PrimaryKeyField or
        /// ForeignKeyField in the mapping are skipped.
        /// </summary>
        private async Task GetRepeatTaskDataAsync(TaskData task, IMapping mapping, string tableName, string foreignKeyFieldValue, string syncTime)
        {
            if (string.IsNullOrEmpty(tableName))
            {
                return;
            }

            string primaryKeyField = mapping.Tables.FirstOrDefault(t => t.Name == tableName)?.PrimaryKeyField;
            string foreignKeyField = mapping.Tables.FirstOrDefault(t => t.Name == tableName)?.ForeignKeyField;
            string referenceIdField = mapping.Tables.FirstOrDefault(t => t.Name == tableName)?.TaskIdField;
            string modificationTimeField = null;
            if (!string.IsNullOrEmpty(syncTime))
            {
                modificationTimeField = mapping.Tables.FirstOrDefault(t => t.Name == tableName)
                    ?.TaskModificationTimeField;
            }

            if (string.IsNullOrEmpty(primaryKeyField) || string.IsNullOrEmpty(foreignKeyField))
            {
                return;
            }

            List<IMapItem> mappedItems = mapping.MapItems.Where(i => !string.IsNullOrEmpty(i.Field)
                                                                     && !string.IsNullOrEmpty(i.SourceName)
                                                                     && i.Table == tableName).ToList();

            // The parent key is always bound as a parameter; only the table's WhereClause and
            // SortOrder are inlined as text.
            var queryParameters = new Dictionary<string, object> { { "@foreignKeyFieldValueParameter", foreignKeyFieldValue } };
            string whereClause = mapping.Tables.FirstOrDefault(t => t.Name == tableName)?.WhereClause
                ?.Replace(";", "").Replace("--", "");
            // Example: a WhereClause of "Deleted = 0" becomes "AND Deleted = 0" and is appended
            // after the foreign-key condition.
            whereClause = string.IsNullOrWhiteSpace(whereClause) ? string.Empty : "AND " + whereClause;

            if (!string.IsNullOrEmpty(modificationTimeField) && !string.IsNullOrEmpty(syncTime))
            {
                whereClause += $" AND {modificationTimeField} > @syncTimeParameter";
                queryParameters.Add("@syncTimeParameter", syncTime);
            }

            // SortOrder is inlined after ";" and "--" are stripped. For example, "Position" yields
            // "ORDER BY Position", which fixes the ItemIndex each row receives.
            string sortationOrder = mapping.Tables.FirstOrDefault(t => t.Name == tableName)?.SortOrder?.Replace(";", "").Replace("--", "");
            sortationOrder = string.IsNullOrWhiteSpace(sortationOrder) ? string.Empty : "ORDER BY " + sortationOrder;

            string dataInsQuery = null;
            // Example: mapped items A and B, key Id and reference column Ref give "[A], [B], [Id],
            // [Ref]". Without Ref, the trailing ", " after [Id] is trimmed.
            mappedItems.ForEach(m => dataInsQuery += $"[{m.Field}], ");
            // The primary key is always read so a repeat row with a generated reference id can be
            // written back.
            dataInsQuery += $"[{primaryKeyField}], ";
            if (!string.IsNullOrEmpty(referenceIdField))
            {
                dataInsQuery += $"[{referenceIdField}]";
            }
            else if (!string.IsNullOrEmpty(dataInsQuery))
            {
                dataInsQuery = dataInsQuery.Substring(0, dataInsQuery.Length - 2);
            }

            string query = $"SELECT {dataInsQuery} FROM [{tableName}] WHERE [{foreignKeyField}] = @foreignKeyFieldValueParameter {whereClause} {sortationOrder}";

            // readRepeatValues true makes ReadTaskValuesAsync number the rows and tag each
            // property with its row's reference id. No foreign key is followed from here.
            await ReadTaskValuesAsync(task, mappedItems, query, null, true, tableName, primaryKeyField, referenceIdField, queryParameters);
        }

        /// <summary>
        /// Runs dataQuery and turns each row's mapped, non-empty columns into TaskProperty entries
        /// appended to task.TaskDataEntries. For repeat reads it also tracks each row's key and
        /// reference id, and generates and saves an id when one is missing. It returns the value of
        /// foreignKeyFieldName from the last row, or null when no row was read.
        /// </summary>
        private async Task<string> ReadTaskValuesAsync(TaskData task, List<IMapItem> mappedItems, string dataQuery, string foreignKeyFieldName,
            bool readRepeatValues, string tableName, string primaryKeyFieldName, string referenceIdFieldName, Dictionary<string, object> queryParameters)
        {
            string foreignKeyFieldValue = null;

            using (SqlConnection connection = GetConnection())
            {
                if (connection == null)
                {
                    throw new Exception("Sql connection string is null or empty");
                }

                using (SqlCommand command = new SqlCommand(dataQuery, connection))
                {
                    if (queryParameters != null)
                    {
                        foreach (var queryParameter in queryParameters)
                        {
                            command.Parameters.AddWithValue(queryParameter.Key, queryParameter.Value ?? DBNull.Value);
                        }
                    }
                    WriteDebugLog(dataQuery, command.Parameters);
                    connection.Open();
                    using (SqlDataReader reader = await command.ExecuteReaderAsync(CommandBehavior.SequentialAccess))
                    {
                        // Starts at -1 so that the first repeat row gets 0. The counter belongs to
                        // this call, so each child table numbers its rows from 0.
                        int itemIndex = -1;
                        while (await reader.ReadAsync())
                        {
                            var taskProperties = new List<TaskProperty>();
                            bool existsDataBinary = false;
                            string currentItemPrimaryKeyFieldValue = null;
                            string referenceIdFieldValue = null;
                            bool removeReferenceId = false;

                            if (readRepeatValues)
                            {
                                // ItemIndex counts rows, 0 for the first, and separates repeated
                                // groups. Non-repeat reads keep -1.
                                itemIndex++;
                            }

                            for (int i = 0; i < reader.FieldCount; i++)
                            {
                                string value;
                                string fileName = null;
                                string extension = null;
                                string sourceName;
                                string columnName = reader.GetName(i);
                                // A column with no mapped item, such as a key, foreign key or
                                // reference id column that is not also mapped, gets a null
                                // sourceName and adds no property.
                                sourceName = mappedItems.FirstOrDefault(m => m.Field == columnName)?.SourceName;
                                if (readRepeatValues)
                                {
                                    // For repeat rows, the primary key and reference id columns
                                    // are captured even when they are not mapped, because the
                                    // write-back below needs them.
                                    if (!string.IsNullOrEmpty(primaryKeyFieldName) && columnName == primaryKeyFieldName)
                                    {
                                        currentItemPrimaryKeyFieldValue = reader[i].ToString();
                                    }

                                    if (!string.IsNullOrEmpty(referenceIdFieldName) && columnName == referenceIdFieldName)
                                    {
                                        referenceIdFieldValue = reader[i].ToString();
                                        if (string.IsNullOrWhiteSpace(referenceIdFieldValue))
                                        {
                                            // A repeat row without a reference id gets a new GUID.
                                            // That GUID is written back to the row after the read,
                                            // so the next sync recognises the row.
                                            referenceIdFieldValue = Guid.NewGuid().ToString();
                                            removeReferenceId = true;
                                        }
                                    }
                                }
                                else if (!string.IsNullOrEmpty(foreignKeyFieldName) && columnName == foreignKeyFieldName)
                                {
                                    foreignKeyFieldValue = reader[i].ToString();
                                }

                                // Only to mapped values
                                if (!string.IsNullOrEmpty(sourceName) && !reader.IsDBNull(i))
                                {
                                    // Check data type
                                    Type type = reader.GetFieldType(i);
                                    // Guid and binary columns both report TypeCode.Object and are
                                    // told apart below. All other types use their ToString text.
                                    switch (Type.GetTypeCode(type))
                                    {
                                        case TypeCode.DateTime:
                                            DateTime dateTime = reader.GetDateTime(i);
                                            // orgAnice stores "no date" as 1899-12-30 00:00, so
                                            // that value becomes null and is dropped rather than
                                            // sent as a real date.
                                            value = (_isOrgAniceDatabase && DateTime.Parse(_orgAniceEmptyDate) == dateTime) ? null : dateTime.ToString("s");
                                            break;
                                        case TypeCode.Object:
                                            if (type?.Name == "Guid" && _isOrgAniceDatabase)
                                            {
                                                Guid guid = reader.GetGuid(i);
                                                KeyValuePair<string, string> document = await GetOrgAniceDocumentAsBase64StringAsync(guid);

                                                fileName = Path.GetFileNameWithoutExtension(document.Key);
                                                extension = Path.GetExtension(document.Key)?.Replace(".", "");

                                                value = document.Value;
                                                // The document GUID is replaced by its file content,
                                                // and the type is reported as byte[] so the file
                                                // name and extension pairing below picks it up.
                                                // Nothing sets existsDataBinary on this path.
                                                type = typeof(byte[]);
                                            }
                                            else
                                            {
                                                // When _isOrgAniceDatabase is false, a Guid column
                                                // is not a byte[], so the cast gives null and
                                                // continue skips the column. Empty binary values are
                                                // skipped the same way.
                                                byte[] bytes = reader[i] as byte[];

                                                if (bytes != null && bytes.Length > 0)
                                                {
                                                    // Binary content travels as base64 text.
                                                    // existsDataBinary triggers the pairing of file
                                                    // names and formats after the row is read.
                                                    value = Convert.ToBase64String(bytes);
                                                    existsDataBinary = true;
                                                }
                                                else continue;
                                            }
                                            break;

                                        default:
                                            // Numbers use the current culture's ToString, so a
                                            // decimal 12.5 may appear as "12,5" on some machines.
                                            value = reader[i].ToString();
                                            break;
                                    }


                                    // Empty values are dropped, including a document Guid whose
                                    // content could not be read.
                                    if (!string.IsNullOrEmpty(value))
                                    {
                                        taskProperties.Add(new TaskProperty
                                        {
                                            Name = sourceName,
                                            IndexName = mappedItems.FirstOrDefault(m => m.Field == columnName)?.IndexName,
                                            ValueProperty = mappedItems.FirstOrDefault(m => m.Field == columnName)?.ValueProperty,
                                            Value = value,
                                            FileName = fileName,
                                            FileExtension = extension,
                                            SqlDataType = type,
                                            ItemIndex = itemIndex
                                        });
                                    }
                                }
                            }

                            if (readRepeatValues)
                            {
                                // Every property of the row carries the row's reference id,
                                // whether it was read or generated.
                                taskProperties.ForEach(i => i.ReferenceId = referenceIdFieldValue);
                            }
                            task.TaskDataEntries.AddRange(taskProperties);

                            if (existsDataBinary)
                            {
                                // Both dictionaries are keyed by IndexName, so a FileName or
                                // FileFormat entry attaches to the binary entry in the same index
                                // group.
                                var filenames = new Dictionary<string, string>();
                                var extensions = new Dictionary<string, string>();
                                // This loop removes entries while iterating, so i-- keeps the
                                // index on the element that moved into the freed slot. FileName
                                // and FileFormat entries are folded into the binary entries that
                                // share their IndexName, and entries without an index share the
                                // "<NullIndex>" key. The first value per key wins.
                                for (int i = 0; i < task.TaskDataEntries.Count(); i++)
                                {
                                    var entry = task.TaskDataEntries[i];
                                    if (string.IsNullOrEmpty(entry.ValueProperty))
                                    {
                                        continue;
                                    }

                                    switch (entry.ValueProperty.ToLower())
                                    {
                                        // An empty FileName entry is left in the list instead of
                                        // being removed.
                                        case "filename" when string.IsNullOrEmpty(entry.Value):
                                            continue;
                                        case "filename":
                                            if (!filenames.ContainsKey(entry.IndexName ?? "<NullIndex>"))
                                            {
                                                filenames.Add(entry.IndexName ?? ("<NullIndex>"), entry.Value);
                                            }
                                            task.TaskDataEntries.RemoveAt(i);
                                            i--;
                                            continue;
                                        case "fileformat" when !string.IsNullOrEmpty(entry.Value):
                                            if (!extensions.ContainsKey(entry.IndexName ?? "<NullIndex>"))
                                            {
                                                extensions.Add(entry.IndexName ?? ("<NullIndex>"), entry.Value);
                                            }
                                            task.TaskDataEntries.RemoveAt(i);
                                            i--;
                                            break;
                                    }
                                }

                                // Where is evaluated lazily, which here means after the removals
                                // above. Only entries typed byte[], including document values,
                                // receive names, and a name that is already set is kept.
                                var dataEntries = task.TaskDataEntries.Where(t => t.SqlDataType == typeof(byte[]));
                                foreach (var dataEntry in dataEntries)
                                {
                                    if (filenames.ContainsKey(dataEntry.IndexName ?? ("<NullIndex>")) && string.IsNullOrEmpty(dataEntry.FileName))
                                    {
                                        dataEntry.FileName = filenames[dataEntry.IndexName ?? ("<NullIndex>")];
                                    }

                                    if (extensions.ContainsKey(dataEntry.IndexName ?? ("<NullIndex>")) && string.IsNullOrEmpty(dataEntry.FileExtension))
                                    {
                                        dataEntry.FileExtension = extensions[dataEntry.IndexName ?? ("<NullIndex>")];
                                    }
                                }
                            }

                            // Set the generated reference Id if it's not set in table
                            if (removeReferenceId)
                            {
                                try
                                {
                                    _mainViewModel?.AddLogInfo($"Mark repeat task {currentItemPrimaryKeyFieldValue} in table {tableName} with reference Id {referenceIdFieldValue}");

                                    // This runs while the reader above is still open and uses a
                                    // separate connection inside its own TransactionScope.
                                    // Failures are only logged, so reading continues.
                                    await this.UpdateTaskReferenceIdAsync(tableName, referenceIdFieldName, Guid.Parse(referenceIdFieldValue), primaryKeyFieldName,
                                        currentItemPrimaryKeyFieldValue);
                                }
                                catch (TransactionAbortedException e)
                                {
                                    _mainViewModel?.AddLogInfo($"TransactionAbortedException Message: {e.Message}", LogLevelEnum.Error);
                                }
                                catch (Exception e)
                                {
                                    _mainViewModel?.AddLogInfo(e.Message, LogLevelEnum.Error);
                                }
                            }
                        }
                    }
                }
            }

            return foreignKeyFieldValue;
        }

        /// <summary>
        /// Inserts rows for the tables reached from masterTableName, recursing so that each new
        /// row's key becomes the foreign key of its detail rows. With firstTable it starts at the
        /// root table; later calls handle every relation whose master is masterTableName. When
        /// ignoredTables is set, this is the insert half of an update.
        /// </summary>
        private async Task InsertRelatedRecordAsync(SqlConnection connection, List<MappedResult> results, IMapping mapping, string masterTableName,
            string relatedId, string resultId, bool firstTable = false, List<string> ignoredTables = null)
        {
            List<IRelation> relations = mapping.Relations.ToList();
            List<IRelation> masterRelations;
            if (firstTable)
            {
                // The root table is the first relation whose master table has no ForeignKeyField.
                // If no relation qualifies, nothing is inserted and the inserted count stays 0.
                IRelation masterRelation = relations.FirstOrDefault(
                    r => string.IsNullOrEmpty(mapping.Tables.ToList().FirstOrDefault(t => t.Name == r.MasterTable)
                        ?.ForeignKeyField));

                if (masterRelation == null)
                {
                    return;
                }

                masterRelations = new List<IRelation>() { masterRelation };
            }
            else
            {
                // In a non-root call, each relation from masterTableName yields one detail table
                // to insert into, in relation order.
                masterRelations = relations.Where(r => r.MasterTable == masterTableName).ToList();
            }

            foreach (IRelation masterRelation in masterRelations)
            {
                string tableName = firstTable ? masterRelation.MasterTable : masterRelation.DetailTable;
                if (string.IsNullOrWhiteSpace(tableName))
                {
                    continue;
                }


                // External document
                string externalDocumentPath = firstTable
                    ? mapping.Tables.ToList().FirstOrDefault(t => t.Name == masterRelation.MasterTable)?.ExternalDocumentPath
                    : mapping.Tables.ToList().FirstOrDefault(t => t.Name == masterRelation.DetailTable)?.ExternalDocumentPath;

                foreach (MappedResult result in results)
                {
                    // Tables already updated in place (collected in ignoredTables) are skipped so
                    // they are not inserted a second time. When ignoredTables is given, only items
                    // flagged UseForTasks are used.
                    if (ignoredTables != null && ignoredTables.Contains(tableName)) continue;

                    List<MappedItem> mappedTableItems = result.MappedItems.Where(m => m.Table == tableName
                        && (ignoredTables == null || m.UseForTasks)).ToList();

                    // A result with no items for this table inserts no row and skips its child
                    // recursion for this table.
                    if (mappedTableItems.Count == 0) continue;

                    string primaryKeyFieldName = mapping.Tables.ToList().FirstOrDefault(t => t.Name == tableName)?.PrimaryKeyField;
                    string identityFieldName = mapping.Tables.ToList().FirstOrDefault(t => t.Name == tableName)?.IdentityField;
                    if (string.IsNullOrWhiteSpace(identityFieldName))
                    {
                        identityFieldName = primaryKeyFieldName;
                    }

                    // The table variable stores the INSERTED key as nvarchar(64) and the identity
                    // as int, so the identity value must convert to int.
                    string query = "DECLARE @MyTableVar TABLE(id nvarchar(64), recNo int) ";
                    query += $"INSERT INTO[{tableName}] (";

                    // The column list and the VALUES list are built from the same mappedTableItems
                    // order. Keyword items (GETDATE, USERNAME, NEWID) keep their position as SQL
                    // functions instead of parameters.
                    mappedTableItems.ForEach(m => query += $"[{m.Field}], ");

                    if (firstTable)
                    {
                        // On the first table there is no foreign key column, so the trailing ", "
                        // left by the column loop is cut off. Detail tables instead end with the
                        // foreign key column, which binds to @relatedIdParameter.
                        query = query.Substring(0, query.Length - 2);
                    }
                    else
                    {
                        query += $"[{mapping.Tables.ToList().FirstOrDefault(t => t.Name == masterRelation.DetailTable)?.ForeignKeyField}]";
                    }


                    // When a table has no IdentityField, the primary key is output twice, and the
                    // final lookup compares the key against the recNo int column.
                    query += $") OUTPUT INSERTED.[{primaryKeyFieldName}], INSERTED.[{identityFieldName}] INTO @MyTableVar VALUES (";

                    var itemsToAdd = new List<MappedItem>();
                    // Example: detail table Line with items Qty and Note, foreign key OrderId and
                    // key Id gives INSERT INTO[Line] ([Qty], [Note], [OrderId]) OUTPUT
                    // INSERTED.[Id], INSERTED.[Id] INTO @MyTableVar VALUES (@QtyParameter,
                    // @NoteParameter, @relatedIdParameter).
                    foreach (var item in mappedTableItems)
                    {
                        if (string.IsNullOrEmpty(item.SourceName))
                        {
                            // The keyword checks apply only when SourceName is empty, and they
                            // compare the upper-cased Value. A sourced item whose value is
                            // "GETDATE" is bound as ordinary data.
                            if (item.Value?.ToUpper() == "GETDATE")
                            {
                                query += "GETDATE(), ";
                                continue;
                            }
                        }
                        if (string.IsNullOrEmpty(item.SourceName))
                        {
                            if (item.Value?.ToUpper() == "USERNAME")
                            {
                                query += "SUSER_SNAME(), ";
                                continue;
                            }
                        }
                        if (string.IsNullOrEmpty(item.SourceName))
                        {
                            if (item.Value?.ToUpper() == "NEWID")
                            {
                                query += "NEWID(), ";
                                continue;
                            }
                        }

                        // Spaces in a field name are replaced with "_" so it forms a valid
                        // parameter name. AddSqlParameterToCommandAsync applies the same
                        // replacement, so both names must change together.
                        query += $"@{item.Field.Replace(" ", "_")}Parameter, ";
                        itemsToAdd.Add(item);
                    }

                    if (firstTable)
                    {
                        // This mirrors the column list: the trailing ", " is trimmed only when no
                        // @relatedIdParameter follows. The column and value lists must stay in the
                        // same order.
                        query = query.Substring(0, query.Length - 2);
                    }
                    else
                    {
                        query += "@relatedIdParameter";
                    }
                    // The OUTPUT clause stores the key and identity of the new row in @MyTableVar.
                    // The SELECT then reads the primary key back through the identity column, so
                    // ExecuteScalar returns the new key even when the key is not an identity
                    // column. This works only while exactly one row is inserted; with more, the
                    // subquery would return several values and fail.
                    query += $") SELECT [{primaryKeyFieldName}] FROM [{tableName}] WHERE [{identityFieldName}] = (SELECT recNo FROM @MyTableVar)";

                    SqlCommand command = new SqlCommand(query, connection);

                    // Parameters are bound once the text is complete. itemsToAdd leaves out the
                    // keyword items, so the parameter set matches the placeholders one for one.
                    await InsertValuesToSqlQueryAsync(command, itemsToAdd, connection, resultId, externalDocumentPath);
                    if (!firstTable)
                    {
                        // A null relatedId is bound as an empty string, not as NULL.
                        command.Parameters.AddWithValue("@relatedIdParameter", (object)relatedId ?? string.Empty);
                    }

                    WriteDebugLog(query, command.Parameters);

                    _mainViewModel?.AddLogInfo("Adding record to table: " + tableName);
                    string insertedId;
                    try
                    {
                        // This is a synchronous call on an async path. If no row is returned,
                        // ExecuteScalar yields null and ToString throws; the catch below logs the
                        // failure and rethrows.
                        insertedId = command.ExecuteScalar().ToString();

                        _mainViewModel?.AddLogInfo(
                            $"Record inserted to table: {tableName}. {primaryKeyFieldName}:{insertedId}");
                        // Counted once per inserted row, at every level of the recursion.
                        _insertedRecords++;
                    }
                    catch (Exception e)
                    {
                        _mainViewModel?.AddLogInfo($"Record was NOT INSERTED to table '{tableName}'!", LogLevelEnum.Error);
                        _mainViewModel?.AddLogInfo($"Exception: {e.Message}", LogLevelEnum.Error);
                        // The rethrow reaches the caller's catch, which resets _insertedRecords to
                        // 0. Rows already written on this connection are not undone here, because
                        // no transaction encloses this insert.
                        throw;
                    }

                    // An empty key text ends the whole insert with an exception, which the
                    // caller's catch logs.
                    if (string.IsNullOrEmpty(insertedId))
                    {
                        throw new Exception($"SQL query not returned new primary key value from table '{tableName}'!");
                    }

                    // This recursion runs twice. The first call uses a single wrapper of the
                    // current result and inserts detail tables filled from the same result's
                    // items. The second call uses the child results, i.e. repeated groups, linked
                    // by the new key.
                    await InsertRelatedRecordAsync(connection, new List<MappedResult>
                    {
                        new MappedResult(result.MappedItems, result.MappedResults)
                    }, mapping, tableName, insertedId, resultId);
                    // Each child result is inserted under the just-created parent, with insertedId
                    // as its foreign key value.
                    await InsertRelatedRecordAsync(connection, result.MappedResults, mapping, tableName, insertedId, resultId);
                }
            }
        }

        /// <summary>
        /// Binds one parameter per item, using the column's cached type and a file name for binary
        /// or external content.
        /// </summary>
        private async Task InsertValuesToSqlQueryAsync(SqlCommand command, List<MappedItem> mappedTableItems, SqlConnection connection,
            string resultId, string externalDocumentPath = null)
        {
            Dictionary<string, string> fileNameDict = new Dictionary<string, string>();
            // Only the first FileName item per IndexName counts. Items without an IndexName share
            // the "<NullIndex>" key.
            foreach (MappedItem filenameMappedItem in mappedTableItems.Where(m => m.ValueProperty?.ToLower() == "filename"))
            {
                if (!fileNameDict.ContainsKey(filenameMappedItem.IndexName ?? ("<NullIndex>")))
                {
                    fileNameDict.Add(filenameMappedItem.IndexName ?? ("<NullIndex>"), filenameMappedItem.Value);
                }
            }

            // Every item gets a computed file name, though only the Binary and BinaryExternal
            // types use it.
            foreach (MappedItem item in mappedTableItems)
            {
                string fileName;
                if (fileNameDict.ContainsKey(item.IndexName ?? ("<NullIndex>")))
                {
                    fileName = fileNameDict[item.IndexName ?? ("<NullIndex>")];
                }
                else if (!string.IsNullOrWhiteSpace(item.FileName))
                {
                    fileName = Path.GetFileNameWithoutExtension(item.FileName);
                }
                else
                {
                    fileName = GetFileName(item.SourceName, resultId);
                }

                // A FileName mapped by IndexName wins, then the item's own name, then a generated
                // one. The extension comes from FileFormat, so a missing format leaves a trailing
                // ".".
                await AddSqlParameterToCommandAsync(command, GetDataType(item, (!string.IsNullOrWhiteSpace(externalDocumentPath) && !string.IsNullOrWhiteSpace(item.FileFormat))), item.Field,
                    item.Value, connection, item.FileFormat, fileName + "." + item.FileFormat, externalDocumentPath);
            }
        }

        /// <summary>
        /// Builds a file base name from the source name, the local time and the result id. Example:
        /// sourceName "Photo" and resultId "42" give "Photo_", then the round-trip timestamp with
        /// its ":" characters removed, then "_42". An empty sourceName uses "App" instead.
        /// </summary>
        public static string GetFileName(string sourceName, string resultId)
        {
            string fileName = string.IsNullOrWhiteSpace(sourceName) ? "App" : sourceName;
            // The "O" round-trip timestamp contains ":", which the split below removes along with
            // other invalid filename characters.
            fileName = $"{fileName}_{DateTime.Now:O}_{resultId}";
            // Splitting on every invalid character and joining the pieces with nothing deletes
            // those characters.
            return string.Join("", fileName.Split(Path.GetInvalidFileNameChars()));
        }

        /// <summary>
        /// Converts one text value to the type chosen by GetDataType and binds it as
        /// @&lt;field&gt;Parameter. Numbers, dates and times that do not parse become NULL instead
        /// of failing. Binary values go to a document row, a byte array or a file on disk.
        /// </summary>
        private async Task AddSqlParameterToCommandAsync(SqlCommand command, DataType dataType, string fieldName, string value, SqlConnection connection = null, string extension = null, string fileName = null, string externalDocumentPath = null)
        {
            // This must match the placeholder names built in the INSERT and UPDATE builders, e.g.
            // field "Due Date" maps to @Due_DateParameter.
            string columnName = fieldName.Replace(" ", "_");
            switch (dataType)
            {
                case DataType.Int:
                    // int.TryParse uses the current culture and the Int32 range. A bigint value
                    // beyond that range, or text such as "1.0", is stored as NULL.
                    command.Parameters.AddWithValue("@" + columnName + "Parameter", int.TryParse(value, out int intValue) ? (object)intValue : DBNull.Value);
                    break;
                case DataType.Decimal:
                    // This first tries the current culture, then swaps "," for "." and "." for
                    // ",". So "12,5" and "12.5" both parse whatever the machine's culture is. If
                    // none of the attempts parse, the value is stored as NULL.
                    if (decimal.TryParse(value, out decimal decimalResult))
                    {
                        command.Parameters.Add(new SqlParameter("@" + columnName + "Parameter", SqlDbType.Decimal) { Value = decimalResult });
                    }
                    else if (decimal.TryParse(value?.Replace(",", "."), out decimalResult))
                    {
                        command.Parameters.Add(new SqlParameter("@" + columnName + "Parameter", SqlDbType.Decimal) { Value = decimalResult });
                    }
                    else if (decimal.TryParse(value?.Replace(".", ","), out decimalResult))
                    {
                        command.Parameters.Add(new SqlParameter("@" + columnName + "Parameter", SqlDbType.Decimal) { Value = decimalResult });
                    }
                    else
                    {
                        command.Parameters.AddWithValue("@" + columnName + "Parameter", DBNull.Value);
                    }
                    break;
                case DataType.Double:
                    // This first parses with the invariant culture, then with "," replaced by ".".
                    // The third attempt swaps "." for "," under the invariant culture, where ","
                    // is a group separator.
                    if (double.TryParse(value, NumberStyles.Float, CultureInfo.InvariantCulture, out double doubleValue))
                    {
                        command.Parameters.Add(new SqlParameter("@" + columnName + "Parameter", SqlDbType.Float) { Value = doubleValue });
                    }
                    else if (double.TryParse(value?.Replace(",", "."), NumberStyles.Float, CultureInfo.InvariantCulture, out doubleValue))
                    {
                        command.Parameters.Add(new SqlParameter("@" + columnName + "Parameter", SqlDbType.Float) { Value = doubleValue });
                    }
                    else if (double.TryParse(value?.Replace(".", ","), NumberStyles.Float, CultureInfo.InvariantCulture, out doubleValue))
                    {
                        command.Parameters.Add(new SqlParameter("@" + columnName + "Parameter", SqlDbType.Float) { Value = doubleValue });
                    }
                    else
                    {
                        command.Parameters.AddWithValue("@" + columnName + "Parameter", DBNull.Value);
                    }
                    break;
                case DataType.Bool:
                    // bool.TryParse accepts "true" and "false" in any letter case, with
                    // surrounding spaces.
                    if (bool.TryParse(value, out bool boolValue))
                    {
                        command.Parameters.Add(new SqlParameter("@" + columnName + "Parameter", SqlDbType.Bit) { Value = boolValue });
                    }
                    else
                    {
                        // Empty or missing text is stored as NULL. Any other text that is not
                        // "true" or "false" is stored as true unless it is exactly "0".
                        command.Parameters.Add(new SqlParameter("@" + columnName + "Parameter", SqlDbType.Bit) { Value = string.IsNullOrEmpty(value) ? (object)DBNull.Value : !value.Equals("0") });
                    }
                    break;
                case DataType.DateTime:
                    // NoCurrentDateDefault gives a time-only text such as "10:30" the date
                    // 0001-01-01, which the clamps below then raise.
                    if (DateTime.TryParse(value, CultureInfo.InvariantCulture, DateTimeStyles.NoCurrentDateDefault, out DateTime dateValue))
                    {
                        // orgAnice treats 1899-12-30 as its empty date, so earlier dates are
                        // raised to that day while keeping the time of day. Other databases are
                        // clamped at 1753-01-01, the lowest value SQL Server's datetime type
                        // accepts; for example, 0001-01-01 10:30 becomes 1753-01-01 10:30.
                        if (_isOrgAniceDatabase && dateValue < new DateTime(1899, 12, 30))
                        {
                            // Rebuilding the value from hour, minute and second drops any
                            // milliseconds.
                            dateValue = new DateTime(1899, 12, 30, dateValue.Hour, dateValue.Minute, dateValue.Second);
                        }
                        else if (dateValue < new DateTime(1753, 1, 1))
                        {
                            dateValue = new DateTime(1753, 1, 1, dateValue.Hour, dateValue.Minute, dateValue.Second);
                        }

                        command.Parameters.Add(new SqlParameter("@" + columnName + "Parameter", SqlDbType.DateTime) { Value = dateValue });
                    }
                    else
                    {
                        command.Parameters.AddWithValue("@" + columnName + "Parameter", DBNull.Value);
                    }
                    break;
                case DataType.TimeSpan:
                    // Times are parsed in the invariant TimeSpan format, for example "08:15:00".
                    if (TimeSpan.TryParse(value, CultureInfo.InvariantCulture, out TimeSpan timeSpan))
                    {
                        command.Parameters.Add(new SqlParameter("@" + columnName + "Parameter", SqlDbType.Time) { Value = timeSpan });
                    }
                    else
                    {
                        command.Parameters.AddWithValue("@" + columnName + "Parameter", DBNull.Value);
                    }
                    break;
                case DataType.Binary:
                    // Task record updates call this method without a connection, so their binary
                    // values take the base64 path even when _isOrgAniceDatabase is set.
                    if (_isOrgAniceDatabase && connection != null)
                    {
                        // In an orgAnice database, a binary or uniqueidentifier column holds a
                        // DocOid. The document itself goes into __Org_Documents, and only its GUID
                        // is bound to the column.
                        command.Parameters.AddWithValue("@" + columnName + "Parameter", await InsertOrgAniceDocumentAsync(connection, value, extension, externalDocumentPath, fileName));
                    }
                    else
                    {
                        byte[] base64EncodedBytes = null;
                        // A base64 string carries 6 bits per character, so its length times 6 must
                        // be a whole number of bytes. For example, 8 characters give 48 bits,
                        // which is 6 bytes and passes. 7 characters give 42 bits and are stored as
                        // NULL instead of making FromBase64String throw.
                        if (value != null && value.Length * 6 % 8 == 0)
                        {
                            base64EncodedBytes = Convert.FromBase64String(value);
                        }

                        command.Parameters.AddWithValue("@" + columnName + "Parameter", (object)base64EncodedBytes ?? DBNull.Value);
                    }
                    break;
                case DataType.BinaryExternal:
                    string filePath = string.Empty;
                    if (string.IsNullOrEmpty(fileName))
                    {
                        fileName = $"{Guid.NewGuid()}";
                    }
                    // This uses the same length test as the Binary case. A value that fails it
                    // leaves filePath empty, so no file is written and the column gets NULL.
                    if (value != null && value.Length * 6 % 8 == 0)
                    {
                        // The column receives the full path of the saved file.
                        filePath = SaveBase64StringToFile(value, externalDocumentPath, fileName);
                    }

                    command.Parameters.AddWithValue("@" + columnName + "Parameter", !string.IsNullOrWhiteSpace(filePath) ? (object)filePath : DBNull.Value);
                    break;
                default:
                    // Bare "\n" line breaks are widened to Environment.NewLine, which is "\r\n" on
                    // Windows, before the text is stored.
                    value = value?.Replace("\n", Environment.NewLine);

                    command.Parameters.AddWithValue("@" + columnName + "Parameter", (object)value ?? DBNull.Value);
                    break;
            }
        }

        /// <summary>
        /// Updates the row of the given table, found by primaryKeyFieldValue, or by the first
        /// item's reference id when the key is null. It then inserts the detail rows that were not
        /// updated, sorts child groups into inserts and updates, and climbs to the master table to
        /// update it with the same results. proceedRelated false limits a call to its own batch.
        /// </summary>
        private async Task UpdateRelatedRecordAsync(SqlConnection connection, List<MappedResult> results, IMapping mapping, string table,
            string primaryKeyFieldValue, List<string> ignoredTables, string resultId, bool proceedRelated = true)
        {
            List<IRelation> relations = mapping.Relations.ToList();

            string foreignKeyField = null;
            // detailTable equals table whenever some relation lists the table as a detail. The key
            // and path then come from the table's own entry, and its ForeignKeyField enables the
            // parent lookup.
            string detailTable = relations.FirstOrDefault(r => r.DetailTable == table)?.DetailTable;

            // External document
            string externalDocumentPath;

            string primaryKeyField;
            if (detailTable != null)
            {
                externalDocumentPath = mapping.Tables.ToList().FirstOrDefault(t => t.Name == detailTable)?.ExternalDocumentPath;
                primaryKeyField = mapping.Tables.ToList().FirstOrDefault(t => t.Name == detailTable)?.PrimaryKeyField;
                foreignKeyField = mapping.Tables.ToList().FirstOrDefault(t => t.Name == detailTable)?.ForeignKeyField;
            }
            else
            {
                // A table that is only a master has no parent, so foreignKeyField stays null. If
                // the table is in no relation at all, primaryKeyField stays null as well.
                string mTable = relations.FirstOrDefault(r => r.MasterTable == table)?.MasterTable;
                externalDocumentPath = mapping.Tables.ToList().FirstOrDefault(t => t.Name == mTable)?.ExternalDocumentPath;
                primaryKeyField = mapping.Tables.ToList().FirstOrDefault(t => t.Name == mTable)?.PrimaryKeyField;
            }

            foreach (MappedResult result in results)
            {
                // Only items flagged with both UseForUpdate and UseForTasks are written in place.
                List<MappedItem> mappedTableItems = result.MappedItems.Where(m => m.Table == table && m.UseForUpdate && m.UseForTasks).ToList();
                string query = string.Empty;
                List<MappedItem> itemsToAdd = new List<MappedItem>();
                // This table's TaskIdField is the column that is matched by reference id when no
                // key is given.
                string referenceIdField = mapping.Tables.FirstOrDefault(t => t.Name == table)?.TaskIdField;
                // This throws when result has no items. The reference id of the first item is used
                // for the keyless WHERE.
                Guid referenceIdFieldValue = result.MappedItems.FirstOrDefault().ReferenceId;

                // With no updatable items, the SET part is skipped, and the batch holds only the
                // foreign-key SELECT or nothing at all.
                if (mappedTableItems.Count != 0)
                {
                    // Updated tables are recorded so the insert pass that follows skips them.
                    ignoredTables.Add(table);

                    _mainViewModel?.AddLogInfo("Updating record in table: " + table);
                    query = $"UPDATE [{table}] SET ";
                    foreach (MappedItem item in mappedTableItems)
                    {
                        if (string.IsNullOrEmpty(item.SourceName))
                        {
                            if (item.Value?.ToUpper() == "GETDATE")
                            {
                                query += $"[{item.Field}] = GETDATE(), ";
                                continue;
                            }
                        }
                        if (string.IsNullOrEmpty(item.SourceName))
                        {
                            if (item.Value?.ToUpper() == "USERNAME")
                            {
                                query += $"[{item.Field}] = SUSER_SNAME(), ";
                                continue;
                            }
                        }
                        if (string.IsNullOrEmpty(item.SourceName))
                        {
                            if (item.Value?.ToUpper() == "NEWID")
                            {
                                query += $"[{item.Field}] = NEWID(), ";
                                continue;
                            }
                        }

                        query += $"[{item.Field}] = @{item.Field.Replace(" ", "_")}Parameter, ";
                        itemsToAdd.Add(item);
                    }
                    // Removes the final ", ". Example: items Name and Due Date give UPDATE [Task]
                    // SET [Name] = @NameParameter, [Due Date] = @Due_DateParameter WHERE [Id] =
                    // @primaryKeyFieldValueParameter.
                    query = query.Substring(0, query.Length - 2);
                    if (primaryKeyFieldValue != null)
                    {
                        query += $" WHERE [{primaryKeyField}] = @primaryKeyFieldValueParameter";
                    }
                    else
                    {
                        query += $" WHERE [{referenceIdField}] = @referenceIdFieldValueParameter";
                    }
                }

                // When the table has a parent, the same batch returns its foreign key value, which
                // is used next to update the parent row.
                if (!string.IsNullOrEmpty(foreignKeyField) && primaryKeyFieldValue != null)
                {
                    // Appending the SELECT to the same batch makes ExecuteScalar return the parent
                    // key after the update. With no SET items, the batch is only this SELECT, and
                    // the counter below still goes up.
                    query += $" SELECT [{foreignKeyField}] FROM [{table}] WHERE [{primaryKeyField}] = @primaryKeyFieldValueParameter";
                }

                string foreignKeyFieldValue = null;
                if (!string.IsNullOrEmpty(query))
                {
                    using (SqlCommand command = new SqlCommand(query, connection))
                    {
                        await InsertValuesToSqlQueryAsync(command, itemsToAdd, connection, resultId, externalDocumentPath);
                        // Exactly one of the two WHERE parameters is bound, matching the branch
                        // that built the WHERE clause.
                        if (primaryKeyFieldValue != null)
                        {
                            command.Parameters.AddWithValue("@primaryKeyFieldValueParameter", primaryKeyFieldValue);
                        }
                        else
                        {
                            command.Parameters.AddWithValue("@referenceIdFieldValueParameter", referenceIdFieldValue);
                        }
                        WriteDebugLog(query, command.Parameters);

                        try
                        {
                            if (!string.IsNullOrEmpty(foreignKeyField) && primaryKeyFieldValue != null)
                            {
                                // This throws if the row is missing, because ExecuteScalar then
                                // returns null.
                                foreignKeyFieldValue = command.ExecuteScalar().ToString();
                            }
                            else
                            {
                                await command.ExecuteNonQueryAsync();
                            }

                            if (primaryKeyFieldValue != null)
                            {
                                _mainViewModel?.AddLogInfo($"Record updated in table: {table}. {primaryKeyField}:{primaryKeyFieldValue}");
                            }
                            else
                            {
                                _mainViewModel?.AddLogInfo($"Record updated in table: {table}. {referenceIdField}:{referenceIdFieldValue}");
                            }
                            _updatedRecords++;
                        }
                        catch (Exception e)
                        {
                            _mainViewModel?.AddLogInfo($"Record was NOT UPDATED in table '{table}'! {primaryKeyField}:{primaryKeyFieldValue}", LogLevelEnum.Error);
                            _mainViewModel?.AddLogInfo($"Exception: {e.Message}", LogLevelEnum.Info);
                            // The rethrow ends the whole update; UpdateRecordAsync's catch logs it
                            // and zeroes the counts.
                            throw;
                        }
                    }
                }

                // Nested calls pass proceedRelated false, so sorting the repeat groups and
                // climbing to the master happen only for the top-level table.
                if (proceedRelated)
                {
                    // Inserts rows into this table's detail tables that were not updated above,
                    // using this row's key as their foreign key value.
                    await InsertRelatedRecordAsync(connection, new List<MappedResult>
                    {
                        new MappedResult(result.MappedItems, result.MappedResults)
                    }, mapping, table, primaryKeyFieldValue, resultId, false, ignoredTables);

                    List<MappedResult> mappedResultsForInsert = new List<MappedResult>();
                    List<MappedResult> mappedResultsForUpdate = new List<MappedResult>();

                    List<string> tablesForInsert = new List<string>();
                    List<string> tablesForUpdate = new List<string>();

                    // Sorts the child result groups. tablesForInsert collects master tables,
                    // because InsertRelatedRecordAsync inserts into the details of the name it
                    // receives, while tablesForUpdate collects the tables themselves.
                    GetMappedResultsForInsertAndUpdate(connection, result.MappedResults, mapping, mappedResultsForInsert, mappedResultsForUpdate, tablesForInsert, tablesForUpdate);

                    if (mappedResultsForInsert.Count > 0)
                    {
                        foreach (string tableInsert in tablesForInsert)
                        {
                            // Repeat groups under this table use its key, while others use the
                            // parent key read above.
                            string tablePkFieldValue = tableInsert == table ? primaryKeyFieldValue : foreignKeyFieldValue;
                            // Each insert table receives the whole mappedResultsForInsert list;
                            // InsertRelatedRecordAsync then picks each group's items by table.
                            await InsertRelatedRecordAsync(connection, mappedResultsForInsert, mapping, tableInsert, tablePkFieldValue, resultId, false, ignoredTables);
                        }
                    }

                    if (mappedResultsForUpdate.Count > 0)
                    {
                        foreach (string tableUpdate in tablesForUpdate)
                        {
                            // A null key makes the nested call match rows by reference id.
                            await UpdateRelatedRecordAsync(connection, mappedResultsForUpdate, mapping, tableUpdate, null, ignoredTables, resultId, false);
                        }
                    }

                    // Despite its name this holds the master table. Walking up updates the parent
                    // record with the same results.
                    string detailTableName = relations.FirstOrDefault(r => r.DetailTable == table)?.MasterTable;
                    if (detailTableName != null && !string.IsNullOrEmpty(foreignKeyField))
                    {
                        // The parent row is updated with the key value read by the SELECT above.
                        await UpdateRelatedRecordAsync(connection, results, mapping, detailTableName, foreignKeyFieldValue, ignoredTables, resultId, false);
                    }

                    foreignKeyFieldValue = null;
                }
            }
        }

        /// <summary>
        /// Splits child result groups into those to insert and those to update, filling the four
        /// lists passed in. Each candidate for update is checked against the database on the shared
        /// connection. A group whose check fails or throws is inserted.
        /// </summary>
        private void GetMappedResultsForInsertAndUpdate(SqlConnection connection, List<MappedResult> mappedResults, IMapping mapping,
            List<MappedResult> mappedResultsForInsert, List<MappedResult> mappedResultsForUpdate, List<string> tablesForInsert, List<string> tablesForUpdate)
        {
            _mainViewModel?.AddLogInfo("Check if repeat values should be inserted or updated:", LogLevelEnum.Debug, true);
            _mainViewModel?.AddLogInfo("-----------------------------------------------------------", LogLevelEnum.Debug);

            List<IRelation> relations = mapping.Relations.ToList();

            foreach (MappedResult mappedResult in mappedResults)
            {
                // A group counts as an update only when all non-empty reference ids agree, the
                // table has a TaskIdField, and exactly one row carries that id. Anything else is
                // inserted.
                Guid? referenceId = mappedResult.MappedItems.FirstOrDefault(m => m.ReferenceId != Guid.Empty)?.ReferenceId;
                // The first item's table stands for the whole group. Its master table is where
                // InsertRelatedRecordAsync must start in order to reach this table.
                string table = mappedResult.MappedItems.FirstOrDefault()?.Table;
                string masterTable = relations.FirstOrDefault(r => r.DetailTable == table)?.MasterTable;
                string keyField = mapping.Tables.FirstOrDefault(t => t.Name == (table ?? string.Empty))?.TaskIdField;
                string valueString = string.Empty;

                // The value text is built only at Debug level; at other levels valueString stays
                // empty.
                if (_mainViewModel?.LogLevel == LogLevelEnum.Debug)
                {
                    valueString = mappedResult.MappedItems.Aggregate(string.Empty, (current, item) => current + (item.Value + "; "));

                    if (!string.IsNullOrWhiteSpace(table))
                    {
                        _mainViewModel?.AddLogInfo("Table: " + table, LogLevelEnum.Debug, false, true);
                    }
                }

                // Null means that every item's ReferenceId is Guid.Empty.
                if (referenceId == null)
                {
                    _mainViewModel?.AddLogInfo("ReferenceId is not set, the following values will be INSERTED:", LogLevelEnum.Debug);
                    _mainViewModel?.AddLogInfo(valueString ?? "", LogLevelEnum.Debug, false, true);

                    mappedResultsForInsert.Add(mappedResult);

                    if (!tablesForInsert.Contains(masterTable))
                    {
                        tablesForInsert.Add(masterTable);
                    }
                }
                else
                {
                    bool isSameId = true;
                    // Example: items with ids G, G and empty pass this check; items with G and H
                    // fail it, and the group is inserted.
                    foreach (MappedItem item in mappedResult.MappedItems.Where(m => m.ReferenceId != Guid.Empty))
                    {
                        if (item.ReferenceId.CompareTo(referenceId) != 0)
                        {
                            _mainViewModel?.AddLogInfo("One or more ReferenceIds are not the same, the following values will be INSERTED:", LogLevelEnum.Debug);
                            _mainViewModel?.AddLogInfo(valueString ?? "", LogLevelEnum.Debug, false, true);

                            isSameId = false;
                            break;
                        }
                    }

                    // These two branches only log; the decision itself is made in the condition
                    // below.
                    if (string.IsNullOrWhiteSpace(table) && _mainViewModel?.LogLevel == LogLevelEnum.Debug)
                    {
                        _mainViewModel?.AddLogInfo("Table is not set, the following values will be INSERTED:", LogLevelEnum.Debug);
                        _mainViewModel?.AddLogInfo(valueString ?? "", LogLevelEnum.Debug, false, true);
                    }
                    else if (string.IsNullOrWhiteSpace(keyField) && _mainViewModel?.LogLevel == LogLevelEnum.Debug)
                    {
                        _mainViewModel?.AddLogInfo("Column for ReferenceId is not set, the following values will be INSERTED:", LogLevelEnum.Debug);
                        _mainViewModel?.AddLogInfo(valueString ?? "", LogLevelEnum.Debug, false, true);
                    }

                    if (!isSameId || string.IsNullOrWhiteSpace(table) || string.IsNullOrWhiteSpace(keyField))
                    {
                        mappedResultsForInsert.Add(mappedResult);

                        if (!tablesForInsert.Contains(masterTable))
                        {
                            tablesForInsert.Add(masterTable);
                        }
                    }
                    else
                    {
                        try
                        {
                            // referenceId is a Guid, so the inlined text is always a GUID literal.
                            string checkQuery = $"SELECT COUNT([{keyField}]) FROM [{table}] WHERE [{keyField}] = '{referenceId}'";
                            _mainViewModel?.AddLogInfo(
                                $"Check if record with ReferenceId '{referenceId}' exists in table '{table}' column '{keyField}':",
                                LogLevelEnum.Debug);
                            _mainViewModel?.AddLogInfo(checkQuery ?? "", LogLevelEnum.Debug, false, true);
                            // The count query runs synchronously on the shared write connection.
                            using (SqlCommand command = new SqlCommand(checkQuery, connection))
                            {
                                // COUNT returns int; a count of 0 or of 2 or more leads to an
                                // insert.
                                if ((int)command.ExecuteScalar() == 1)
                                {
                                    _mainViewModel?.AddLogInfo("Record with ReferenceId found, the following values will be UPDATED:", LogLevelEnum.Debug);
                                    _mainViewModel?.AddLogInfo(valueString ?? "", LogLevelEnum.Debug, false, true);

                                    mappedResultsForUpdate.Add(mappedResult);

                                    if (!tablesForUpdate.Contains(table))
                                    {
                                        tablesForUpdate.Add(table);
                                    }
                                }
                                else
                                {
                                    _mainViewModel?.AddLogInfo("Record with ReferenceId NOT FOUND, the following values will be INSERTED:", LogLevelEnum.Debug);
                                    _mainViewModel?.AddLogInfo(valueString ?? "", LogLevelEnum.Debug, false, true);

                                    mappedResultsForInsert.Add(mappedResult);

                                    if (!tablesForInsert.Contains(masterTable))
                                    {
                                        tablesForInsert.Add(masterTable);
                                    }
                                }
                            }
                        }
                        catch (Exception e)
                        {
                            _mainViewModel?.AddLogInfo($"Exception at checking if record with reference id '{referenceId}' exists in '{table}.{keyField}'. The record will be inserted to the table", LogLevelEnum.Warning);
                            _mainViewModel?.AddLogInfo($"Exception: {e.Message}", LogLevelEnum.Warning);

                            mappedResultsForInsert.Add(mappedResult);

                            if (!tablesForInsert.Contains(masterTable))
                            {
                                tablesForInsert.Add(masterTable);
                            }
                        }
                    }
                }
            }

            _mainViewModel?.AddLogInfo("-----------------------------------------------------------", LogLevelEnum.Debug);
        }

        /// <summary>
        /// Writes the configured task values into one task row, found by primary key, on the
        /// caller's connection. Every task updated in a call receives the same values from
        /// _taskProperties.
        /// </summary>
        private async Task UpdateTaskRecordAsync(SqlConnection connection, IMapping mapping, string primaryKeyFieldValue)
        {
            try
            {
                string primaryKeyField = mapping.Tables.FirstOrDefault(t => t.Name == mapping.TaskMapping.Table)
                    ?.PrimaryKeyField;

                // Only task properties with a Field and a non-null Value are written. "GETDATE",
                // "USERNAME" and "NEWID" become SQL functions instead of values.
                var mappedTaskItems = _taskProperties.Where(p => !string.IsNullOrEmpty(p.Field) && p.Value != null).ToList();
                // With no writable task properties, the method returns without logging, before the
                // check for an empty key.
                if (mappedTaskItems.Count > 0)
                {
                    _mainViewModel?.AddLogInfo("Updating task record in database...");
                    if (string.IsNullOrEmpty(primaryKeyFieldValue))
                    {
                        _mainViewModel?.AddLogInfo("Cannot update task record: primary key field value is empty!", LogLevelEnum.Error);
                        return;
                    }
                    string sqlQuery = $"UPDATE [{mapping.TaskMapping.Table}] SET ";
                    var taskServerItems = new List<TaskProperty>();
                    foreach (TaskProperty item in mappedTaskItems)
                    {
                        // Example: Status="Done" and Closed="getdate" give SET [Status] =
                        // @StatusParameter, [Closed] = GETDATE().
                        switch (item.Value?.ToUpper())
                        {
                            case "GETDATE":
                                sqlQuery += $"[{item.Field}] = GETDATE(), ";
                                break;
                            case "USERNAME":
                                sqlQuery += $"[{item.Field}] = SUSER_SNAME(), ";
                                break;
                            case "NEWID":
                                sqlQuery += $"[{item.Field}] = NEWID(), ";
                                break;
                            default:
                                sqlQuery += $"[{item.Field}] = @{item.Field.Replace(" ", "_")}Parameter, ";
                                taskServerItems.Add(item);
                                break;
                        }
                    }
                    sqlQuery = sqlQuery.Substring(0, sqlQuery.Length - 2);
                    sqlQuery += $" WHERE [{primaryKeyField}] = @primaryKeyFieldValueParameter";

                    using (SqlCommand command = new SqlCommand(sqlQuery, connection))
                    {
                        foreach (TaskProperty item in taskServerItems)
                        {
                            // Types come from the task table's cached columns, which
                            // UpdateRecordAsync loads through taskMapping.
                            await AddSqlParameterToCommandAsync(command, GetDataType(mapping.TaskMapping.Table, item.Field), item.Field, item.Value);
                        }

                        command.Parameters.AddWithValue("@primaryKeyFieldValueParameter", primaryKeyFieldValue);
                        WriteDebugLog(sqlQuery, command.Parameters);

                        // This runs on the caller's open connection without a transaction. Errors
                        // are only logged, so the caller's loop continues.
                        int rows = await command.ExecuteNonQueryAsync();
                        if (rows > 0)
                        {
                            _mainViewModel?.AddLogInfo("Task record was updated.");
                        }
                        else
                        {
                            _mainViewModel?.AddLogInfo("Task record was NOT updated!", LogLevelEnum.Error);
                        }
                    }
                }
            }
            catch (Exception e)
            {
                _mainViewModel?.AddLogInfo(e.Message, LogLevelEnum.Error);
            }
        }

        /// <summary>
        /// Inserts one document row and returns its new DocOid, which the caller binds into the
        /// record's column. The content is either written to a file under externalDocumentPath,
        /// with that path stored in DocLink, or decoded into DocData, with the file name stored in
        /// DocLink.
        /// </summary>
        private async Task<Guid> InsertOrgAniceDocumentAsync(SqlConnection connection, string base64Value, string extension,
            string externalDocumentPath = null, string fileName = null)
        {
            Guid docOid = Guid.NewGuid();
            byte[] insBytes = null;
            string insPath = null;
            // DocType 3 marks data stored in DocData and 1 marks a file path in DocLink.
            // GetOrgAniceDocumentAsBase64StringAsync reads type 1 back from disk and type 3 from DocData.
            byte insDocType = 3;

            // AddSqlParameterToCommandAsync passes a non-empty name built as name plus "." plus
            // format. An empty name would fall back to a new GUID plus the extension.
            if (string.IsNullOrEmpty(fileName))
            {
                fileName = $"{Guid.NewGuid()}.{extension}";
            }

            if (!string.IsNullOrEmpty(externalDocumentPath))
            {
                // SaveBase64StringToFile rethrows on failure, so an undecodable value or an
                // unwritable folder fails the whole insert.
                insPath = SaveBase64StringToFile(base64Value, externalDocumentPath, fileName);
                insDocType = 1;
            }
            else
            {
                // Only a well-formed base64 length is decoded into DocData. Otherwise DocData and
                // DocLink both stay NULL, but a document row is still inserted and its DocOid is
                // returned.
                if (base64Value != null && base64Value.Length * 6 % 8 == 0)
                {
                    insBytes = Convert.FromBase64String(base64Value);
                    // DocLink then holds the bare file name.
                    // GetOrgAniceDocumentAsBase64StringAsync returns it as the key, and
                    // ReadTaskValuesAsync splits that key into name and extension.
                    insPath = fileName;
                }
            }

            string query;
            // The two statements differ only in the DocExtension column and its parameter, chosen
            // by the constructor's schema probe.
            if (_hasDocExtensionColumn)
            {
                query =
                    "INSERT INTO __Org_Documents (DocOid, DocData, DocLink, DocExtension, DocType, DocSessionOid, DocCreationTime, DocModificationTime, DocUserClsID, DocOwner, DocReadPermission, DocWritePermission) " +
                    "Values (@DocOidParameter, @DocDataParameter, @DocLinkParameter, @DocExtensionParameter, @DocTypeParameter, '00000000-0000-0000-0000-000000000000', GETDATE(), GETDATE(), " +
                    "'00000000-0000-0000-0000-000000000000', '00000000-0000-0000-0000-000000000000', '00000000-0000-0000-0000-000000000000', '00000000-0000-0000-0000-000000000000')";
            }
            else
            {
                query =
                    "INSERT INTO __Org_Documents (DocOid, DocData, DocLink, DocType, DocSessionOid, DocCreationTime, DocModificationTime, DocUserClsID, DocOwner, DocReadPermission, DocWritePermission) " +
                    "Values (@DocOidParameter, @DocDataParameter, @DocLinkParameter, @DocTypeParameter, '00000000-0000-0000-0000-000000000000', GETDATE(), GETDATE(), " +
                    "'00000000-0000-0000-0000-000000000000', '00000000-0000-0000-0000-000000000000', '00000000-0000-0000-0000-000000000000', '00000000-0000-0000-0000-000000000000')";
            }

            // The command runs on the caller's connection, which must already be open, and no
            // transaction is created here.
            SqlCommand cmd = connection.CreateCommand();
            cmd.CommandText = query;

            cmd.Parameters.AddWithValue("@DocOidParameter", docOid);

            // If we save the data to binary field
            cmd.Parameters.Add("@DocDataParameter", SqlDbType.VarBinary).Value = insBytes ?? (object)DBNull.Value;

            cmd.Parameters.AddWithValue("@DocLinkParameter", insPath ?? (object)DBNull.Value);
            if (_hasDocExtensionColumn)
            {
                cmd.Parameters.AddWithValue("@DocExtensionParameter", extension ?? (object)DBNull.Value);
            }
            cmd.Parameters.AddWithValue("@DocTypeParameter", insDocType);

            WriteDebugLog(query, cmd.Parameters);

            _mainViewModel?.AddLogInfo("Inserting orgAnice Document...");
            // A failed insert is only logged. The DocOid is returned either way and ends up in the
            // record.
            if (await cmd.ExecuteNonQueryAsync() > 0)
            {
                _mainViewModel?.AddLogInfo("orgAnice Document was inserted.");
            }
            else
            {
                _mainViewModel?.AddLogInfo("orgAnice Document was not inserted!", LogLevelEnum.Error);
            }

            return docOid;
        }

        /// <summary>
        /// Loads a document by DocOid and returns the pair (link, base64 content). Type 1 reads the
        /// file named by DocLink, and type 3 uses DocData. No row, another type, a missing file or
        /// empty data leave both strings empty; with several rows, the last usable one wins.
        /// </summary>
        private async Task<KeyValuePair<string, string>> GetOrgAniceDocumentAsBase64StringAsync(Guid guid)
        {
            // The Guid is inlined in its standard hyphenated text form, so the statement needs no
            // parameter.
            string query = "SELECT DocData, DocLink, DocType FROM __Org_Documents WHERE DocOid = '" + guid + "'";
            var fileBase64String = new KeyValuePair<string, string>(string.Empty, string.Empty);

            using (SqlConnection connection = GetConnection())
            {
                if (connection == null)
                {
                    throw new Exception("Sql connection string is null or empty");
                }

                using (SqlCommand command = new SqlCommand(query, connection))
                {
                    WriteDebugLog(query, command.Parameters);

                    connection.Open();
                    using (SqlDataReader reader = await command.ExecuteReaderAsync(CommandBehavior.SequentialAccess))
                    {
                        while (await reader.ReadAsync())
                        {
                            // With SequentialAccess, columns must be read in order, so DocData is
                            // read before DocLink and DocType.
                            byte[] data = reader[0] as byte[];

                            string link = reader.GetValue(1).ToString();
                            // GetByte does not convert, so DocType must be a tinyint column; a
                            // wider integer type makes it throw.
                            byte docType = reader.GetByte(2);
                            // Get file from disk
                            if (docType == 1 && !string.IsNullOrEmpty(link) && File.Exists(link))
                            {
                                string tempBase64 = Convert.ToBase64String(File.ReadAllBytes(link));
                                fileBase64String = new KeyValuePair<string, string>(link, tempBase64);
                            }
                            else if (docType == 3 && data != null && data.Length > 0)
                            {
                                fileBase64String = new KeyValuePair<string, string>(link, Convert.ToBase64String(data));
                            }
                        }
                    }
                }
            }
            return fileBase64String;
        }

        /// <summary>
        /// Probes the schema once, from the constructor, and throws when no connection can be made.
        /// </summary>
        private bool HasDocExtensionColumn()
        {
            bool result = false;

            using (SqlConnection connection = GetConnection())
            {
                if (connection == null)
                {
                    throw new Exception("Sql connection string is null or empty");
                }
                connection.Open();

                var command = connection.CreateCommand();
                // COL_LENGTH is NULL when the column is missing, so the INSERT into
                // __Org_Documents adds DocExtension only on schemas that have it.
                command.CommandText = "IF COL_LENGTH('__Org_Documents', 'DocExtension') IS NULL SELECT 0 ELSE SELECT 1 ";
                // Both branches select an int literal, so the cast to int is valid.
                if ((int)command.ExecuteScalar() == 1)
                {
                    result = true;
                }
            }

            return result;
        }

        private bool IsOrgAniceDatabase()
        {
            bool result = false;

            using (SqlConnection connection = GetConnection())
            {
                if (connection == null)
                {
                    throw new Exception("Sql connection string is null or empty");
                }
                connection.Open();

                var command = connection.CreateCommand();
                // OBJECT_ID with type 'U' is non-null only for a user table named __Org_Documents.
                // That table's presence is the sole test for an orgAnice database.
                command.CommandText = "IF OBJECT_ID('__Org_Documents', 'U') IS NULL SELECT 0 ELSE SELECT 1 ";
                if ((int)command.ExecuteScalar() == 1)
                {
                    result = true;
                }
            }

            return result;
        }

        /// <summary>
        /// Saves base64 string to file and returns physical path
        /// </summary>
        /// <param name="base64String">input base64 string to saved as physical file</param>
        /// <param name="externalDocumentPath">path</param>
        /// <param name="fileName">name of file</param>
        /// <returns>returns saved file path</returns>
        private string SaveBase64StringToFile(string base64String, string externalDocumentPath, string fileName)
        {
            // Holds the target path for the failure log once it is known; it stays empty if the
            // error happens earlier.
            string result = string.Empty;
            try
            {
                _mainViewModel?.AddLogInfo("Saving external document...");

                // Invalid characters are dropped; the directory is created if it is missing.
                // Errors are logged and rethrown.
                fileName = string.Join("", fileName.Split(Path.GetInvalidFileNameChars()));
                // CreateDirectory also creates any missing parent folders, and does nothing when
                // the folder already exists.
                Directory.CreateDirectory(externalDocumentPath);

                // The name is made unique only within externalDocumentPath, before the full path
                // is combined.
                fileName = GetUniqueFileName(externalDocumentPath, fileName);

                result = Path.Combine(externalDocumentPath, fileName);

                // Decoding happens here, so malformed base64 throws into the catch below after the
                // folder has already been created.
                File.WriteAllBytes(result, Convert.FromBase64String(base64String));

                _mainViewModel?.AddLogInfo("External document was saved: " + result);
                return result;
            }
            catch (Exception e)
            {
                _mainViewModel?.AddLogInfo("Could not save external document! " + result, LogLevelEnum.Error);
                _mainViewModel?.AddLogInfo(e.Message, LogLevelEnum.Error);
                throw;
            }
        }

        private string GetUniqueFileName(string path, string fileName)
        {
            string tempFileName = fileName;
            int fileNameIndex = 0;
            // The extension keeps its leading dot, so "scan.pdf" splits into "scan" and ".pdf".
            string fileNameWithoutExtension = Path.GetFileNameWithoutExtension(fileName) ?? "";
            string fileNameExtension = Path.GetExtension(fileName) ?? "";

            while (File.Exists(Path.Combine(path, tempFileName)))
            {
                fileNameIndex++;
                // Appends " (n)" before the extension until the name is free, e.g. "scan.pdf"
                // becomes "scan (1).pdf", then "scan (2).pdf". The check and the later write are
                // separate steps, so two writers can still pick the same name.
                tempFileName = $"{fileNameWithoutExtension} ({fileNameIndex}){fileNameExtension}";
            }

            return tempFileName;
        }

        /// <summary>
        /// Returns an unopened connection, or null when no string is set or creating the connection
        /// fails. Each caller opens the connection itself.
        /// </summary>
        private SqlConnection GetConnection()
        {
            if (string.IsNullOrEmpty(_sqlConnectionString))
            {
                _mainViewModel?.AddLogInfo("Connection string was not set in mapping configuration!", LogLevelEnum.Warning);
                return null;
            }
            try
            {
                // A value containing "data source=" is used as a plain connection string. Anything
                // else is passed through EncryptionHelper.Decrypt. If that fails, the method
                // returns null, and callers log or throw for null.
                return _sqlConnectionString.ToLower().Contains("data source=") ? new SqlConnection(_sqlConnectionString) :
                 new SqlConnection(EncryptionHelper.Decrypt(_sqlConnectionString));
            }
            catch (Exception e)
            {
                _mainViewModel?.AddLogInfo("Cannot create sql connection:", LogLevelEnum.Error);
                _mainViewModel?.AddLogInfo(e.Message, LogLevelEnum.Error);
                return null;
            }
        }

        /// <summary>
        /// Loads column names and types for the mapping's tables into the shared cache, querying
        /// only the tables that are not cached yet. The cache key is the mapping's own connection
        /// string, while the queries run through this provider's connection.
        /// </summary>
        private async Task GetSqlColumnTypesAsync(IMapping mapping)
        {
            Database database = _databases.FirstOrDefault(d => d.ConnectionString == mapping.Database.ConnectionString);

            // Type loading is skipped only when every table in the mapping is already cached.
            // Otherwise just the missing tables are queried.
            if (database != null && mapping.Tables.All(mt => database.Tables.Exists(t => t.Name == mt.Name)))
            {
                return;
            }

            bool isNewDatabase = false;

            // A new Database entry takes this provider's _isOrgAniceDatabase flag, which
            // GetDataType later reads for uniqueidentifier columns.
            if (database == null)
            {
                database = new Database(mapping.Database.ConnectionString)
                {
                    IsOrgAniceDatabase = _isOrgAniceDatabase
                };
                isNewDatabase = true;
            }

            using (SqlConnection connection = GetConnection())
            {
                foreach (ITable mappingTable in mapping.Tables)
                {
                    if (database.Tables.Exists(t => t.Name == mappingTable.Name)) continue;

                    Table table = new Table { Name = mappingTable.Name };
                    // The table name is bound as a parameter. ORDINAL_POSITION and IS_NULLABLE are
                    // selected but never read.
                    string query = "SELECT ORDINAL_POSITION, COLUMN_NAME, DATA_TYPE, CHARACTER_MAXIMUM_LENGTH, " +
                                   "IS_NULLABLE FROM INFORMATION_SCHEMA.COLUMNS WHERE TABLE_NAME = @tableNameParameter";

                    using (SqlCommand command = new SqlCommand(query, connection))
                    {
                        command.Parameters.AddWithValue("@tableNameParameter", (object)table.Name ?? DBNull.Value);
                        // The connection is opened and closed once per table. The Close call below
                        // is required, because Open throws on a connection that is already open.
                        connection.Open();
                        using (SqlDataReader reader = await command.ExecuteReaderAsync(CommandBehavior.SequentialAccess))
                        {
                            while (await reader.ReadAsync())
                            {
                                table.Columns.Add(new Column
                                {
                                    Name = reader.GetValue(1).ToString(),
                                    DataType = reader.GetValue(2).ToString(),
                                    CharMaxLen = reader.GetValue(3).ToString()
                                });
                            }
                        }
                        connection.Close();
                    }
                    // A table is cached even when the query found no columns, so it is not queried
                    // again and its fields fall back to the default type.
                    database.Tables.Add(table);
                }
            }

            if (isNewDatabase)
            {
                // Because the new database is added only after the loop, a failure part-way
                // through leaves it out of the cache.
                _databases.Add(database);
            }
        }

        /// <summary>
        /// Overload that looks up the type by the item's table and field.
        /// </summary>
        private DataType GetDataType(MappedItem mapItem, bool isExternalDocument = false)
        {
            return GetDataType(mapItem.Table, mapItem.Field, isExternalDocument);
        }

        /// <summary>
        /// Maps a cached SQL type name to the conversion used by AddSqlParameterToCommandAsync. An
        /// unknown database, table or column gives Default, which binds the value as text.
        /// </summary>
        private DataType GetDataType(string table, string field, bool isExternalDocument = false)
        {
            // The column cache is looked up by this provider's own connection string.
            // GetSqlColumnTypesAsync stores entries by mapping.Database.ConnectionString, so the
            // two strings must be identical or every type falls back to Default.
            Database database = _databases.FirstOrDefault(d => d.ConnectionString == _sqlConnectionString);
            Column column = database?.Tables.FirstOrDefault(t => t.Name == table)?.Columns.FirstOrDefault(c => c.Name == field);

            if (column == null)
            {
                _mainViewModel?.AddLogInfo("Warning: Database, Table or Column was not found! DateType is set to default.", LogLevelEnum.Warning);
                return DataType.Default;
            }

            // Type names are compared in lower case. Types not listed here, such as nvarchar,
            // char, xml or datetimeoffset, fall through to default.
            switch (column.DataType.ToLower())
            {
                case "int":
                case "bigint":
                case "smallint":
                    return DataType.Int;
                case "decimal":
                case "numeric":
                case "money":
                case "smallmoney":
                    return DataType.Decimal;
                case "float":
                case "real":
                    return DataType.Double;
                case "bit":
                    return DataType.Bool;
                case "datetime":
                case "date":
                case "datetime2":
                    return DataType.DateTime;
                case "time":
                    return DataType.TimeSpan;
                case "binary":
                case "varbinary":
                    return DataType.Binary;
                // A uniqueidentifier column is treated as a document reference only in an orgAnice
                // database. Elsewhere it is passed through as text.
                case "uniqueidentifier":
                    if (database.IsOrgAniceDatabase)
                    {
                        return DataType.Binary;
                    }
                    else
                    {
                        return DataType.Default;
                    }
                default:
                    // For unknown types such as nvarchar, a table with an ExternalDocumentPath and
                    // an item with a FileFormat means the column stores a file path. The value is
                    // then written to disk instead of being stored directly.
                    return isExternalDocument ? DataType.BinaryExternal : DataType.Default;
            }
        }

        /// <summary>
        /// Conversion kinds chosen by GetDataType: Default binds text, and BinaryExternal saves a
        /// file and binds its path.
        /// </summary>
        private enum DataType { Default, Int, Decimal, Double, Bool, DateTime, TimeSpan, Binary, BinaryExternal }

        /// <summary>
        /// Writes the SQL text and then one line per parameter in binding order, framed by
        /// separator lines.
        /// </summary>
        private void WriteDebugLog(string query, SqlParameterCollection parameters)
        {
            // Queries and parameter values are logged only at Debug level, including base64
            // content.
            if (_mainViewModel?.LogLevel != LogLevelEnum.Debug) return;

            _mainViewModel?.AddLogInfo("---------------------------------------", LogLevelEnum.Debug, true);
            _mainViewModel?.AddLogInfo("SQL query: " + query, LogLevelEnum.Debug);

            foreach (SqlParameter parameter in parameters)
            {
                _mainViewModel?.AddLogInfo($"SQL parameter name: {parameter.ParameterName}, value: {parameter.Value}", LogLevelEnum.Debug);
            }
            _mainViewModel?.AddLogInfo("---------------------------------------", LogLevelEnum.Debug, false, true);
        }
    }
}
