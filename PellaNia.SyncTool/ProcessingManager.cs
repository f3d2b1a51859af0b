/*
 * Runs periodic synchronisation of results, data lists and tasks between the portal reached
 * through RestService and SQL databases or local files, driven by one System.Threading.Timer.
 * StartPeriodicSyncWithPortal picks one of four timer callbacks from the WorkLocally,
 * SyncWithPortal and SyncWithDatabase settings, and StopPeriodicSyncWithPortal halts and disposes
 * that timer. Each callback follows the same frame: it returns at once if a run is active,
 * otherwise it creates a fresh Summary, runs its steps in order, and in a finally block clears the
 * flag, logs the summary and raises ProcessCompleted. All steps share _summary, _databases and the
 * MainViewModel, which supplies settings, holds LastSyncTime and LastCheckTime, and receives the
 * log.
 */
using DalnoFen.Interfaces.BriteNex;
using DalnoFen.Interfaces.Results;
using DalnoFen.Models.Designer;
using DalnoFen.Models.Pris;
using DalnoFen.Models.Result;
using DalnoFen.Portal;
using DalnoFen.Types;
using Database = PellaNia.SyncTool.DatabaseObjects.Database;
using System;
using System.Collections.Generic;
using System.Data;
using System.Linq;
using System.Threading;
using System.Threading.Tasks;
using System.Windows;
using System.Windows.Documents;

namespace PellaNia.SyncTool
{
    public partial class ProcessingManager
    {
        /// <summary>
        /// Raised through OnProcessCompleted at the end of every run that gets past the busy check,
        /// including runs that stopped early or threw.
        /// </summary>
        public event EventHandler ProcessCompleted;
        #region privates

        /// <summary>
        /// Set only by the internal constructor; the parameterless constructor leaves it null, and
        /// every sync method reads it.
        /// </summary>
        private readonly MainViewModel _mainViewModel;
        /// <summary>
        /// Period in minutes, copied once at construction, so later changes to CheckPeriod need a
        /// new manager; values below 1 become 10 when the timer starts.
        /// </summary>
        private readonly int _checkPeriod;
        /// <summary>
        /// Null until a start call creates a timer.
        /// </summary>
        private Timer _syncTimer;
        /// <summary>
        /// Replaced by a new empty list each time local mode is started.
        /// </summary>
        private IList<Mapping> _localMappings;
        /// <summary>
        /// Passed to every SqlDatabaseProvider, so one list is shared across mappings and across
        /// runs.
        /// </summary>
        private List<Database> _databases;
        /// <summary>
        /// Replaced at the start of each run; the steps of that run increment its counters.
        /// </summary>
        private Summary _summary;
        /// <summary>
        /// Busy flag: it is set before the first await and cleared in finally, so a timer tick that
        /// arrives while an earlier run is still awaiting returns without doing anything.
        /// </summary>
        private bool _isWorking;

        #endregion

        #region properties

        /// <summary>
        /// The counters of the latest run, or null before any run has started.
        /// </summary>
        internal Summary Summary
        {
            get
            {
                return _summary;
            }
        }

        #endregion

        #region constructors

        /// <summary>
        /// Произвольное создание для запуска ProcessingManager
        /// </summary>
        internal ProcessingManager(MainViewModel mvModel)
        {
            _checkPeriod = mvModel.CheckPeriod;
            _mainViewModel = mvModel;
            _databases = new List<Database>();
        }

        /// <summary>
        /// Для проверки работоспособности
        /// </summary>
        public ProcessingManager()
        {
            _databases = new List<Database>();
        }
        #endregion

        #region public methods


        /// <summary>
        /// Запуск периодической синхронизации результатов
        /// </summary>
        public bool StartPeriodicSyncWithPortal()
        {
            // Converts minutes to milliseconds: a period of 5 gives 300000 ms, while 0 or a
            // negative value falls back to 10 minutes, 600000 ms.
            int checkPeriod = 60000 * (_checkPeriod >= 1 ? _checkPeriod : 10);
            _mainViewModel.AddLogInfo(string.Format("-------- Synchronization started --------"), LogLevelEnum.Info, true);
            _mainViewModel.AddLogInfo(string.Format("Synchronization setting: user {0}@{1}", _mainViewModel.User, _mainViewModel.Domain), LogLevelEnum.Info);
            // Converts back for the log: 300000 / 1000 / 60 = 5.
            _mainViewModel.AddLogInfo(string.Format("Synchronization setting: frequency {0} min", checkPeriod / 1000 / 60), LogLevelEnum.Info);
            var delProp = _mainViewModel.DeleteAfterProcessing ? "on" : "off";
            _mainViewModel.AddLogInfo(string.Format("Synchronization setting: delete result: " + delProp), LogLevelEnum.Info);
            _mainViewModel.AddLogInfo(string.Format("Synchronization setting: last sync: {0}", _mainViewModel.LastSyncTime), LogLevelEnum.Info);
            // Outside local mode, the only callback is SyncTimerElapsed, the portal-driven run
            // that handles results, data lists and tasks together.
            if (_mainViewModel.WorkLocally == false)
            {
                _mainViewModel.AddLogInfo(string.Format("Synchronization setting: work local: off"), LogLevelEnum.Info);
                // A due time of 0 starts the first run at once on a thread-pool thread, then
                // repeats every checkPeriod milliseconds.
                _syncTimer = new Timer(this.SyncTimerElapsed, null, 0, checkPeriod);
            }
            else
            {
                _mainViewModel.AddLogInfo(string.Format("Synchronization setting: work local: on"), LogLevelEnum.Info);
                _mainViewModel.AddLogInfo("Synchronization setting: work folder: " + _mainViewModel.WorkFolder, LogLevelEnum.Info);
                _localMappings = new List<Mapping>();
                // Both flags together are tested first, then each flag alone. If neither is set,
                // no timer is created, yet the method still returns true.
                if (_mainViewModel.SyncWithPortal && _mainViewModel.SyncWithDatabase)
                {
                    _mainViewModel.AddLogInfo(string.Format("Synchronization setting: sync with cloud: on"), LogLevelEnum.Info);
                    _mainViewModel.AddLogInfo(string.Format("Synchronization setting: sync with database: on"), LogLevelEnum.Info);
                    _syncTimer = new Timer(this.SyncWithPortalAndDatabaseTimerElapsed, null, 0, checkPeriod);
                }
                else if (_mainViewModel.SyncWithPortal)
                {
                    _mainViewModel.AddLogInfo(string.Format("Synchronization setting: sync with cloud: on"), LogLevelEnum.Info);
                    _mainViewModel.AddLogInfo(string.Format("Synchronization setting: sync with database: off"), LogLevelEnum.Info);
                    _syncTimer = new Timer(this.SyncWithPortalTimerElapsed, null, 0, checkPeriod);
                }
                else if (_mainViewModel.SyncWithDatabase)
                {
                    _mainViewModel.AddLogInfo(string.Format("Synchronization setting: sync with cloud: off"), LogLevelEnum.Info);
                    _mainViewModel.AddLogInfo(string.Format("Synchronization setting: sync with database: on"), LogLevelEnum.Info);
                    _syncTimer = new Timer(this.SyncWithDatabaseTimerElapsed, null, 0, checkPeriod);
                }
            }
            _mainViewModel.AddLogInfo(string.Format("-----------------------------------------"), LogLevelEnum.Info);
            return true;
        }

        /// <summary>
        /// Остановка периодической синхронизации результатов
        /// </summary>
        public void StopPeriodicSyncWithPortal()
        {
            // Change(-1, -1) stops further ticks before Dispose. A run already in progress keeps
            // going and still raises ProcessCompleted.
            _syncTimer?.Change(-1, -1);
            _syncTimer?.Dispose();
            _mainViewModel.AddLogInfo(string.Format("-------- Synchronization stopped --------"), LogLevelEnum.Info, true, true);
        }

        #endregion

        #region private methods

        /// <summary>
        /// Fetches all mappings, keeps those of DataList type, and for each one reads the items
        /// from its SQL database. When the hash of those items equals the stored DataListHash, the
        /// list is counted as unchanged; otherwise the portal list's items are replaced and
        /// uploaded. A failure in one mapping is counted as unprocessed and does not stop the rest.
        /// _summary must already be set by the calling run.
        /// </summary>
        private async Task UpdateDataListsAsync()
        {
            IList<Mapping> dataListMappings = null;

            try
            {
                // This is a separate fetch from the caller's mapping list, made with
                // DateTimeOffset.MinValue as the time argument.
                dataListMappings = (await RestService.Instance.GetAllMappings<Mapping>(DateTimeOffset.MinValue)).Where(m => m.MappingType == MappingTypes.DataList).ToList();
            }
            catch (Exception ex)
            {
                _mainViewModel.AddLogInfo(ex.Message, LogLevelEnum.Error);
            }

            // When the fetch fails, the error is logged and no data list counter changes.
            if (dataListMappings == null)
            {
                return;
            }

            foreach (var mapping in dataListMappings)
            {
                try
                {
                    _mainViewModel.AddLogInfo(string.Format("Processing data list mapping '{0}'", mapping.Name), LogLevelEnum.Info, true);

                    var sqlDatabaseProvider = new SqlDatabaseProvider(mapping.Database.ConnectionString, _mainViewModel, _databases);
                    var ds = await sqlDatabaseProvider.GetDataListItemsAsync(mapping);

                    // A matching hash means the database items equal what was last uploaded, so
                    // the list counts as processed but not updated.
                    if (EncryptionHelper.VerifyDataListHash(ds, mapping.DataListMapping.DataListHash))
                    {
                        _summary.NotUpdatedDataListCount++;
                        _summary.ProcessedDataListCount++;
                        _mainViewModel.AddLogInfo(string.Format("Data list '{0}' is up to date.", mapping.Name), LogLevelEnum.Info);
                        continue;
                    }

                    // A missing id is treated as Guid.Empty: the list is counted only as
                    // unprocessed, without a log line.
                    var dataListId = mapping.DataListMapping.DataListId ?? Guid.Empty;
                    if (dataListId == Guid.Empty)
                    {
                        ++_summary.UnprocessedDataListCount;
                        continue;
                    }

                    var dataList = await RestService.Instance.GetDataList<DataList>(dataListId);
                    if (dataList == null)
                    {
                        ++_summary.UnprocessedDataListCount;
                        continue;
                    }

                    // Clearing before adding replaces the whole list, so items no longer in the
                    // database also disappear from the portal copy.
                    dataList.Items.Clear();

                    foreach (var item in ds)
                    {
                        dataList.Items.Add(item);
                    }

                    await RestService.Instance.UpdateDataList(dataList);
                    // The counters move only after the upload returns; a throwing upload lands in
                    // the catch and counts as unprocessed instead.
                    _summary.UpdatedDataListCount++;
                    _summary.ProcessedDataListCount++;
                    _mainViewModel.AddLogInfo(string.Format("Data list '{0}' was updated.", dataList.Name), LogLevelEnum.Info);
                }
                catch (Exception ex)
                {
                    _summary.UnprocessedDataListCount++;
                    _mainViewModel.AddLogInfo(ex.Message, LogLevelEnum.Error);
                }
            }
        }

        /// <summary>
        /// Synchronization timer Elapsed
        /// </summary>
        private async void SyncTimerElapsed(object state)
        {
            // Full portal run: it checks mappings, updates data lists, retries earlier failed
            // results, downloads and processes new results per app, advances LastSyncTime, then
            // saves database tasks to files and publishes them.
            if (_isWorking)
                return;

            // The new Summary is created before the flag is set, and the finally block always logs
            // it.
            _summary = new Summary();
            _isWorking = true;

            try
            {
                _mainViewModel.AddLogInfo("---- Synchronization run started  ----", LogLevelEnum.Info, true);

                #region get mappings

                _mainViewModel.AddLogInfo("Checking mappings...", LogLevelEnum.Info);
                IList<Mapping> mappings = await RestService.Instance.GetAllMappings<Mapping>(DateTimeOffset.MinValue);
                _summary.DownloadedMappingCount = mappings.Count;
                // Returning from inside the try still runs the finally block, so an empty mapping
                // list still produces a summary and the event.
                if (mappings.Count == 0)
                {
                    _mainViewModel.AddLogInfo("Process is canceled: no mappings found!", LogLevelEnum.Warning);
                    return;
                }
                else
                {
                    // Only the Result, Task and DataList types are counted in these log lines.
                    _mainViewModel.AddLogInfo(string.Format("{0} result mapping(s) found.", mappings.Count(m => m.MappingType == MappingTypes.Result)), LogLevelEnum.Info);
                    _mainViewModel.AddLogInfo(string.Format("{0} task mapping(s) found.", mappings.Count(m => m.MappingType == MappingTypes.Task)), LogLevelEnum.Info);
                    _mainViewModel.AddLogInfo(string.Format("{0} data list mapping(s) found.", mappings.Count(m => m.MappingType == MappingTypes.DataList)), LogLevelEnum.Info);
                }

                #endregion

                #region update data lists
                {
                    _mainViewModel.AddLogInfo("Updating data lists...", LogLevelEnum.Info, true);

                    // Data lists are refreshed before any result is processed in this run.
                    await UpdateDataListsAsync();

                    _mainViewModel.AddLogInfo("Data lists update finished.", LogLevelEnum.Info, true);
                }
                #endregion

                #region process unprocessed

                _mainViewModel.AddLogInfo("Checking previously failed results...", LogLevelEnum.Info, true);

                // Results from earlier failed runs are retried first, against the same mapping
                // list as the new results.
                List<Result> unprocessedResults = await GetUnprocessedResultsAsync();
                if (unprocessedResults.Count > 0)
                {
                    _mainViewModel.AddLogInfo("Processing previously failed result(s):", LogLevelEnum.Info, true);
                    await ProcessResultsAsync(unprocessedResults, mappings);
                    _mainViewModel.AddLogInfo("Processing previously failed result(s) finished.", LogLevelEnum.Info, true);
                }
                #endregion

                #region get all result IDs
                try
                {
                    // Any stored time before the year 2000 counts as never synced. For example, a
                    // default DateTime, year 1, becomes DateTimeOffset.MinValue so every result is
                    // listed.
                    DateTimeOffset lastSyncTime = _mainViewModel.LastSyncTime.Year < 2000 ? DateTimeOffset.MinValue : new DateTimeOffset(_mainViewModel.LastSyncTime);
                    // Starts at the stored value and only moves forward, to the newest timestamp
                    // among the results processed in this run.
                    DateTime newSyncTime = _mainViewModel.LastSyncTime;
                    // Distinct ids give one ListAllResults call per app; they also keep the
                    // dictionary Add below free of duplicate keys.
                    List<Guid> appIds = mappings.Select(m => m.AppId).Distinct().ToList();

                    _mainViewModel.AddLogInfo(string.Format("Checking new results for {0} apps...", appIds.Count), LogLevelEnum.Info, true);

                    // Recorded before any download, so it changes even if every app fails.
                    _mainViewModel.LastCheckTime = DateTime.Now;

                    // get all result ID since LastSyncTime
                    var resultIdsFromAllApps = new Dictionary<Guid, IList<Result>>();

                    foreach (Guid appId in appIds)
                    {
                        try
                        {
                            _mainViewModel.AddLogInfo(string.Format("Check results for appId {0} since {1}", appId, lastSyncTime), LogLevelEnum.Debug, true);
                            var results = await RestService.Instance.ListAllResults<Result>(appId, lastSyncTime);
                            _mainViewModel.AddLogInfo(string.Format("{0} results found.", results.Count), LogLevelEnum.Debug);
                            // An app whose listing throws is left out of the dictionary; the other
                            // apps still go ahead.
                            resultIdsFromAllApps.Add(appId, results);
                        }
                        catch (Exception ex)
                        {
                            _mainViewModel.AddLogInfo("Exception: " + ex.Message, LogLevelEnum.Error);
                            _mainViewModel.AddLogInfo("StackTrace: " + ex.StackTrace, LogLevelEnum.Debug);
                        }
                    }
                    #endregion

                    #region process list of results
                    foreach (KeyValuePair<Guid, IList<Result>> pair in resultIdsFromAllApps)
                    {
                        IList<Result> results = pair.Value;
                        if (results.Count > 0)
                        {
                            _mainViewModel.AddLogInfo(string.Format("Downloading results for appId {0} ...", pair.Key), LogLevelEnum.Debug, true);
                            foreach (Result result in results)
                            {
                                // A result with a null Id becomes Guid.Empty and is skipped on the
                                // next check.
                                Guid resultId = result.Id ?? Guid.Empty;

                                _mainViewModel.AddLogInfo(string.Format("Downloading result with Id {0} ...", resultId), LogLevelEnum.Debug, true);
                                if (resultId == Guid.Empty)
                                {
                                    _mainViewModel.AddLogInfo(string.Format("Result Id {0} is empty!", resultId), LogLevelEnum.Debug);
                                    continue;
                                }
                                // Results for which IsUnprocessedResult returns false are skipped
                                // as already handled.
                                if (!IsUnprocessedResult(resultId, true))
                                {
                                    _mainViewModel.AddLogInfo("Result will not be processed: it was processed already.", LogLevelEnum.Debug);
                                    continue;
                                }
                                try
                                {
                                    Result r = await RestService.Instance.GetResult<Result>(resultId, ResultFormat.Original);
                                    _mainViewModel.AddLogInfo("Result successfully downloaded.", LogLevelEnum.Debug);
                                    // Results not yet sent are skipped and do not move
                                    // newSyncTime.
                                    if (!r.IsSend)
                                    {
                                        _mainViewModel.AddLogInfo("Result will not be processed: not sent yet.", LogLevelEnum.Debug);
                                        continue;
                                    }
                                    _mainViewModel.AddLogInfo("Processing result...", LogLevelEnum.Info, true);
                                    // Wrapping the single result lets it go through the same
                                    // failure reporting as the batch retry.
                                    await ProcessResultsAsync(new List<Result>() { r }, mappings);
                                    _mainViewModel.AddLogInfo(string.Format("Processing result with Id {0} finished.", resultId), LogLevelEnum.Info, true);
                                    // The timestamp is converted to local time so it matches
                                    // the stored local value.
                                    if (r.TimeStamp.LocalDateTime > newSyncTime)
                                    {
                                        newSyncTime = r.TimeStamp.LocalDateTime;
                                    }
                                }
                                catch (Exception ex)
                                {
                                    _mainViewModel.AddLogInfo(string.Format("Result Id: {0}, Exception: {1}", resultId, ex.Message), LogLevelEnum.Error);
                                    _mainViewModel.AddLogInfo("StackTrace: " + ex.StackTrace, LogLevelEnum.Debug);
                                }
                            }
                        }
                    }

                    // Written once after all apps are done. If the enclosing try throws first, the
                    // stored sync time stays unchanged.
                    _mainViewModel.LastSyncTime = newSyncTime;
                }
                catch (Exception ex)
                {
                    _mainViewModel.AddLogInfo(ex.Message, LogLevelEnum.Error);
                }

                #endregion process list of results

                // Tasks read from the database are written to files; publishing from files runs
                // even when no tasks were read.
                List<DalnoFen.Models.Tasks.Task> tasks = await GetTasksFromDatabaseAsync(mappings);
                if (tasks.Count > 0)
                {
                    SaveTasksToFiles(tasks, false);
                }
                await PublishTasksFromFilesAsync(false, false);
            }
            catch (Exception ex)
            {
                _mainViewModel.AddLogInfo(ex.Message, LogLevelEnum.Error);
            }
            finally
            {
                // The flag is cleared before the summary is logged.
                _isWorking = false;
                _mainViewModel.AddLogInfo(_summary.GetSummary(), _summary.ErrorsOccured ? LogLevelEnum.Error : LogLevelEnum.Info, true);
                _mainViewModel.AddLogInfo("---- Synchronization run finished ----", LogLevelEnum.Info, true);

                OnProcessCompleted(EventArgs.Empty);
            }
        }

        /// <summary>
        /// Обработка результатов с отчётом о необработанных
        /// </summary>
        private async Task ProcessResultsAsync(IList<Result> results, IList<Mapping> mappings)
        {
            // Builds a dictionary of the results keyed by Id, skipping null and repeated ids, and
            // passes it to the four-argument ProcessResultsAsync. Whatever is still in the
            // dictionary afterwards is logged as failed, and IncreaseFailedResultIdFileNumber is
            // called for each of those ids. Results without an Id never enter the dictionary, so
            // they are never reported here.
            try
            {
                var notProceededResults = new Dictionary<Guid?, IResult>();
                foreach (Result result in results)
                {
                    if (result.Id.HasValue && !notProceededResults.ContainsKey(result.Id))
                    {
                        notProceededResults.Add(result.Id, result);
                    }
                }

                await ProcessResultsAsync(mappings, results, _mainViewModel, notProceededResults);

                if (notProceededResults.Count > 0)
                {
                    _mainViewModel.AddLogInfo(string.Format("{0} result(s) was not processed or processed with errors:", notProceededResults.Count), LogLevelEnum.Warning, true);
                    foreach (KeyValuePair<Guid?, IResult> pair in notProceededResults)
                    {
                        IResult failedResult = pair.Value;
                        // Decides which message to log. For example, a result from app A version
                        // 2, when the only Result mappings are for A version 1, gets the "No
                        // mapping found" message.
                        bool hasMapping = mappings.Any(m => m.AppId == failedResult.AppId && m.AppVersion == failedResult.AppVersion && m.MappingType == MappingTypes.Result);
                        string message = hasMapping
                            ? string.Format("\tResult from IxtaTo '{0}', result time: {1}, result ID: {2}", failedResult.AppName, failedResult.TimeStamp, pair.Key)
                            : string.Format("\tNo mapping found for result from IxtaTo '{0}', result time: {1}, result ID: {2}", failedResult.AppName, failedResult.TimeStamp, pair.Key);
                        _mainViewModel.AddLogInfo(message, LogLevelEnum.Warning);
                        // ToString on the Guid? key gives the plain Guid text.
                        IncreaseFailedResultIdFileNumber(pair.Key.ToString());
                    }
                }
            }
            catch (Exception ex)
            {
                // Exceptions are logged and swallowed, so the calling loop goes on with the next
                // result.
                _mainViewModel.AddLogInfo(ex.Message, LogLevelEnum.Error);
            }
        }

        /// <summary>
        /// Local mode with both targets: portal sync, database sync, publishing of task files, then
        /// data lists from files, in that order. An exception in one step skips the steps after it.
        /// </summary>
        private async void SyncWithPortalAndDatabaseTimerElapsed(object state)
        {
            if (_isWorking)
                return;

            _summary = new Summary();
            _isWorking = true;

            try
            {
                _mainViewModel.AddLogInfo("---- Synchronization run started  ----", LogLevelEnum.Info, true);

                await SyncWithPortalAsync();
                await SyncWithDatabaseAsync();
                await PublishTasksFromFilesAsync(true, true);
                await UpdateDataListsFromFilesAsync();
            }
            catch (Exception ex)
            {
                _mainViewModel.AddLogInfo(ex.Message, LogLevelEnum.Error);
            }
            finally
            {
                _isWorking = false;
                _mainViewModel.AddLogInfo(_summary.GetSummary(), _summary.ErrorsOccured ? LogLevelEnum.Error : LogLevelEnum.Info, true);
                _mainViewModel.AddLogInfo("---- Synchronization run finished ----", LogLevelEnum.Info, true);

                OnProcessCompleted(EventArgs.Empty);
            }
        }


        /// <summary>
        /// Local mode with the portal target only; it uses the same busy, summary and event frame
        /// as the other callbacks.
        /// </summary>
        private async void SyncWithPortalTimerElapsed(object state)
        {
            if (_isWorking)
                return;

            _summary = new Summary();
            _isWorking = true;

            try
            {
                _mainViewModel.AddLogInfo("---- Synchronization run started  ----", LogLevelEnum.Info, true);

                await SyncWithPortalAsync();
            }
            catch (Exception ex)
            {
                _mainViewModel.AddLogInfo(ex.Message, LogLevelEnum.Error);
            }
            finally
            {
                _isWorking = false;
                _mainViewModel.AddLogInfo(_summary.GetSummary(), _summary.ErrorsOccured ? LogLevelEnum.Error : LogLevelEnum.Info, true);
                _mainViewModel.AddLogInfo("---- Synchronization run finished ----", LogLevelEnum.Info, true);

                OnProcessCompleted(EventArgs.Empty);
            }
        }

        /// <summary>
        /// Local mode with the database target only; it uses the same busy, summary and event
        /// frame.
        /// </summary>
        private async void SyncWithDatabaseTimerElapsed(object state)
        {
            if (_isWorking)
                return;

            _summary = new Summary();
            _isWorking = true;

            try
            {
                _mainViewModel.AddLogInfo("---- Synchronization run started  ----", LogLevelEnum.Info, true);

                await SyncWithDatabaseAsync();
                // LastCheckTime is updated only when the database sync finishes without throwing.
                _mainViewModel.LastCheckTime = DateTime.Now;
            }
            catch (Exception ex)
            {
                _mainViewModel.AddLogInfo(ex.Message, LogLevelEnum.Error);
            }
            finally
            {
                _isWorking = false;
                _mainViewModel.AddLogInfo(_summary.GetSummary(), _summary.ErrorsOccured ? LogLevelEnum.Error : LogLevelEnum.Info, true);
                _mainViewModel.AddLogInfo("---- Synchronization run finished ----", LogLevelEnum.Info, true);

                OnProcessCompleted(EventArgs.Empty);
            }

        }

        #endregion


    }
}
