/*
 * Keeps a local folder tree in step with a remote portal reached through RestService.Instance.
 * Portal tasks are found by reference id and updated only while they are in progress. Data list
 * files (.pris, encrypted, or .json) are uploaded and then deleted, and mapping JSON files are
 * merged into _localMappings, newest file write time winning. Result processing is tracked with
 * marker files: a file named by the result id in the success folder means done, while files named
 * resultId.tryN in the failed folder count retries until they become .failed.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Timers;
using PellaNia.SyncTool.MappingObjects;
using DalnoFen.Interfaces;
using DalnoFen.Interfaces.Pris;
using DalnoFen.Interfaces.Results;
using DalnoFen.Interfaces.Tasks;
using DalnoFen.Models;
using DalnoFen.Models.Pris;
using DalnoFen.Models.Result;
using DalnoFen.Portal;
using DalnoFen.Types;
using PellaNia.SyncTool.Properties;
using DalnoFen.Models.Designer;
using Task = System.Threading.Tasks.Task;

namespace PellaNia.SyncTool
{
    public partial class ProcessingManager
    {
        /// <summary>
        /// Looks up the portal task for the task's reference id and pushes changes only when the
        /// portal reports it InProgress; any other state is left alone and changes no summary
        /// counter. Every portal or file error is logged and rethrown, so the caller decides
        /// whether the sync run stops.
        /// </summary>
        private async Task UpdateTaskAsync(ITask task)
        {
            IList<string> tasksOnPortal;
            try
            {
                tasksOnPortal = await RestService.Instance.GetTaskIdsByReferenceId(task.ReferenceId.ToString());
            }
            catch (Exception ex)
            {
                _mainViewModel.AddLogInfo($"Cannot get task with from portal with reference Id {task.ReferenceId}. Exception:{Environment.NewLine}{ex.Message}",LogLevelEnum.Error);
                throw;
            }
            
            // Only the first returned id is used. An empty list or an empty first entry means the
            // reference id is unknown on the portal, which leads to the marker-file branch below.
            if (!string.IsNullOrEmpty(tasksOnPortal.FirstOrDefault()))
            {
                // The portal id is copied onto the task so the update calls and later log lines
                // refer to the portal's identity rather than an unset one.
                var taskId = Guid.Parse(tasksOnPortal.First());
                task.Id = taskId;

                DalnoFen.Types.State state;
                try
                {
                     state = await RestService.Instance.GetTaskState(taskId);
                }
                catch (Exception e)
                {
                    _mainViewModel.AddLogInfo($"Cannot get task state from portal with task Id {task.Id}, reference Id {task.ReferenceId}. Exception:{Environment.NewLine}{e.Message}",LogLevelEnum.Error);
                    throw;
                }
               

                if (state == DalnoFen.Types.State.InProgress)
                {
                    try
                    {
                        // A task with no Data entries gets only its metadata updated; otherwise
                        // the full task, data included, is sent.
                        if (task.Data.Count == 0)
                        {
                            await RestService.Instance.UpdateTaskMeta(task);
                        }
                        else
                        {
                            await RestService.Instance.UpdateTask(task);
                        }

                        // The published counter goes up only after the update call returns. A
                        // failure raises NotPublishedTaskCount instead, so each attempted
                        // InProgress task is counted exactly once.
                        _summary.PublishedTaskCount++;
                        _mainViewModel.AddLogInfo($"Task for IxtaTo '{task.AppTitle}' has been UPDATED. Portal task Id {taskId}, task reference Id {task.ReferenceId}",LogLevelEnum.Info);
                    }
                    catch (Exception ex)
                    {
                        _mainViewModel.AddLogInfo($"Cannot UPDATE task with portal Id {task.Id}, reference Id {task.ReferenceId}. Exception:{Environment.NewLine}{ex.Message}",LogLevelEnum.Error);
                        _summary.NotPublishedTaskCount++;
                        throw;
                    }
                }
            }
            else
            {
                //mapping key not existing on portal
                var failedResultId = Path.Combine(_mainViewModel.FailedFolder, $"{task.ReferenceId}.task");
                // An empty file named after the reference id with a .task extension is left in the
                // failed folder to record a task that could not be matched on the portal.
                try
                {
                    File.Create(failedResultId).Close();
                }
                catch (Exception e)
                {
                    _mainViewModel.AddLogInfo($"Cannot create failed update task reference id file: {failedResultId}",LogLevelEnum.Error);
                    _mainViewModel.AddLogInfo(e.Message,LogLevelEnum.Error);
                    throw;
                }
            }
        }

        /// <summary>
        /// Uploads every .pris or .json file in the data lists folder and deletes each file only
        /// after its upload succeeds. Any bad file, missing password or failed upload returns at
        /// once, so that file and the ones after it stay on disk for the next run. The outer catch
        /// logs and swallows folder or file errors.
        /// </summary>
        private async Task UpdateDataListsFromFilesAsync()
        {
            try
            {
                var dataListFiles = Directory.GetFiles(_mainViewModel.DataListsFolder).Where(p => p.EndsWith(".pris") || p.EndsWith(".json")).ToArray();

                if (dataListFiles.Length == 0)
                    return;

                _mainViewModel.AddLogInfo($"{dataListFiles.GetLength(0)} data list(s) in work folder found.", LogLevelEnum.Info, showInTrayIcon: true);
                _mainViewModel.AddLogInfo("Updating data list(s)...", LogLevelEnum.Info, false, true);

                foreach (var file in dataListFiles)
                {
                    DataList dataList;

                    if (Path.GetExtension(file) == ".pris")
                    {
                        // Encrypted .pris files need the password; a null result after decrypting
                        // and parsing is treated as a wrong password.
                        if (_mainViewModel.EncryptionPassword.Length > 0)
                        {
                            dataList = new DataList().FromJson(EncryptionHelper.Decrypt(File.ReadAllText(file), _mainViewModel.EncryptionPassword));

                            if (dataList == null)
                            {
                                _mainViewModel.AddLogInfo($"Data list file '{Path.GetFileName(file)}' was not deserialized! (Wrong encryption password?)", LogLevelEnum.Error, showInTrayIcon: true);
                                return;
                            }
                        }
                        else
                        {
                            _mainViewModel.AddLogInfo($"Cannot deserialize data list file '{Path.GetFileName(file)}' - encryption password is not set!", LogLevelEnum.Error, showInTrayIcon: true);
                            return;
                        }
                    }
                    else
                    {
                        dataList = new DataList().FromJson(File.ReadAllText(file));
                    }

                    if (dataList == null)
                    {
                        _mainViewModel.AddLogInfo($"Cannot deserialize data list file '{Path.GetFileName(file)}'!", LogLevelEnum.Error, showInTrayIcon: true);
                        return;
                    }

                    try
                    {
                        await RestService.Instance.UpdateDataList(dataList);
                    }
                    catch (Exception e)
                    {
                        _mainViewModel.AddLogInfo($"Cannot update data list with Id {dataList.Id}. Exception:{Environment.NewLine}{e.Message}",LogLevelEnum.Error);
                        return;
                    }
                    _mainViewModel.AddLogInfo($"Data list '{Path.GetFileName(file)}' with Id {dataList.Id} was updated.",LogLevelEnum.Info);
                    _mainViewModel.AddLogInfo($"Deleting data list file.", LogLevelEnum.Info, false, true);
                    File.Delete(file);
                }

                _mainViewModel.AddLogInfo("Publishing task(s) finished.", LogLevelEnum.Info, showInTrayIcon: true);
            }
            catch (Exception ex)
            {
                _mainViewModel.AddLogInfo(ex.Message, LogLevelEnum.Error);
            }
        }

        /// <summary>
        /// Merges mapping JSON files into _localMappings. A file's mapping is added when its Id is
        /// new, or replaces the stored one only when its file is newer. An exception while reading
        /// or parsing one file is logged and the loop moves on.
        /// </summary>
        private void GetMappingsFromFiles()
        {
            try
            {
                foreach (var file in Directory.GetFiles(_mainViewModel.MappingsFolder).Where(p => p.EndsWith(".json")).ToArray())
                {
                    try
                    {
                        var newMapping = new Mapping().FromJson(File.ReadAllText(file));
                        // ModifiedAt is overwritten with the file's last write time, so the
                        // comparison below depends on file timestamps, not on any date stored in
                        // the JSON. For example, a file rewritten on disk replaces an entry loaded
                        // earlier from an older file with the same Id, while an equal or older
                        // time keeps the stored entry.
                        newMapping.ModifiedAt = new DateTimeOffset(File.GetLastWriteTime(file));

                        //update local mappings
                        var mapping = _localMappings.FirstOrDefault(m => m.Id == newMapping.Id);

                        if (mapping == null)
                        {
                            _localMappings.Add(newMapping);
                        }
                        else if (mapping.ModifiedAt < newMapping.ModifiedAt)
                        {
                            _localMappings.Remove(mapping);
                            _localMappings.Add(newMapping);
                        }

                    }
                    catch (Exception ex)
                    {
                        _mainViewModel.AddLogInfo("Loading mapping file " + file,LogLevelEnum.Error);
                        _mainViewModel.AddLogInfo(ex.Message,LogLevelEnum.Error);
                    }
                }
            }
            catch (Exception ex)
            {
                _mainViewModel.AddLogInfo(ex.Message,LogLevelEnum.Error);
            }
        }

        
        /// <summary>
        /// Builds task properties from two sources and skips entries whose Field is blank. Mapped
        /// task properties give Name and Field, and done items give Field and Value with no Name.
        /// If an exception occurs it is logged and the list is still returned, possibly with
        /// entries missing.
        /// </summary>
        private List<TaskProperty> GetTaskProperties(IMapping mapping)
        {
            var taskPropertyList = new List<TaskProperty>();
            try
            {
                taskPropertyList.AddRange(mapping.TaskMapping.TaskProperties.Where(m => !string.IsNullOrWhiteSpace(m.Field))
                    .Select(mappingTaskProperty => new TaskProperty { Name = mappingTaskProperty.Name.ToString(), Field = mappingTaskProperty.Field }));

                taskPropertyList.AddRange(mapping.TaskMapping.DoneItems.Where(m => !string.IsNullOrWhiteSpace(m.Field))
                    .Select(doneItem => new TaskProperty { Field = doneItem.Field, Value = doneItem.Value }));
            }
            catch (Exception ex)
            {
                _mainViewModel.AddLogInfo(ex.Message,LogLevelEnum.Error);
            }

            return taskPropertyList;
        }

        /// <summary>
        /// Reports whether a result id has no success marker. When it has none and the caller asks,
        /// a .try1 file is started in the failed folder, but only if no file for that id exists
        /// there yet, so an existing retry count is never reset. When the result is already marked
        /// successful, any leftover failed-folder files for the id are deleted.
        /// </summary>
        private bool IsUnprocessedResult(Guid resultId, bool createFailedResultIdFiles = false)
        {
            string succFolder = _mainViewModel.SuccessFolder;
            string failFolder = _mainViewModel.FailedFolder;
            var unprocessed = false;
            var tryFileName = Path.Combine(failFolder, resultId + ".try1");
            // The pattern matches every file starting with the id, whatever its extension,
            // including .tryN and .failed files.
            var fails = Directory.GetFiles(failFolder, resultId + "*");

            if (!File.Exists(Path.Combine(succFolder, resultId.ToString())))
            {
                //there is no processed result id, this is definitively unprocessed
                unprocessed = true;
                try
                {
                    if (createFailedResultIdFiles && fails.Length == 0)
                        File.Create(tryFileName).Close();
                }
                catch (Exception ex)
                {
                    _mainViewModel.AddLogInfo("Cannot create unprocessed result id file: " + tryFileName,LogLevelEnum.Error);
                    _mainViewModel.AddLogInfo(ex.Message,LogLevelEnum.Error);
                }
            }
            else if (fails.Length > 0)
            {
                //remove unnecessary try files
                foreach (var failFile in fails)
                {
                    try
                    {
                        File.Delete(failFile);
                    }
                    catch (Exception ex)
                    {
                        _mainViewModel.AddLogInfo("Cannot delete unprocessed result id file: " + failFile, LogLevelEnum.Error);
                        _mainViewModel.AddLogInfo(ex.Message,LogLevelEnum.Error);
                    }
                }
            }
            return unprocessed;
        }

        /// <summary>
        /// Collects results to retry from the failed folder. Only files whose name without
        /// extension parses as a Guid are considered. A file whose id already has a success marker
        /// is deleted. Otherwise the result is fetched in its original format, and a fetch failure
        /// is logged as a warning while the try file stays for a later run.
        /// </summary>
        private async System.Threading.Tasks.Task<List<Result>> GetUnprocessedResultsAsync()
        {
            var results = new List<Result>();
            try
            {
                // The two trailing question marks each match zero or one character, so both .try1
                // and .try10 are picked up, while .failed files are not.
                var failedFiles = Directory.GetFiles(_mainViewModel.FailedFolder, "*.try??");
                foreach (var failFile in failedFiles)
                {
                    var name = Path.GetFileNameWithoutExtension(failFile);
                    if (!string.IsNullOrEmpty(name) && Guid.TryParse(name, out var guid))
                    {
                        if (!File.Exists(Path.Combine(_mainViewModel.SuccessFolder, name)))
                        {
                            try
                            {
                                var res = await RestService.Instance.GetResult<Result>(guid, ResultFormat.Original);
                                if (res != null)
                                    results.Add(res);
                            }
                            catch (Exception ex)
                            {
                                _mainViewModel.AddLogInfo($"Cannot get unprocessed result with id: {guid}", LogLevelEnum.Warning);
                                _mainViewModel.AddLogInfo(ex.Message, LogLevelEnum.Warning);
                            }
                        }
                        else
                        {
                            try
                            {
                                //remove unnecessary try files
                                File.Delete(failFile);
                            }
                            catch (Exception ex)
                            {
                                _mainViewModel.AddLogInfo("Cannot delete unprocessed result id file: " + failFile,LogLevelEnum.Error);
                                _mainViewModel.AddLogInfo(ex.Message,LogLevelEnum.Error);
                            }
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                _mainViewModel.AddLogInfo("Cannot get unprocessed results!",LogLevelEnum.Error);
                _mainViewModel.AddLogInfo(ex.Message,LogLevelEnum.Error);
            }
            return results;
        }

        /// <summary>
        /// Advances the retry counter in the extension of each try file for the id. For example,
        /// .try3 becomes .try4, and .try10 becomes .failed, so the pattern used for collecting
        /// retries no longer finds it. An extension with a non-numeric suffix falls back to .try1.
        /// </summary>
        private void IncreaseFailedResultIdFileNumber(string id)
        {
            try
            {
                foreach (var failFile in Directory.GetFiles(_mainViewModel.FailedFolder, id + ".*"))
                {
                    var ext = Path.GetExtension(failFile);
                    // Requiring more than four characters skips a bare .try extension and any
                    // non-try extension.
                    if (ext.Length > 4
                        && ext.StartsWith(".try"))
                    {
                        var end = ".try1";
                        if (int.TryParse(ext.Substring(ext.IndexOf(".try") + 4), out var tryNumber))
                        {
                            if (tryNumber >= 10)
                            {
                                end = ".failed";
                                _mainViewModel.AddLogInfo($"Result {id} could not be proceed for 10 times - won't try any more.",LogLevelEnum.Warning);
                            }
                            else
                                end = $".try{tryNumber + 1}";
                        }

                        File.Move(failFile, Path.ChangeExtension(failFile, end));
                    }
                }
            }
            catch (Exception ex)
            {
                _mainViewModel.AddLogInfo("Cannot increase unprocessed result id " + id + " file number!",LogLevelEnum.Error);
                _mainViewModel.AddLogInfo(ex.Message,LogLevelEnum.Error);
            }
        }

        /// <summary>
        /// Removes every character that is invalid in a file name instead of replacing it. For
        /// example, "a:b?.txt" becomes "ab.txt", and a name made only of invalid characters becomes
        /// empty.
        /// </summary>
        private static string GetSafeFilename(string filename)
        {
            return string.Join("", filename.Split(Path.GetInvalidFileNameChars()));
        }

        /// <summary>
        /// Raises ProcessCompleted with this manager as sender; nothing happens when no handler is
        /// attached.
        /// </summary>
        protected virtual void OnProcessCompleted(EventArgs e)
        {
            ProcessCompleted?.Invoke(this, e);
        }
    }
}
