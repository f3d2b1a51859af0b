/*
 * Pulls mappings and results down from a portal through RestService and pushes tasks and data
 * lists out from an SQL database, storing everything as files in folders held by _mainViewModel.
 * Results, tasks and data lists are written as JSON, or as encrypted ".pris" files when
 * CanEncryptData is set. SyncWithPortalAsync refreshes the mapping files, saves sent results newer
 * than LastSyncTime, and then publishes task and data list files. SyncWithDatabaseAsync processes
 * saved result files into the database through ProcessResultAsync, then writes tasks and changed
 * data lists back out as files. Both passes call GetMappingsFromFiles first and then read the
 * shared _localMappings list; ProcessResultAsync also adds to the _summary counters.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.Data.SqlClient;
using System.Linq;
using System.IO;
using System.Threading.Tasks;
using System.Windows;

using Newtonsoft.Json.Linq;

using DalnoFen.Models;
using DalnoFen.Models.Pris;
using DalnoFen.Models.Result;
using DalnoFen.Models.Designer;
using DalnoFen.Portal;
using DalnoFen.Types;

using DalnoFen.Interfaces;
using DalnoFen.Interfaces.Pris;
using DalnoFen.Interfaces.Results;
using DalnoFen.Interfaces.BriteNex;

using PellaNia.SyncTool.MappingObjects;

namespace PellaNia.SyncTool
{
    public partial class ProcessingManager
    {
        /// <summary>
        /// Runs one portal pass: mappings are refreshed first, then results are listed per app,
        /// then the listed results are downloaded and saved, and last the task and data list files
        /// are published. Failures for one app or one result are logged and the rest of the pass
        /// goes on.
        /// </summary>
        private async Task SyncWithPortalAsync()
        {
            //get all mappings
            GetMappingsFromFiles();

            //check for new mappings
            var newMappingCount = 0;
            // DateTimeOffset.MinValue asks for every mapping regardless of age; the loop below
            // decides which ones are new by comparing ModifiedAt with the local copy.
            var newMappings = await RestService.Instance.GetAllMappings<Mapping>(DateTimeOffset.MinValue);
            foreach (var newMapping in newMappings)
            {
                // When no local mapping has this Id, the ?. yields null and the lifted >= is
                // false, so a brand-new mapping is not skipped. Example: local 10:00 and portal
                // 10:00 skips; portal 11:00 goes on.
                if (_localMappings.FirstOrDefault(m => m.Id == newMapping.Id)?.ModifiedAt >= newMapping.ModifiedAt)
                    continue;

                // Counts both brand-new and updated mappings.
                newMappingCount++;
                // For a brand-new mapping the null makes < false as well, so only an existing
                // older copy is removed. Without the removal _localMappings would hold two entries
                // with the same Id.
                if (_localMappings.FirstOrDefault(m => m.Id == newMapping.Id)?.ModifiedAt < newMapping.ModifiedAt)
                {
                    //delete old mapping
                    var localMapping = _localMappings.FirstOrDefault(m => m.Id == newMapping.Id);
                    _localMappings.Remove(localMapping);

                    // The name is rebuilt from the old AppName and Name, so a mapping renamed in
                    // the portal still has its old file found and deleted instead of left beside
                    // the new one.
                    var oldFilename = Path.Combine(_mainViewModel.MappingsFolder, GetSafeFilename(localMapping.AppName + "_" + localMapping.Name + ".json"));
                    if (File.Exists(oldFilename))
                    {
                        File.Delete(oldFilename);
                        _mainViewModel.AddLogInfo("Removed outdated mapping '" + localMapping.Name + "' for IxtaTo '" + localMapping.AppName + "'.");
                    }
                }

                //add new and updated mapping
                _localMappings.Add(newMapping);
                var newFilename = Path.Combine(_mainViewModel.MappingsFolder, GetSafeFilename(newMapping.AppName + "_" + newMapping.Name + ".json"));
                // Mapping files are always plain JSON, whatever CanEncryptData says.
                File.WriteAllText(newFilename, newMapping.ToJson());
                if (newMapping.MappingType == MappingTypes.DataList)
                {
                    _mainViewModel.AddLogInfo("New data list mapping '" + newMapping.Name + "' downloaded.");
                }
                else
                {
                    _mainViewModel.AddLogInfo("New mapping '" + newMapping.Name + "' for IxtaTo '" + newMapping.AppName + "' downloaded.");
                }
            }

            // The per-type counts are taken over all of _localMappings, so they report totals in
            // use, not only what was just downloaded.
            if (newMappingCount > 0)
            {
                _mainViewModel.AddLogInfo(string.Format("{0} new mapping(s) downloaded. Total in use:", newMappingCount), showDateTime: true);
                _mainViewModel.AddLogInfo(string.Format("{0} result mapping(s),", _localMappings.Count(m => m.MappingType == MappingTypes.Result)));
                _mainViewModel.AddLogInfo(string.Format("{0} task mapping(s).", _localMappings.Count(m => m.MappingType == MappingTypes.Task)));
                _mainViewModel.AddLogInfo(string.Format("{0} data list mapping(s).", _localMappings.Count(m => m.MappingType == MappingTypes.DataList)));
            }

            // LastCheckTime is set even when nothing new arrived.
            _mainViewModel.LastCheckTime = DateTime.Now;

            //if older than year 2000 then reset LastSyncTime
            var lastSyncTime = _mainViewModel.LastSyncTime.Year < 2000 ? DateTimeOffset.MinValue : new DateTimeOffset(_mainViewModel.LastSyncTime);

            //check for new entries
            var newSyncTime = _mainViewModel.LastSyncTime;

            // Several mappings can share an app, so each AppId is queried only once.
            var appIds = _localMappings.Select(m => m.AppId).Distinct().ToList();
            var resultIdsFromAllApps = new Dictionary<Guid, IList<Result>>();
            _mainViewModel.AddLogInfo(string.Format("Checking new results for {0} apps...", appIds.Count), showDateTime: true);
            foreach (var appId in appIds)
            {
                // A failing app is logged and left out of resultIdsFromAllApps, so the other apps
                // are still processed below.
                try
                {
                    _mainViewModel.AddLogInfo(string.Format("Check results for appId {0} since {1}", appId, lastSyncTime), LogLevelEnum.Debug, showDateTime: true);
                    // Only the Id of each listed entry is used; the full result is fetched
                    // separately with GetResult.
                    var resultIds = await RestService.Instance.ListAllResults<Result>(appId, lastSyncTime);
                    _mainViewModel.AddLogInfo(string.Format("{0} results found.", resultIds.Count), LogLevelEnum.Debug);
                    resultIdsFromAllApps.Add(appId, resultIds);
                }
                catch (Exception ex)
                {
                    _mainViewModel.AddLogInfo("Exception: " + ex.Message, LogLevelEnum.Error);
                    _mainViewModel.AddLogInfo("StackTrace: " + ex.StackTrace, LogLevelEnum.Debug);
                }
            }

            //process results
            foreach (var resultIdsPerApp in resultIdsFromAllApps)
            {
                var resultIds = resultIdsPerApp.Value;
                // Apps with no listed results are skipped without a log line.
                if (resultIds.Count <= 0)
                    continue;

                _mainViewModel.AddLogInfo(string.Format("Downloading results for appId {0} ...", resultIdsPerApp.Key), LogLevelEnum.Debug, showDateTime: true);
                foreach (var id in resultIds)
                {
                    // A null Id becomes Guid.Empty and is rejected by the check just below.
                    Guid resultId = id.Id ?? Guid.Empty;
                    _mainViewModel.AddLogInfo(string.Format("Downloading result with Id {0} ...", resultId), LogLevelEnum.Debug, showDateTime: true);

                    if (resultId == Guid.Empty)
                    {
                        _mainViewModel.AddLogInfo(string.Format("Result Id {0} is empty!", resultId), LogLevelEnum.Debug);
                        continue;
                    }
                    // A result rejected by IsUnprocessedResult is neither downloaded nor written
                    // again.
                    if (!IsUnprocessedResult(resultId, false))
                    {
                        _mainViewModel.AddLogInfo("Result will not be saved: it was processed already.", LogLevelEnum.Debug);
                        continue;
                    }

                    try
                    {
                        //download result
                        var result = await RestService.Instance.GetResult<Result>(resultId, ResultFormat.Original);
                        _mainViewModel.AddLogInfo("Result successfully downloaded.", LogLevelEnum.Debug);

                        // A result not yet sent is left in the portal and no file is written for
                        // it.
                        if (!result.IsSend)
                        {
                            _mainViewModel.AddLogInfo("Result will not be saved: not sent yet.", LogLevelEnum.Debug);
                            continue;
                        }

                        var fileExtension = _mainViewModel.CanEncryptData ? ".pris" : ".json";
                        // The name joins the app name, the sortable "s" form of TimeStamp and the
                        // Id, then goes through GetSafeFilename. Results from the same app
                        // therefore sort by time in the folder, and the Id keeps two results with
                        // equal timestamps apart.
                        var filename = GetSafeFilename($@"{result.AppName}_{result.TimeStamp:s}_{result.Id}{fileExtension}");
                        //save result to local folder
                        File.WriteAllText(Path.Combine(_mainViewModel.ResultsFolder, filename),
                            _mainViewModel.CanEncryptData ? EncryptionHelper.Encrypt(result.ToJson(), _mainViewModel.EncryptionPassword) : result.ToJson());

                        _mainViewModel.AddLogInfo($@"Result from IxtaTo '{result.AppName}' saved locally as '{filename}'. Result time: {result.TimeStamp}, result Id: {result.Id}");

                        //delete processed result in portal
                        if (!_mainViewModel.DeleteAfterProcessing || result.Id == null)
                            continue;

                        // Only reached when DeleteAfterProcessing is set and the result has an Id.
                        var deleteSuccess = await RestService.Instance?.DeleteResult((Guid)result.Id);
                        if (deleteSuccess)
                        {
                            _mainViewModel.AddLogInfo("Result deleted from portal.");
                        }

                        // newSyncTime moves forward only here, on the delete path, and keeps the
                        // latest TimeStamp seen, converted to local time.
                        if (result.TimeStamp.LocalDateTime > newSyncTime)
                            newSyncTime = result.TimeStamp.LocalDateTime;
                    }
                    catch (Exception ex)
                    {
                        _mainViewModel.AddLogInfo($@"Result Id: {resultId}, Exception: {ex.Message}", LogLevelEnum.Error);
                        _mainViewModel.AddLogInfo("StackTrace: " + ex.StackTrace, LogLevelEnum.Debug);
                    }
                }
            }
            // This value becomes the lower bound for ListAllResults on the next pass. Any value
            // with a year before 2000 is read there as DateTimeOffset.MinValue, which means all
            // results.
            _mainViewModel.LastSyncTime = newSyncTime;

            //process and update tasks in local folder
            await PublishTasksFromFilesAsync(true, true);

            // Runs after task publishing has finished.
            await UpdateDataListsFromFilesAsync();
        }


        /// <summary>
        /// Runs one database pass in a fixed order: saved result files are written into the
        /// database before new tasks and data lists are exported. An exception anywhere stops the
        /// remaining steps, and only its message is logged.
        /// </summary>
        private async Task SyncWithDatabaseAsync()
        {
            try
            {
                //get all mappings
                GetMappingsFromFiles();

                //process existing result files
                await ProceedResultFilesAsync();

                //get tasks from external database and save them to files
                var tasks = await GetTasksFromDatabaseAsync(_localMappings);
                // Writes one file per task returned by GetTasksFromDatabaseAsync.
                SaveTasksToFiles(tasks);

                //get data lists from external database and save them to files
                await SaveDataListsToFiles();
            }
            catch (Exception ex)
            {
                _mainViewModel.AddLogInfo(ex.Message, LogLevelEnum.Error);
            }
        }

        /// <summary>
        /// Each task gets its own file, named by its ModifiedAt and a fresh Guid. Two tasks with
        /// equal ModifiedAt therefore never overwrite each other, and a repeated export adds new
        /// files instead of replacing old ones. A failed write is logged with the task's
        /// ReferenceId and the loop continues; showLog only turns off the success messages.
        /// </summary>
        private void SaveTasksToFiles(List<DalnoFen.Models.Tasks.Task> tasks, bool showLog = true)
        {
            foreach (var task in tasks)
            {
                var fileExtension = _mainViewModel.CanEncryptData ? ".pris" : ".json";
                var filename = GetSafeFilename($@"{task.ModifiedAt:s}_{Guid.NewGuid()}{fileExtension}");
                var path = Path.Combine(_mainViewModel.TasksFolder, filename);
                try
                {
                    File.WriteAllText(path,
                        _mainViewModel.CanEncryptData ? EncryptionHelper.Encrypt(task.ToJson(), _mainViewModel.EncryptionPassword) : task.ToJson());
                    if(showLog)
                    {
                        _mainViewModel.AddLogInfo($"Saved task to file '{filename}'");
                    }
                }
                catch (Exception ex)
                {
                    _mainViewModel.AddLogInfo($"Failed to save task 'referenceId={task.ReferenceId}' to file '{filename}'{Environment.NewLine}{ex.Message}", LogLevelEnum.Error);
                }
            }
        }

        private async Task SaveDataListsToFiles()
        {
            // Only DataList mappings are handled; with none, nothing is logged and no database is
            // opened.
            var mappingsList = _localMappings.Where(m => m.MappingType == MappingTypes.DataList).ToList();
            if (mappingsList.Count == 0)
                return;

            _mainViewModel.AddLogInfo("Checking for new data lists in SQL-DB...", showDateTime: true);
            foreach (var mapping in mappingsList)
            {
                try
                {
                    _mainViewModel.AddLogInfo("Processing data list mapping '" + mapping.Name + "'", showDateTime: true);
                    // A provider is built per mapping because each mapping carries its own
                    // connection string.
                    var dbProvider = new SqlDatabaseProvider(mapping.Database.ConnectionString, _mainViewModel, _databases);
                    var newDataListItems = await dbProvider.GetDataListItemsAsync(mapping);

                    //update data list only, if it has been changed
                    if (EncryptionHelper.VerifyDataListHash(newDataListItems, mapping.DataListMapping.DataListHash))
                    {
                        _mainViewModel.AddLogInfo($@"Data list '{mapping.Name}' is up to date.");
                        continue;
                    }

                    //get data list from portal
                    var dataListId = mapping.DataListMapping.DataListId ?? Guid.Empty;
                    // A mapping without a DataListId is skipped silently, so its database rows are
                    // never exported.
                    if (dataListId == Guid.Empty)
                        continue;

                    // The portal copy supplies the Name, Id and other list data; only its Items
                    // are replaced below. A null answer skips the mapping.
                    var dataList = await RestService.Instance.GetDataList<DataList>(dataListId);
                    if (dataList == null)
                        continue;

                    //add new data list items
                    dataList.Items.Clear();
                    foreach (var newDataListItem in newDataListItems)
                    {
                        dataList.Items.Add(newDataListItem);
                    }

                    var fileExtension = _mainViewModel.CanEncryptData ? ".pris" : ".json";
                    // Name plus Id, with no timestamp, so each new export of the same list
                    // overwrites its previous file.
                    var filename = GetSafeFilename($@"{dataList.Name}_{dataList.Id}{fileExtension}");
                    File.WriteAllText(Path.Combine(_mainViewModel.DataListsFolder, filename),
                        _mainViewModel.CanEncryptData ? EncryptionHelper.Encrypt(dataList.ToJson(), _mainViewModel.EncryptionPassword) : dataList.ToJson());
                    _mainViewModel.AddLogInfo("Saved data list to file '" + filename + "'");
                }
                catch (Exception ex)
                {
                    _mainViewModel.AddLogInfo(ex.Message, LogLevelEnum.Error);
                }
            }
            // Logged after every mapping has been tried, even when some failed.
            _mainViewModel?.AddLogInfo("Check for new data lists in SQL-DB finished.", showDateTime: true);
        }

        /// <summary>
        /// Feeds every saved result file to ProcessResultsInFileAsync, one at a time and in the
        /// order Directory.GetFiles returns them. Any exception, such as a missing results folder,
        /// ends the whole step with a logged message.
        /// </summary>
        private async Task ProceedResultFilesAsync()
        {
            try
            {
                // EndsWith is case-sensitive here, so only lower-case ".pris" and ".json" endings
                // are picked up.
                var files = Directory.GetFiles(_mainViewModel.ResultsFolder).Where(p => p.EndsWith(".pris") || p.EndsWith(".json")).ToArray();
                if (files.Length == 0)
                    return;

                _mainViewModel.AddLogInfo(string.Format("{0} result file(s) found", files.GetLength(0)), showDateTime: true);
                // The files are counted first, so the count is logged even when processing cannot
                // start.
                if (_localMappings.Count == 0)
                {
                    _mainViewModel.AddLogInfo("Cannot process results: no mappings found!", LogLevelEnum.Error);
                    return;
                }

                _mainViewModel.AddLogInfo("Processing result files...");
                foreach (var file in files)
                {
                    await ProcessResultsInFileAsync(file);
                }
                _mainViewModel.AddLogInfo("Processing result files finished.", showDateTime: true);
            }
            catch (Exception ex)
            {
                _mainViewModel.AddLogInfo(ex.Message, LogLevelEnum.Error);
            }
        }

        /// <summary>
        /// Returns null instead of throwing when the portal call fails. ProcessResultAsync uses
        /// that null to fall back to fetching raw PDF bytes.
        /// </summary>
        private async Task<IResultReport> GetResultReport(Guid resultId)
        {
            IResultReport resultReport = null;
            try
            {
                resultReport = await RestService.Instance.GetResult<IResultReport>(resultId, ResultFormat.PDF);
            }
            catch (Exception ex)
            {
                _mainViewModel.AddLogInfo($@"Cannot get PDF IResultReport for result Id '{resultId}'", LogLevelEnum.Warning);
                _mainViewModel.AddLogInfo(ex.Message, LogLevelEnum.Warning);
            }
            return resultReport;
        }

        /// <summary>
        /// Turns one result, or one RepeatList item, into database rows. Generated values such as
        /// id, timestamp or the PDF report are filled into the mapping's items first, then
        /// LinkResults builds one MappedResult. That result is inserted, or applied through an
        /// update when a task mapping and ReferenceId are present. Returns true only when rows
        /// changed, or, outside WorkLocally, when no portal delete is wanted; a missing connection
        /// string or any database error gives false.
        /// </summary>
        private async Task<bool> ProcessResultAsync(IResult ixtaToResult, List<IInputControl> inputFields, IMapping mapping, IMapping taskMapping, MainViewModel mainViewModel = null)
        {
            // A single RepeatList field is a repeated block. Each item is processed recursively as
            // its own result. The && becomes & so every item is processed even after one fails,
            // and true is returned only if all succeed.
            if (inputFields.Count == 1 && inputFields[0].DataType == ResultDataTypeEnum.RepeatList)
            {
                // Uses the mainViewModel parameter, which may be null, unlike the _mainViewModel
                // field used for file paths further down.
                mainViewModel?.AddLogInfo("Processing result loop...", showDateTime: true);
                var result = true;
                foreach(var item in inputFields[0].Items)
                {
                    //possible multiple targets
                    result = result & await ProcessResultAsync(ixtaToResult, item.InputFields.ToList(), mapping, taskMapping, mainViewModel);
                }
                mainViewModel?.AddLogInfo("Processing result loop finished.", showDateTime: true);
                return result;
            }
            else
            {
                // The list gets exactly one entry; it is the shape the provider methods take.
                var mappedResults = new List<MappedResult>();
                //use a copy to get all items, that have no sourceName
                var mappedItems = new List<IMapItem>(mapping.MapItems);

                //Generate and set the values of the MapItems with sourceName that are generated by this program (result properties).
                IMapItem pdfReportMapItem = null;
                // Only items with no SourceName but with a ValueProperty are filled here. The list
                // is a copy, but its items are the same objects as in mapping.MapItems, so setting
                // m.Value also changes the mapping and the defaultValues list built later.
                foreach (var m in mappedItems.Where(m => string.IsNullOrEmpty(m.SourceName) && !string.IsNullOrEmpty(m.ValueProperty)))
                {
                    Guid resultId;
                    // Matching is case-insensitive through ToLower, so "AppName" and "appname"
                    // both hit; an unknown ValueProperty leaves the item's Value unchanged.
                    switch (m.ValueProperty.ToLower())
                    {
                        case "id":
                            m.Value = ixtaToResult.Id.ToString();
                            break;
                        case "appid":
                            m.Value = ixtaToResult.AppId.ToString();
                            break;
                        case "appname":
                            m.Value = ixtaToResult.AppName;
                            break;
                        case "appversion":
                            m.Value = ixtaToResult.AppVersion;
                            break;
                        case "creatorappversion":
                            m.Value = ixtaToResult.CreatorAppVersion;
                            break;
                        case "timestamp":
                            m.Value = ixtaToResult.TimeStamp.ToString("s");
                            break;
                        case "xmlversion":
                            m.Value = ixtaToResult.XmlVersion;
                            break;
                        case "doneuserid":
                            // CcUser is trimmed and lowercased, DoneUserId only lowercased.
                            // Example: CcUser " USER1 " matches DoneUserId "User1" and yields that
                            // entry's DbUser. When nothing matches, the raw DoneUserId is kept.
                            m.Value = mapping.UserMappings?.FirstOrDefault(u => u.CcUser?.ToLower().Trim() == ixtaToResult.DoneUserId.ToLower())?.DbUser ?? ixtaToResult.DoneUserId;
                            break;
                        case "pdfreport":
                            // A null Id gives an empty string, the parse fails, and resultId stays
                            // Guid.Empty.
                            Guid.TryParse(ixtaToResult.Id.ToString(), out resultId);

                            //get pdf report either from rest service for telvolia portal or from file system
                            var resultReport = await GetResultReport(resultId);
                            // The fallback asks for the same PDF format as raw bytes instead of a
                            // report object.
                            if(resultReport == null)
                            {
                                //compatibility mode for telvolia portal not supporting IResultReport api interface yet

                                try
                                {
                                //get the pdf report bytes
                                    var bytes = await RestService.Instance.GetResult<byte[]>(resultId, ResultFormat.PDF);
                                    // When no bytes arrive, Value keeps whatever it held before.
                                    if (bytes != null)
                                    {
                                        m.Value = Convert.ToBase64String(bytes);
                                    }
                                }
                                catch (Exception ex)
                                {
                                    _mainViewModel.AddLogInfo($@"Cannot get PDF report result bytes for result Id '{resultId}'", LogLevelEnum.Warning);
                                    _mainViewModel.AddLogInfo(ex.Message, LogLevelEnum.Error);
                                }

                                // This break leaves the switch, so the report handling below runs
                                // only when a report object was returned.
                                break;
                            }

                            if (resultReport?.Content != null)
                            {
                                m.Value = Convert.ToBase64String(resultReport.Content);

                                // The filename item copies the Table and Field of the PDF item. It
                                // is held aside and added after the loop, because adding to
                                // mappedItems while the Where above enumerates it would throw
                                // InvalidOperationException. If several items ask for pdfreport,
                                // only the last filename item is kept.
                                if (!string.IsNullOrWhiteSpace(resultReport.Filename))
                                    pdfReportMapItem = new MapItem { ValueProperty = "filename", Value = resultReport.Filename, Table = m.Table, Field = m.Field}; //relation mapping values for .Value are set by name since the content type is byte[]
                            }
                            break;
                        case "json":
                            m.Value = ixtaToResult.ToJson();
                            break;
                    }
                }
                if (pdfReportMapItem != null)
                {
                    mappedItems.Add(pdfReportMapItem);
                }

                //Values for the remaining default and sql mapped items. Not yet set (see above).
                var defaultValues = new List<IMapItem>(mapping.MapItems);
                
                //Go through the mappings and remove default values which will be overwritten by new values.
                mappedItems.Where(m => !string.IsNullOrEmpty(m.SourceName)).ToList().ForEach(n => { defaultValues.RemoveAll(r => r.Table == n.Table); });

                // Given to LinkResults and then to MappedResult together with its output.
                var processedIds = new List<MappedResult>();
                var mr = new MappedResult(
                    LinkResults(inputFields
                        , mappedItems
                        , processedIds
                        , defaultValues
                        , mapping.Relations.ToList()
                        , ixtaToResult.Id.ToString()),
                    processedIds);
                mappedResults.Add(mr);

                // With an empty connection string nothing is written, and the method falls through
                // to the error log and returns false.
                if (!string.IsNullOrEmpty(mapping.Database.ConnectionString))
                {
                    mainViewModel?.AddLogInfo(string.Format("Process result created at {0} from IxtaTo '{1}' with mapping '{2}'. Result Id: {3} ", ixtaToResult.TimeStamp, ixtaToResult.AppName, mapping.Name, ixtaToResult.Id), showDateTime: true);
                    try
                    {
                        var isDataChanged = false;
                        // A result without a task mapping or without a ReferenceId is inserted as
                        // new rows; otherwise it goes through the task update path.
                        if (taskMapping == null || ixtaToResult.ReferenceId == Guid.Empty)
                        {
                            mainViewModel?.AddLogInfo("Inserting record(s) to database...");
                            var dbProvider = new SqlDatabaseProvider(mapping.Database.ConnectionString, mainViewModel, _databases);
                            // The result Id is passed along with the mapped rows.
                            var insertedRecordCount = await dbProvider.InsertRecordAsync(mappedResults, mapping, ixtaToResult.Id.ToString());
                            if (insertedRecordCount > 0)
                                isDataChanged = true;
                            _summary.InsertedRecordCount += insertedRecordCount;
                            mainViewModel?.AddLogInfo(insertedRecordCount + " record(s) inserted.");
                        }
                        else
                        {
                            mainViewModel?.AddLogInfo("Processing task result: Inserting and updating record(s)...");
                            // The task mapping's properties are handed to the provider only on
                            // this update path.
                            var dbProvider = new SqlDatabaseProvider(mapping.Database.ConnectionString, mainViewModel, _databases, GetTaskProperties(taskMapping));
                            var recordCount = await dbProvider.UpdateRecordAsync(mappedResults, mapping, taskMapping, ixtaToResult.ReferenceId, ixtaToResult.Id.ToString());
                            // Index 0 holds updated rows and index 1 inserted rows, as the summary
                            // lines below use them.
                            if (recordCount[0] > 0 || recordCount[1] > 0)
                                isDataChanged = true;
                            _summary.UpdatedRecordCount += recordCount[0];
                            _summary.InsertedRecordCount += recordCount[1];
                            mainViewModel?.AddLogInfo(string.Format("{0} record(s) updated and {1} record(s) inserted.", recordCount[0], recordCount[1]));
                        }

                        // The success marker is an empty file named by the result Id with no
                        // extension. Failed files whose names start with that Id are removed, so a
                        // later success clears older failures.
                        if (isDataChanged)
                        {
                            //create success file for result
                            var successFile = Path.Combine(_mainViewModel.SuccessFolder, ixtaToResult.Id.ToString());
                            if (!File.Exists(successFile))
                            {
                                // File.Create returns an open stream; closing it at once releases
                                // the handle on the empty marker file.
                                File.Create(successFile).Close();
                            }

                            //delete all existing old failed files for result
                            var failedFiles = Directory.GetFiles(_mainViewModel.FailedFolder, ixtaToResult.Id.ToString() + "*").ToArray();
                            foreach (var failedFile in failedFiles)
                            {
                                try 
                                {
                                    // A failed delete is logged and the remaining files are still
                                    // tried.
                                    File.Delete(failedFile);
                                }
                                catch(Exception ex)
                                {
                                    _mainViewModel.AddLogInfo("Cannot delete unprocessed result id file: " + failedFile, LogLevelEnum.Error);
                                    _mainViewModel.AddLogInfo(ex.Message, LogLevelEnum.Error);
                                }
                            }
                        }

                        // This branch also covers calls without a view model. In WorkLocally mode
                        // no portal delete is attempted and the result is just whether rows
                        // changed.
                        if (mainViewModel == null || !mainViewModel.WorkLocally)
                        {
                            if (!isDataChanged)
                                return false;

                            //delete processed result
                            if (mainViewModel != null && !mainViewModel.DeleteAfterProcessing || !ixtaToResult.Id.HasValue)
                                return true;

                            // Called without a view model, so DeleteResultInPortalAsync writes no
                            // log lines for this delete, and its outcome does not change the
                            // returned true.
                            await DeleteResultInPortalAsync((Guid)ixtaToResult.Id);
                            return true;
                        }

                        return isDataChanged;
                    }
                    catch (Exception ex)
                    {
                        mainViewModel?.AddLogInfo(ex.Message, LogLevelEnum.Error);
                        return false;
                    }
                }

                mainViewModel?.AddLogInfo("Cannot insert records to database: invalid sql connection string in mapping configuration!", LogLevelEnum.Error);
                return false;
            }
        }

        /// <summary>
        /// Deletes one result in the portal when RestService.Instance exists and logs only when a
        /// view model is passed. The outcome of the delete is not returned to the caller.
        /// </summary>
        private static async Task DeleteResultInPortalAsync(Guid resultId, MainViewModel mainViewModel = null)
        {
            mainViewModel?.AddLogInfo("Deleting result: " + resultId.ToString());
            // Checked first so that no portal call is made when there is no service instance.
            var deleteSuccess = RestService.Instance != null;
            if (deleteSuccess)
            {
                deleteSuccess = await RestService.Instance?.DeleteResult(resultId);
            }
            if (deleteSuccess)
            {
                mainViewModel?.AddLogInfo("Result: " + resultId.ToString() + " deleted.");
            }
        }
    }
}
