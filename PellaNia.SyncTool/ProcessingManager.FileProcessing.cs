/*
 * Turns database rows into tasks, and writes result files into databases inside transactions.
 * ProcessTasksInFileAsync works through each task mapping in two passes. The first pass looks
 * again at rows that already became tasks, hashes their properties and data entries with SHA-256,
 * and rebuilds the task when either hash differs from the stored one. The second pass builds tasks
 * for new rows and records each new reference id and both hashes through MarkCreatedTaskAsync.
 * ProcessResultsInFileAsync reads one result file, picks the matching result mappings, and on
 * success archives the file and leaves a marker file. Both methods update the shared _summary
 * counters and log through _mainViewModel.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Resources;
using System.Runtime.InteropServices;
using System.Security.Cryptography;
using System.Threading.Tasks;
using System.Transactions;
using PellaNia.SyncTool.CustomResources;
using PellaNia.SyncTool.MappingObjects;
using DalnoFen.Interfaces;
using DalnoFen.Interfaces.Pris;
using DalnoFen.Interfaces.Results;
using DalnoFen.Models;
using DalnoFen.Models.Pris;
using DalnoFen.Portal;
using DalnoFen.Models.Tasks;
using DalnoFen.Types;
using DalnoFen.Models.Result;

namespace PellaNia.SyncTool
{
    public partial class ProcessingManager
    {

        #region Private Methods

        /// <summary>
        /// Returns every task built for all Task mappings in this run, whether rebuilt or new. The
        /// list is empty when no mapping has MappingType Task.
        /// </summary>
        private async Task<List<DalnoFen.Models.Tasks.Task>> ProcessTasksInFileAsync(IList<Mapping> mappings)
        {
            var createdTasks = new List<DalnoFen.Models.Tasks.Task>();

            // Returning here skips the start and finish log lines when there are no task mappings.
            if (mappings.All(m => m.MappingType != MappingTypes.Task))
            {
                return createdTasks;
            }

            _mainViewModel?.AddLogInfo($"Checking for new tasks in SQL-DB...", LogLevelEnum.Info, true);
            foreach (var mapping in mappings.Where(m => m.MappingType == MappingTypes.Task))
            {
                try
                {
                    _mainViewModel?.AddLogInfo($"Processing task mapping '{mapping.Name}' for IxtaTo '{mapping.AppName}'",
                        LogLevelEnum.Info, true);
                    // The primary key field comes from the table whose name matches
                    // TaskMapping.Table, ignoring case. With no match it is null, so every
                    // primaryKeyValue lookup below also yields null.
                    var primaryKeyField = mapping.Tables.FirstOrDefault(table => string.Equals(table.Name, mapping.TaskMapping.Table, StringComparison.CurrentCultureIgnoreCase))?.PrimaryKeyField;
                    var dbHandler = new SqlDatabaseProvider(mapping.Database.ConnectionString, _mainViewModel, _databases, GetTaskProperties(mapping));

                    // These rows are handled as previously created tasks. Each one carries the
                    // ReferenceId, SyncTime, MetaHash and DetailHash that the steps below compare
                    // against.
                    var addedData = await dbHandler.GetTasksAsync(mapping, null, true, null, false);
                    if (addedData?.Count > 0)
                    {
                        foreach (var taskData in addedData)
                        {
                            // An existing file named after the reference id with a .task extension
                            // in FailedFolder blocks the row for good. Here _mainViewModel is used
                            // without a null check.
                            if (File.Exists(Path.Combine(_mainViewModel.FailedFolder, $"{taskData.ReferenceId}.task")))
                            {
                                // do not process this task again, because processing in last time failed!
                                continue;
                            }
                            // Reads this single row again, keyed by its ReferenceId and its
                            // SyncTime.
                            var data2 = await dbHandler.GetTasksAsync(mapping, taskData.ReferenceId, false, taskData.SyncTime, false);
                            if (data2?.Count == 0)
                            {
                                continue;
                            }
                            var taskDataUpdated = data2.FirstOrDefault();
                            // When the row has data entries, it is read again with the last flag
                            // set, and that reading replaces it.
                            if (taskDataUpdated.TaskDataEntries.Count > 0)
                            {
                                taskDataUpdated = (await dbHandler.GetTasksAsync(mapping, taskData.ReferenceId, false, null, true)).FirstOrDefault();
                            }

                            // One SHA256 instance computes both hashes.
                            using (var sha256 = SHA256.Create())
                            {
                                var newMetaHash = EncryptionHelper.GetHash(sha256, taskDataUpdated.GetTaskPropertiesBytes());
                                var newDetailsHash = EncryptionHelper.GetHash(sha256, taskDataUpdated.GetTaskDataEntriesBytes());

                                var primaryKeyValue = taskDataUpdated.TaskProperties.FirstOrDefault(p => String.Equals(p.Name, primaryKeyField, StringComparison.CurrentCultureIgnoreCase))?.Value;

                                // A null hash counts as unchanged. Example: the meta hash equals
                                // the stored one and the details hash is null, so the row is
                                // skipped. If the meta hash changed and the details hash is equal,
                                // processing goes on to the next check.
                                if (newMetaHash == null || newMetaHash == taskData.MetaHash)
                                {
                                    if (newDetailsHash == null || newDetailsHash == taskData.DetailHash)
                                    {
                                        continue; // task not changed => do not create or update task
                                    }
                                }
                                // This also runs when the meta hash is null and only the details
                                // changed.
                                if (newDetailsHash == taskData.DetailHash)
                                {
                                    // only meta data changed => do not fill task data => faster processing
                                    taskDataUpdated.TaskDataEntries = new List<TaskProperty>();
                                }
                                // The stored ReferenceId is parsed into a Guid and passed in both
                                // Guid arguments. A value that is not a Guid throws
                                // FormatException. The per-mapping catch then abandons the rest of
                                // this mapping.
                                var task = CreateTask(taskDataUpdated, mapping, Guid.Parse(taskData.ReferenceId), Guid.Parse(taskData.ReferenceId));
                                if (task == null)
                                {
                                    _summary.NotCreatedTaskCount++;
                                    _mainViewModel?.AddLogInfo(
                                        $"Cannot create task for update! Task mapping name: '{mapping.Name}', table '{mapping.TaskMapping.Table}', primary key field value: '{primaryKeyValue}'",
                                        LogLevelEnum.Error, false);
                                    continue;
                                }

                                // Rebuilt tasks add to CreatedTaskCount, just like new ones.
                                _summary.CreatedTaskCount++;
                                createdTasks.Add(task);

                                // An unchanged hash is passed as null, and Guid.Empty is passed as
                                // the reference id. This call happens only once the task exists.
                                var successful = await dbHandler.MarkCreatedTaskAsync(mapping,
                                    primaryKeyValue, Guid.Empty,
                                    newMetaHash == taskData.MetaHash ? null : newMetaHash,
                                    newDetailsHash == taskData.DetailHash ? null : newDetailsHash);
                            }
                        }
                    }

                    // This call uses all default filters and returns the rows that have no task
                    // yet.
                    var newTasks = await dbHandler.GetTasksAsync(mapping, null, false, null, false);
                    if (newTasks == null || newTasks.Count == 0)
                    {
                        _mainViewModel?.AddLogInfo("No new tasks found.", LogLevelEnum.Info, false);
                        continue;
                    }

                    foreach (var taskData in newTasks)
                    {
                        // The primary key value identifies the row when it is marked below and in
                        // log messages.
                        var primaryKeyValue = taskData.TaskProperties.FirstOrDefault(p => String.Equals(p.Name, primaryKeyField, StringComparison.CurrentCultureIgnoreCase))?.Value;
                        // Each new task gets a fresh Guid as its reference id.
                        var task = CreateTask(taskData, mapping, Guid.NewGuid());
                        if (task == null)
                        {
                            _summary.NotCreatedTaskCount++;
                            _mainViewModel?.AddLogInfo(
                                $"Cannot create task! Task mapping name: '{mapping.Name}', table '{mapping.TaskMapping.Table}', primary key field value: '{primaryKeyValue}'",
                                LogLevelEnum.Error, false);
                            continue;
                        }

                        _summary.CreatedTaskCount++;
                        createdTasks.Add(task);

                        // Only a task with a non-empty reference id is written back to its row.
                        // This pass stores both full hashes, while the update pass sends only the
                        // ones that changed.
                        if (task.ReferenceId != Guid.Empty)
                        {
                            using (var sha256 = SHA256.Create())
                            {
                                var newMetaHash = EncryptionHelper.GetHash(sha256, taskData.GetTaskPropertiesBytes());
                                var newDetailsHash = EncryptionHelper.GetHash(sha256, taskData.GetTaskDataEntriesBytes());
                                await dbHandler.MarkCreatedTaskAsync(mapping, primaryKeyValue, task.ReferenceId, newMetaHash, newDetailsHash);
                            }
                        }
                        else
                        {
                            _mainViewModel?.AddLogInfo($"Cannot update task record - reference id is null or empty. Task mapping name: '{mapping.Name}'", LogLevelEnum.Error, false);
                        }
                    }
                }
                catch (Exception ex)
                {
                    // The exception message is logged and the loop moves on to the next mapping.
                    // Tasks already added to createdTasks stay in the returned list.
                    _mainViewModel?.AddLogInfo(ex.Message, LogLevelEnum.Error, false);
                }
            }
            _mainViewModel?.AddLogInfo($"Check for new tasks in SQL-DB finished.", LogLevelEnum.Info, true);

            return createdTasks;
        }

        /// <summary>
        /// Deserializes one result file and writes it through every matching result mapping, each
        /// in its own transaction. Errors are logged, and the file then stays where it is.
        /// </summary>
        private async System.Threading.Tasks.Task ProcessResultsInFileAsync(string file)
        {
            try
            {
                Result result;
                // The extension check is case-sensitive, so a file ending in ".PRIS" is read as
                // plain JSON.
                if (Path.GetExtension(file) == ".pris")
                {
                    // encrypted file
                    if (_mainViewModel.EncryptionPassword.Length > 0)
                    {
                        // A null result means decryption or parsing produced nothing, and the
                        // wrong password is the likely cause the message names.
                        result = new Result().FromJson<Result>(EncryptionHelper.Decrypt(File.ReadAllText(file), _mainViewModel.EncryptionPassword));
                        if (result == null)
                        {
                            _mainViewModel.AddLogInfo($"Result file '{Path.GetFileName(file)}' was not deserialized! (Wrong encryption password?)", LogLevelEnum.Error, true);
                            return;
                        }
                    }
                    else
                    {
                        _mainViewModel.AddLogInfo($"Cannot deserialize Result file '{Path.GetFileName(file)}' - encryption password is not set!", LogLevelEnum.Error, true);
                        return;
                    }
                }
                else
                {
                    result = new Result().FromJson<Result>(File.ReadAllText(file));
                }

                // This check covers the unencrypted branch, where a null result has not been
                // reported yet.
                if (result == null)
                {
                    _mainViewModel.AddLogInfo($"Cannot deserialize Result file '{Path.GetFileName(file)}'!", LogLevelEnum.Error, true);
                    return;
                }
                _mainViewModel.AddLogInfo($"Reading Result '{Path.GetFileName(file)}' from IxtaTo '{result.AppName}', published at {result.TimeStamp}, result Id: {result.Id}",
                    LogLevelEnum.Info, true);

                // A mapping is kept when the app name matches ignoring case and the version
                // matches, unless HistoricalResults allows any version. Its filter must be off or
                // empty, or TestExpression must return the full expression count: three
                // expressions need a return of 3.
                var filteredResultMappings = _localMappings.Where(m =>
                    m.MappingType == MappingTypes.Result &&
                    string.Equals(m.AppName, result.AppName, StringComparison.CurrentCultureIgnoreCase) &&
                    (m.HistoricalResults || m.AppVersion == result.AppVersion) &&
                    (m.FilterActive == false || m.FilterExpressions == null ||
                        m.FilterExpressions.Count == 0 ||
                        m.FilterExpressions.Count == CustomResourceManager.TestExpression(m.FilterExpressions, result.InputFields))
                    ).ToList();

                if (filteredResultMappings.Any() == false)
                {
                    // no mapping specified for result ID => display info message
                    _mainViewModel.AddLogInfo($"\tNo mapping found for result from IxtaTo '{result.AppName}', result time: {result.TimeStamp}, result ID: {result.Id}", LogLevelEnum.Warning);
                    return;
                }

                foreach (var mapping in filteredResultMappings)
                {
                    // The task mapping the result answers (its TaskMappingId) is looked up so that its
                    // TaskIdField values can be copied onto the matched tables by table name.
                    var tableMapping = _localMappings.FirstOrDefault(m => m.Id == result.TaskMappingId);
                    // When no mapping has Id equal to TaskMappingId, tableMapping stays null and
                    // is passed to ProcessResultAsync as it is.
                    if (tableMapping != null)
                    {
                        // parse TaskIdField from not filtered mapping to get TaskIdTable, TaskIdField from original mapping
                        foreach (var taskMappingTable in tableMapping.Tables.Where(t => !string.IsNullOrWhiteSpace(t.TaskIdField)))
                        {
                            // Table names are compared case-sensitively here. The TaskIdField copy
                            // changes the mapping object held in _localMappings, so it stays in
                            // place for later results.
                            var foundTable = mapping.Tables.FirstOrDefault(t => t.Name == taskMappingTable.Name);
                            if (foundTable != null)
                            {
                                foundTable.TaskIdField = taskMappingTable.TaskIdField;
                            }
                        }
                    }

                    // The record counters are saved so a failed result can put them back.
                    var insertTableCount = _summary.InsertedRecordCount;
                    var updatedTableCount = _summary.UpdatedRecordCount;
                    using (var scope = new TransactionScope(TransactionScopeAsyncFlowOption.Enabled))
                    {
                        try
                        {
                            // ProcessResultAsync receives its own list copy of the input fields.
                            if (await ProcessResultAsync(result, result.InputFields.ToList(), mapping, tableMapping, _mainViewModel))
                            {
                                // Complete only marks the transaction. The commit happens when the
                                // scope is disposed, which is before the file moves below.
                                scope.Complete();
                                scope.Dispose();
                                _summary.SuccessfulProcessedResultCount++;

                                // move result file to archive
                                var moveTo = Path.Combine(_mainViewModel.ArchiveFolder, Path.GetFileName(file));
                                // An archive file with the same name is deleted first so that
                                // File.Move does not fail on an existing target.
                                if (File.Exists(file))
                                {
                                    if (File.Exists(moveTo))
                                    {
                                        File.Delete(moveTo);
                                    }
                                    File.Move(file, moveTo);
                                    _mainViewModel.AddLogInfo($"Moved result file '{Path.GetFileName(file)}' to archive folder.", LogLevelEnum.Info);
                                }

                                // creates action in mobile app in order to mobile app could download results only for given IxtaTo
                                var markFile = Path.Combine(_mainViewModel.SuccessFolder, result.Id.ToString());
                                // The marker is an empty file named after the result id. Close
                                // releases the handle that File.Create opens.
                                if (File.Exists(markFile) == false)
                                {
                                    File.Create(markFile).Close();
                                }
                            }
                            else
                            {
                                // The scope ends without Complete and so rolls back. Restoring the
                                // counters keeps the rolled-back inserts and updates out of the
                                // summary.
                                _summary.InsertedRecordCount = insertTableCount;
                                _summary.UpdatedRecordCount = updatedTableCount;
                                _summary.UnsuccessfulProcessedResultCount++;
                            }
                        }
                        catch (Exception ex)
                        {
                            // An exception here also leaves the scope without Complete. The
                            // counters are not restored and the unsuccessful count is not raised.
                            _mainViewModel.AddLogInfo(ex.Message, LogLevelEnum.Error, false);
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                // Failures while reading, decrypting or deserializing end up here, and the result
                // file is not moved.
                _mainViewModel.AddLogInfo(ex.Message, LogLevelEnum.Error, false);
            }
        }

        #endregion

    }
}
