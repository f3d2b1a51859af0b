using System;
using System.Linq;
using System.Collections.Generic;
using System.Threading.Tasks;
using System.Transactions;
using DalnoFen.Interfaces.Pris;
using DalnoFen.Interfaces.Results;
using DalnoFen.Models.Pris;
using DalnoFen.Models.Result;
using DalnoFen.Types;
namespace PellaNia.SyncTool
{
    public partial class ProcessingManager
    {
        /// <summary>
        /// For each result mapping, writes every result of its app (and app version, unless the
        /// mapping takes historical results), one transaction per result. A result whose write
        /// succeeds is removed from notProceededResults.
        /// </summary>
        public async Task ProcessResultsAsync(IList<Mapping> mappings,
            IList<DalnoFen.Models.Result.Result> results,
            MainViewModel mainViewModel,
            Dictionary<Guid?, IResult> notProceededResults)
        {
            foreach (var mapping in mappings)
            {
                var resultsWhichCanBeSynchronized = results.Where(mResult => mapping.MappingType == MappingTypes.Result && mResult.AppId == mapping.AppId && (mapping.HistoricalResults || mapping.AppVersion == mResult.AppVersion));

                foreach (var mResult in resultsWhichCanBeSynchronized)
                {
                    // The task mapping the result answers (its TaskMappingId), looked up across
                    // all mappings. If no mapping matches, taskMapping stays null and is still
                    // passed on to ProcessResultAsync.
                    var taskMapping = mappings.FirstOrDefault(m => m.Id == mResult.TaskMappingId);

                    if (taskMapping != null)
                    {
                        var tableToUpdate = taskMapping.Tables
                            .Where(t => !string.IsNullOrWhiteSpace(t.TaskIdField));

                        foreach (var taskMappingTable in tableToUpdate)
                        {
                            var mappingTable = mapping.Tables.FirstOrDefault(t => t.Name == taskMappingTable.Name);
                            if (mappingTable != null)
                            {
                                // Copies TaskIdField onto the current mapping's table of the same
                                // name. This changes the shared Mapping object, so later results
                                // and later passes also see the new value.
                                mappingTable.TaskIdField = taskMappingTable.TaskIdField;
                            }
                        }
                    }

                    // Saves the counters so that a failed result leaves no partial insert or
                    // update counts behind.
                    var oldInsertedRecordCount = _summary.InsertedRecordCount;
                    var oldUpdatedRecordCount = _summary.UpdatedRecordCount;

                    // Async flow has to be enabled so the ambient transaction survives the await
                    // inside ProcessResultAsync. Disposing the scope without Complete rolls the
                    // writes back.
                    using (var scope = new TransactionScope(TransactionScopeAsyncFlowOption.Enabled))
                    {
                        try
                        {
                            if (!await ProcessResultAsync(mResult,
                                mResult.InputFields.ToList(),
                                mapping,
                                taskMapping,
                                mainViewModel))
                            {
                                _summary.InsertedRecordCount = oldInsertedRecordCount;
                                _summary.UpdatedRecordCount = oldUpdatedRecordCount;
                                _summary.UnsuccessfulProcessedResultCount++;
                                // Skips Complete, so this result's writes are rolled back on
                                // dispose.
                                continue;
                            }
                            scope.Complete();
                            _summary.SuccessfulProcessedResultCount++;

                            if (notProceededResults != null)
                            {
                                if (mResult.Id != null && notProceededResults.ContainsKey(mResult.Id))
                                {
                                    notProceededResults.Remove(mResult.Id);
                                }
                            }
                        }
                        catch (Exception ex)
                        {
                            // On an exception the counters are restored and the result is counted
                            // as unsuccessful. The scope is still not completed, so the writes are
                            // rolled back.
                            _summary.InsertedRecordCount = oldInsertedRecordCount;
                            _summary.UpdatedRecordCount = oldUpdatedRecordCount;
                            _summary.UnsuccessfulProcessedResultCount++;
                            mainViewModel?.AddLogInfo(ex.Message, LogLevelEnum.Error, false, false);
                        }
                    }
                }
            }
        }
    }
}
