/*
 * Reads task rows from the configured database tables, turns each into a portal Task, writes the
 * tasks as files in the tasks folder and then publishes those files. GetTasksFromDatabaseAsync
 * makes two passes over each mapping's tables for the mapping's date range: the first writes
 * encrypted .pris files for rows that already carry a portal task id, and the second writes plain
 * .json files with fresh reference ids for every row holding TaskData. Both passes build tasks
 * through CreateTask, which folds the row's TaskData properties and data entries into a Task and
 * returns null on any exception. PublishTasksFromFilesAsync then reads the folder oldest-first,
 * updates or adds each task through the portal, and archives or deletes each file it handled. The
 * shared _summary counters record how many tasks failed to be created or published.
 */
using PellaNia.SyncTool.MappingObjects;
using DalnoFen.Interfaces;
using DalnoFen.Interfaces.Pris;
using DalnoFen.Interfaces.Tasks;
using DalnoFen.Models;
using DalnoFen.Models.Pris;
using DalnoFen.Models.Tasks;
using DalnoFen.Portal;
using DalnoFen.Types;
using Newtonsoft.Json;
using Database = PellaNia.SyncTool.NamedConnectionDatabase;
using System;
using System.Collections.Generic;
using System.Data;
using System.Drawing;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Text.RegularExpressions;
using System.Threading.Tasks;

namespace PellaNia.SyncTool
{
    public partial class ProcessingManager
    {
        /// <summary>
        /// Retrieves Tasks from database.
        /// </summary>
        /// <returns></returns>
        public async Task<List<DalnoFen.Models.Tasks.Task>> GetTasksFromDatabaseAsync(IList<Mapping> mappings)
        {
            // Only tasks built in the second pass go into this list; the first pass writes files
            // but adds nothing here.
            var unPublishedTasks = new List<DalnoFen.Models.Tasks.Task>();

            // First, retrieve all ANSWERED tasks from processIntegrationTool database
            foreach (Mapping mapping in mappings)
            {
                _mainViewModel.AddLogInfo($"Retrieving answered tasks for IxtaTo '{mapping.AppName}' from database...", LogLevelEnum.Info, false, true);

                // A mapping can list several tables, and all of them are queried with the same
                // mapping condition, so the TimeStampField column has to exist in each one.
                foreach (var table in mapping.Tables)
                {
                    // The From and To dates are bound as parameters. Both passes build this same
                    // query, so each row in the date range is read by both of them.
                    var sqlCommand = $"SELECT * FROM {table.Name}" +
                        $" WHERE CAST({mapping.mappingCondition?.TimeStampField} AS DATE) BETWEEN @0 AND @1";

                    // Get all entries from database
                    DataTable dataTable;

                    // A connection is opened and disposed for each query and each update, so no
                    // connection stays open across the awaits or the file writes that follow.
                    using (Database db = new Database("MyConnection"))
                    {
                        db.CommandTimeout = 600;

                        // The parameters are From and To with their time part removed. For
                        // example, a From value at 15:30 on some day becomes midnight of that day.
                        // Because the column is also cast to a date, BETWEEN includes rows stamped
                        // at any time on either end day.
                        dataTable = await db.FetchDataTableAsync(sqlCommand, mapping.mappingCondition?.From.Date, mapping.mappingCondition?.To.Date);
                    }

                    // For each entry found create a task
                    foreach (DataRow dataRow in dataTable.Rows)
                    {
                        // The TaskData field must hold a TaskData object; a row without one is
                        // skipped, as in the second pass.
                        if (dataRow[mapping.TaskMapping.TaskDataField] == DBNull.Value) continue;

                        // The cast requires the column to hold a TaskData instance as returned by
                        // the database layer. Any other value throws InvalidCastException, and
                        // nothing in this method catches it.
                        var taskData = (TaskData)dataRow[mapping.TaskMapping.TaskDataField];

                        // The primary key is kept as text and later passed as the parameter of the
                        // UPDATE that marks this row.
                        string externalTaskId = dataRow[table.PrimaryKeyField].ToString();

                        // A null ReferenceId gets a fresh one, so each such row has its own file name.
                        var task = CreateTask(taskData, mapping, dataRow["ReferenceId"] == DBNull.Value ? Guid.NewGuid() : (Guid)dataRow["ReferenceId"]);
                        // CreateTask returns null when it catches an exception; it has logged it.
                        if (task == null)
                        {
                            // A row whose task could not be built is counted here and left
                            // unmarked in the database, and no file is written for it.
                            _summary.NotCreatedTaskCount++;
                            continue;
                        }

                        // The stored portal id decides below whether this pass writes anything.
                        // Rows still lacking an id are built and then dropped.
                        task.Id = dataRow["PortalTaskId"] == DBNull.Value ? default(Guid?) : (Guid)dataRow["PortalTaskId"];

                        // Null columns leave the persist times unset instead of failing on the
                        // cast.
                        task.StartPersist = dataRow["TaskStartPersist"] == DBNull.Value ? default(DateTimeOffset?) : (DateTimeOffset)dataRow["TaskStartPersist"];

                        task.EndPersist = dataRow["TaskEndPersist"] == DBNull.Value ? default(DateTimeOffset?) : (DateTimeOffset)dataRow["TaskEndPersist"];

                        // Serialize task object to json string
                        string json = task.ToJson();

                        //check if task is published
                        if (task.Id != null)
                        {
                            //Then add answered task reference ids to database
                            using (Database db = new Database("MyConnection"))
                            {
                                db.CommandTimeout = 600;

                                // The row is marked exported and given the task's reference id.
                                // This is the same Guid used as the file name written below, so
                                // the row and the file can be matched.
                                await db.ExecuteAsync($"Update {table.Name}" +
                                                      $" Set PrisExported = 1, TaskReferenceId = @0 where {table.PrimaryKeyField} = @1", task.ReferenceId.ToString(), externalTaskId);
                            }

                            // Tasks with a portal id are stored encrypted under the .pris
                            // extension. PublishTasksFromFilesAsync decrypts them with the same
                            // EncryptionPassword and, because Id is set, sends them as updates.
                            var encryptedJson = EncryptionHelper.Encrypt(json, _mainViewModel.EncryptionPassword);

                            //Create Task file serialized to json format and save it in the Tasks folder
                            File.WriteAllText($"{_mainViewModel.TasksFolder}/{task.ReferenceId}.pris", encryptedJson);
                            _mainViewModel.AddLogInfo($"Task created with reference ID {task.ReferenceId}!", LogLevelEnum.Info, false, true);
                        }
                    }

                    _mainViewModel.AddLogInfo($"Retrieving answered tasks for IxtaTo '{mapping.AppName}' from database finished.", LogLevelEnum.Info, true, true);
                }
            }

            // Then, retrieve all NOT PUBLISHED tasks from processIntegrationTool database
            foreach (Mapping mapping in mappings)
            {
                _mainViewModel.AddLogInfo($"Retrieving unpublished tasks for IxtaTo '{mapping.AppName}' from database...", LogLevelEnum.Info, false, true);

                foreach (var table in mapping.Tables)
                {
                    var sqlCommand = $"SELECT * FROM {table.Name}" +
                        $" WHERE CAST({mapping.mappingCondition?.TimeStampField} AS DATE) BETWEEN @0 AND @1";

                    // Get all entries from database
                    DataTable dataTable;

                    using (Database db = new Database("MyConnection"))
                    {
                        db.CommandTimeout = 600;

                        dataTable = await db.FetchDataTableAsync(sqlCommand, mapping.mappingCondition?.From.Date, mapping.mappingCondition?.To.Date);
                    }

                    // For each entry found create a task
                    foreach (DataRow dataRow in dataTable.Rows)
                    {
                        // First check if a publishable task exists in this database row
                        if (dataRow[mapping.TaskMapping.TaskDataField] == DBNull.Value) continue;

                        var taskData = (TaskData)dataRow[mapping.TaskMapping.TaskDataField];

                        string externalTaskId = dataRow[table.PrimaryKeyField].ToString();

                        // Every row gets a brand-new reference id here, whatever its ReferenceId
                        // column holds. No portal id is copied in, so the publisher adds the task
                        // to the portal as new.
                        var task = CreateTask(taskData, mapping, Guid.NewGuid());

                        if (task == null)
                        {
                            _summary.NotCreatedTaskCount++;
                            continue;
                        }

                        // A task without data entries has no last entry to keep.
                        if (task.Data.Count > 0)
                            task.Data.Last().CanDelete = false;

                        task.StartPersist = dataRow["TaskStartPersist"] == DBNull.Value ? default(DateTimeOffset?) : (DateTimeOffset)dataRow["TaskStartPersist"];

                        task.EndPersist = dataRow["TaskEndPersist"] == DBNull.Value ? default(DateTimeOffset?) : (DateTimeOffset)dataRow["TaskEndPersist"];

                        //Then add unpublished task reference ids to database
                        using (Database db = new Database("MyConnection"))
                        {
                            db.CommandTimeout = 600;

                            // This update runs before the file is written, so TaskReferenceId in
                            // the row already names the .json file created next.
                            await db.ExecuteAsync($"Update {table.Name}" +
                                                  $" Set PrisExported = 1, TaskReferenceId = @0 where {table.PrimaryKeyField} = @1", task.ReferenceId.ToString(), externalTaskId);
                        }

                        // Serialize task object to json string
                        string json = task.ToJson();

                        //Create Task file serialized to json format and save it in the Tasks folder
                        File.WriteAllText($"{_mainViewModel.TasksFolder}/{task.ReferenceId}.json", json);

                        _mainViewModel.AddLogInfo($"Unpublished Task created with reference ID {task.ReferenceId}!", LogLevelEnum.Info, false, true);

                        // The returned list holds the same Task objects that were written to disk,
                        // in the order their rows were read.
                        unPublishedTasks.Add(task);
                    }

                    _mainViewModel.AddLogInfo($"Retrieving unpublished tasks for IxtaTo '{mapping.AppName}' from database finished.", LogLevelEnum.Info, true, true);
                }
            }

            // Then publish all new tasks and tasks with is there is response found
            await PublishTasksFromFilesAsync();

            // Publishing works on copies read back from the files. These objects therefore do not
            // carry the portal ids that publishing assigns.
            return unPublishedTasks;
        }

        /// <summary>
        /// Creates task for a mapping.
        /// </summary>
        /// <param name="mapping">Mapping which task belongs to.</param>
        /// <param name="referenceId">The id which the task is identified with when retrieved from databse.</param>
        /// <param name="taskId">The portal task id.</param>
        /// <returns></returns>
        private DalnoFen.Models.Tasks.Task CreateTask(TaskData taskData, IMapping mapping, Guid referenceId, Guid? taskId = null)
        {
            // All the steps below, including every parse, run inside one try. Any failure yields
            // null instead of a partly built task.
            try
            {
                // Id stays null unless taskId is given, and both calls in this file leave it out.
                // Version starts as "3", and a "version" property can override it.
                var task = new DalnoFen.Models.Tasks.Task()
                {
                    Id = taskId,
                    AppId = mapping.AppId,
                    TaskMappingId = mapping.Id,
                    ReferenceId = referenceId,
                    AppTitle = mapping.AppName,
                    CreatedAt = DateTimeOffset.Now,
                    ModifiedAt = DateTimeOffset.Now,
                    TimeStamp = DateTimeOffset.Now,
                    Priority = Prio.Normal,
                    Version = "3"
                };

                // The primary key value is looked up only for the log line below. It is null if
                // the mapping's task table is not in Tables or the properties lack that field.
                var primaryKeyField = mapping.Tables.FirstOrDefault(t => t.Name == mapping.TaskMapping.Table)?.PrimaryKeyField;
                var primaryKeyValue = taskData.TaskProperties.FirstOrDefault(x => x.Name == primaryKeyField)?.Value;

                _mainViewModel?.AddLogInfo(
                            $"Creating task for IxtaTo: '{mapping.AppName}' with mapping '{mapping.Name}'. Table: {mapping.TaskMapping.Table}, primary key: {primaryKeyValue}",
                            LogLevelEnum.Info,
                            false,
                            false);

                // Property names are matched case-insensitively through ToLower. Unknown names are
                // ignored, and blank values never overwrite the defaults set above.
                foreach (var prop in taskData.TaskProperties)
                {
                    if (string.IsNullOrWhiteSpace(prop.Value))
                    {
                        continue;
                    }

                    switch (prop.Name.ToLower())
                    {
                        case "name": task.Name = prop.Value;
                            break;

                        case "foreignkey": task.ForeignKey = prop.Value;
                            break;

                        case "version": task.Version = prop.Value;
                            break;

                        // Guid.Parse throws on text that is not a Guid. The outer catch then logs
                        // it, and the whole task becomes null.
                        case "parentid": task.ParentId = Guid.Parse(prop.Value);
                            break;

                        case "status":
                            // Enum names are matched ignoring case. An unknown status leaves
                            // Status at its default instead of failing.
                            if (Enum.TryParse(prop.Value, true, out State status))
                            {
                                task.Status = status;
                            }
                            break;

                        case "deadline":
                            // The parse uses the current culture, and its result is assigned even
                            // when parsing fails, which leaves DeadLine at the DateTime default.
                            DateTime.TryParse(prop.Value, out DateTime deadLine);
                            task.DeadLine = deadLine;
                            break;

                        case "priority":
                            if (Enum.TryParse(prop.Value, true, out Prio priority))
                            {
                                task.Priority = priority;
                            }
                            break;

                        case "user":
                            // The user is accepted only if some user mapping has the same CcUser,
                            // and the assigned value is that mapping's CcUser. A missing
                            // UserMappings list or an unmapped name leaves User unset.
                            var user = mapping.UserMappings?.FirstOrDefault(u => u.CcUser == prop.Value)?.CcUser;
                            if (user != null)
                            {
                                task.User = user;
                            }
                            break;

                        case "info": task.Info = prop.Value;
                            break;
                    }
                }

                // Create waypoint
                if (taskData.TaskDataEntries.Exists(de => de.SqlDataType == typeof(Waypoint)))
                {
                    // The loop walks a copy made by ToList, because entries are removed from
                    // TaskDataEntries inside it.
                    foreach (var dataEntry in taskData.TaskDataEntries.Where(de => de.SqlDataType == typeof(Waypoint)).ToList())
                    {
                        var waypoint = new Waypoint();

                        // Component values are looked up by IndexName across the whole entry list,
                        // and commas are turned into dots before the invariant parse. For example,
                        // "12,5" becomes "12.5" and parses to 12.5. A missing entry gives null,
                        // TryParse fails, and the property keeps its default.
                        if (double.TryParse(taskData.TaskDataEntries.FirstOrDefault(de => de.IndexName == "Accuracy")?.Value.Replace(",", "."), NumberStyles.Float, CultureInfo.InvariantCulture, out double accuracy))
                        {
                            waypoint.Accuracy = accuracy;
                        }

                        if (double.TryParse(taskData.TaskDataEntries.FirstOrDefault(de => de.IndexName == "Altitude")?.Value.Replace(",", "."), NumberStyles.Float, CultureInfo.InvariantCulture, out double altitude))
                        {
                            waypoint.Altitude = altitude;
                        }

                        if (double.TryParse(taskData.TaskDataEntries.FirstOrDefault(de => de.IndexName == "Latitude")?.Value.Replace(",", "."), NumberStyles.Float, CultureInfo.InvariantCulture, out double latitude))
                        {
                            waypoint.Latitude = latitude;
                        }

                        if (double.TryParse(taskData.TaskDataEntries.FirstOrDefault(de => de.IndexName == "Longitude")?.Value.Replace(",", "."), NumberStyles.Float, CultureInfo.InvariantCulture, out double longitude))
                        {
                            waypoint.Longitude = longitude;
                        }

                        if (DateTime.TryParse(taskData.TaskDataEntries.FirstOrDefault(de => de.IndexName == "TimeStamp")?.Value, CultureInfo.InvariantCulture, DateTimeStyles.None, out DateTime timeStamp))
                        {
                            // A parsed year of 1 is treated as an empty timestamp and skipped. The
                            // DateTime has unspecified kind, so the DateTimeOffset constructor
                            // applies the local offset.
                            if (timeStamp.Year > 1)
                            {
                                waypoint.TimeStamp = new DateTimeOffset(timeStamp);
                            }
                        }

                        waypoint.LocationName = taskData.TaskDataEntries.FirstOrDefault(de => de.IndexName == "LocationName")?.Value;

                        // The whole waypoint becomes one JSON string, stored as the Value of a
                        // single data entry named after the Waypoint entry.
                        var waypointJson = JsonConvert.SerializeObject(waypoint);

                        // A data entry's ReferenceId must be blank or valid Guid text. Blank
                        // becomes Guid.Empty, and unparsable text throws, which makes the whole
                        // task null. Each entry built in this method has CanDelete false.
                        task.Data.Add(new DataEntry()
                        {
                            Id = Guid.NewGuid(),
                            FormControl = dataEntry.Name,
                            Value = waypointJson,
                            ItemIndex = dataEntry.ItemIndex,
                            ReferenceId = !string.IsNullOrWhiteSpace(dataEntry.ReferenceId) ? Guid.Parse(dataEntry.ReferenceId) : Guid.Empty,
                            CanDelete = false
                        });

                        // Removing the component entries keeps the remaining-data loop from
                        // turning them into separate entries. A later Waypoint entry in the same
                        // task then finds none of them.
                        foreach (var taskProperty in taskData.TaskDataEntries.Where(tde => tde.IndexName == "Accuracy" || tde.IndexName == "Altitude" || tde.IndexName == "Latitude" || tde.IndexName == "Longitude" || tde.IndexName == "TimeStamp" || tde.IndexName == "LocationName").ToList())
                        {
                            taskData.TaskDataEntries.Remove(taskProperty);
                        }
                    }
                }

                // Create signature
                if (taskData.TaskDataEntries.Exists(de => de.SqlDataType == typeof(SignatureImage)))
                {
                    foreach (var dataEntry in taskData.TaskDataEntries.Where(de => de.SqlDataType == typeof(SignatureImage)).ToList())
                    {
                        // Malformed JSON in the PointsStorage entry throws during deserialization,
                        // and the outer catch then returns null for the whole task.
                        var signatureImage = new SignatureImage()
                        {
                            // Without a points entry the signature keeps only its image.
                            SignatureData = JsonConvert.DeserializeObject<PointF[]>(taskData.TaskDataEntries.FirstOrDefault(de => de.IndexName == "PointsStorage")?.Value ?? "null"),
                            Image = taskData.TaskDataEntries.FirstOrDefault(de => de.IndexName == "SignatureArray")?.Value
                        };

                        var signatureJson = JsonConvert.SerializeObject(signatureImage);

                        task.Data.Add(new DataEntry()
                        {
                            Id = Guid.NewGuid(),
                            FormControl = dataEntry.Name,
                            Value = signatureJson,
                            ItemIndex = dataEntry.ItemIndex,
                            ReferenceId = !string.IsNullOrWhiteSpace(dataEntry.ReferenceId) ? Guid.Parse(dataEntry.ReferenceId) : Guid.Empty,
                            CanDelete = false
                        });

                        // SignatureInputToBase64 entries are dropped as well, although they are
                        // not read here, so none of the three reach the remaining-data loop.
                        foreach (var taskProperty in taskData.TaskDataEntries.Where(tde => tde.IndexName == "PointsStorage" || tde.IndexName == "SignatureArray" || tde.IndexName == "SignatureInputToBase64").ToList())
                        {
                            taskData.TaskDataEntries.Remove(taskProperty);
                        }
                    }
                }

                // Create picture
                if (taskData.TaskDataEntries.Exists(de => de.SqlDataType == typeof(PictureDetail)))
                {
                    foreach (var dataEntry in taskData.TaskDataEntries.Where(de => de.SqlDataType == typeof(PictureDetail)).ToList())
                    {
                        // FilePath names a file on the machine running this tool, and its bytes
                        // are embedded into the task as Base64.
                        var filePath = taskData.TaskDataEntries.FirstOrDefault(de => de.IndexName == "FilePath")?.Value;
                        var description = taskData.TaskDataEntries.FirstOrDefault(de => de.IndexName == "Description")?.Value;

                        // If the path is blank or the file is absent, nothing is added here. The
                        // FilePath and Description entries then stay in the list, and the
                        // remaining-data loop adds them as ordinary entries.
                        if (!string.IsNullOrWhiteSpace(filePath) && File.Exists(filePath))
                        {
                            // For example, for a path ending in photo.jpg, imageName is "photo",
                            // imageFormat is "jpg", and the Filename custom data is "photo.jpg".
                            var imageName = Path.GetFileNameWithoutExtension(filePath);
                            var imageFormat = Path.GetExtension(filePath)?.Replace(".", "");
                            var image = Convert.ToBase64String(File.ReadAllBytes(filePath));

                            var fileData = new Dictionary<string, string>();

                            fileData.Add("Filename", imageName + "." + imageFormat);
                            if (!string.IsNullOrEmpty(description))
                            {
                                fileData.Add("Description", description);
                            }

                            var fileEntry = new DataEntry()
                            {
                                Id = Guid.NewGuid(),
                                FormControl = dataEntry.Name,
                                Value = image,
                                FileFormat = imageFormat,
                                CustomData = JsonConvert.SerializeObject(fileData),
                                DataType = ResultDataTypeEnum.Base64Binary,
                                ItemIndex = dataEntry.ItemIndex,
                                ReferenceId = !string.IsNullOrWhiteSpace(dataEntry.ReferenceId) ? Guid.Parse(dataEntry.ReferenceId) : Guid.Empty,
                                CanDelete = false
                            };

                            task.Data.Add(fileEntry);

                            foreach (var taskProperty in taskData.TaskDataEntries.Where(tde => tde.IndexName == "FilePath" || tde.IndexName == "Description").ToList())
                            {
                                taskData.TaskDataEntries.Remove(taskProperty);
                            }
                        }
                    }
                }

                // Create file
                if (taskData.TaskDataEntries.Exists(de => de.SqlDataType == typeof(TaskFile)))
                {
                    foreach (var dataEntry in taskData.TaskDataEntries.Where(de => de.SqlDataType == typeof(TaskFile)).ToList())
                    {
                        // Description is looked up by the same IndexName that picture entries use.
                        // If a picture already consumed it, this lookup returns null.
                        var description = taskData.TaskDataEntries.FirstOrDefault(de => de.IndexName == "Description")?.Value;
                        var fileTaskProperty = taskData.TaskDataEntries.FirstOrDefault(de => de.IndexName == "File");
                        var file = fileTaskProperty?.Value;
                        var fileName = fileTaskProperty?.FileName;
                        var fileFormat = fileTaskProperty?.FileExtension;

                        var fileData = new Dictionary<string, string>();

                        // Filename is recorded only when both name and extension are present.
                        // Otherwise CustomData serializes as an empty JSON object.
                        if (!string.IsNullOrEmpty(fileName) && !string.IsNullOrEmpty(fileFormat))
                        {
                            fileData.Add("Filename", fileName + "." + fileFormat);
                        }
                        if (!string.IsNullOrEmpty(description))
                        {
                            fileData.Add("Description", description);
                        }

                        // Value is taken unchanged from the File entry and marked Base64Binary. It
                        // is null when no File entry exists.
                        var fileEntry = new DataEntry()
                        {
                            Id = Guid.NewGuid(),
                            FormControl = dataEntry.Name,
                            Value = file,
                            FileFormat = fileFormat,
                            CustomData = JsonConvert.SerializeObject(fileData),
                            DataType = ResultDataTypeEnum.Base64Binary,
                            ItemIndex = dataEntry.ItemIndex,
                            ReferenceId = !string.IsNullOrWhiteSpace(dataEntry.ReferenceId) ? Guid.Parse(dataEntry.ReferenceId) : Guid.Empty,
                            CanDelete = false
                        };

                        task.Data.Add(fileEntry);

                        foreach (var taskProperty in taskData.TaskDataEntries.Where(tde => tde.IndexName == "FilePath" || tde.IndexName == "Description" || tde.IndexName == "File").ToList())
                        {
                            taskData.TaskDataEntries.Remove(taskProperty);
                        }
                    }
                }

                // Create remaining data
                foreach (var dataEntry in taskData.TaskDataEntries)
                {
                    DataEntry entry;

                    // Binary entries pass their Value through unchanged, marked Base64Binary, and
                    // record a Filename only when both name and extension exist.
                    if (dataEntry.SqlDataType == typeof(byte[]))
                    {
                        var fileData = new Dictionary<string, string>();

                        if (!string.IsNullOrEmpty(dataEntry.FileName) && !string.IsNullOrEmpty(dataEntry.FileExtension))
                        {
                            fileData.Add("Filename", dataEntry.FileName + "." + dataEntry.FileExtension);
                        }

                        entry = new DataEntry()
                        {
                            Id = Guid.NewGuid(),
                            FormControl = dataEntry.Name,
                            Value = dataEntry.Value,
                            FileFormat = dataEntry.FileExtension,
                            CustomData = JsonConvert.SerializeObject(fileData),
                            DataType = ResultDataTypeEnum.Base64Binary,
                            ItemIndex = dataEntry.ItemIndex,
                            ReferenceId = !string.IsNullOrWhiteSpace(dataEntry.ReferenceId) ? Guid.Parse(dataEntry.ReferenceId) : Guid.Empty,
                            CanDelete = false
                        };
                    }
                    else
                    {
                        // Entries without an IndexName become plain string values.
                        if (string.IsNullOrEmpty(dataEntry.IndexName))
                        {
                            entry = new DataEntry()
                            {
                                Id = Guid.NewGuid(),
                                FormControl = dataEntry.Name,
                                Value = dataEntry.Value,
                                DataType = ResultDataTypeEnum.String,
                                ItemIndex = dataEntry.ItemIndex,
                                ReferenceId = !string.IsNullOrWhiteSpace(dataEntry.ReferenceId) ? Guid.Parse(dataEntry.ReferenceId) : Guid.Empty,
                                CanDelete = false
                            };
                        }
                        else
                        {
                            // For Boolean entries the roles swap: IndexName becomes the Value, and
                            // Value is parsed as a ResultDataTypeEnum name, ignoring case. A name
                            // not in the enum throws, and the whole task returns null.
                            if (Type.GetTypeCode(dataEntry.SqlDataType) == TypeCode.Boolean)
                            {
                                entry = new DataEntry()
                                {
                                    Id = Guid.NewGuid(),
                                    FormControl = dataEntry.Name,
                                    Value = dataEntry.IndexName,
                                    DataType = (ResultDataTypeEnum)Enum.Parse(typeof(ResultDataTypeEnum), dataEntry.Value, true),
                                    ItemIndex = dataEntry.ItemIndex,
                                    ReferenceId = !string.IsNullOrWhiteSpace(dataEntry.ReferenceId) ? Guid.Parse(dataEntry.ReferenceId) : Guid.Empty,
                                    CanDelete = false
                                };
                            }
                            else
                            {
                                // Other indexed entries keep their value as a string and carry the
                                // IndexName in CustomData.
                                entry = new DataEntry()
                                {
                                    Id = Guid.NewGuid(),
                                    FormControl = dataEntry.Name,
                                    CustomData = dataEntry.IndexName,
                                    Value = dataEntry.Value,
                                    DataType = ResultDataTypeEnum.String,
                                    ItemIndex = dataEntry.ItemIndex,
                                    ReferenceId = !string.IsNullOrWhiteSpace(dataEntry.ReferenceId) ? Guid.Parse(dataEntry.ReferenceId) : Guid.Empty,
                                    CanDelete = false
                                };
                            }
                        }
                    }

                    task.Data.Add(entry);
                }

                return task;
            }
            catch (Exception exception)
            {
                // Every exception raised while building the task is logged with its message only
                // and reported as null. Callers count that in NotCreatedTaskCount.
                _mainViewModel?.AddLogInfo(exception.Message, LogLevelEnum.Error, false, false);

                return null;
            }
        }

        /// <summary>
        /// Checks shape only, without decoding. After trimming, the length must be a multiple of
        /// four and the text must use the Base64 alphabet with at most three trailing '=' signs.
        /// For example, "QUJD" passes and "QUJ" fails on length; null or empty returns false.
        /// </summary>
        private bool IsBase64String(string s)
        {
            if (string.IsNullOrEmpty(s))
            {
                return false;
            }

            s = s.Trim();
            return (s.Length % 4 == 0) && Regex.IsMatch(s, @"^[a-zA-Z0-9\+/]*={0,3}$", RegexOptions.None);
        }

        /// <summary>
        /// By default each handled file is archived and the longer log lines are written.
        /// GetTasksFromDatabaseAsync calls this with both defaults.
        /// </summary>
        private async System.Threading.Tasks.Task PublishTasksFromFilesAsync(bool archiveTasks = true, bool showExtendedLog = true)
        {
            try
            {
                // Only .pris and .json files are taken, matched case-sensitively on the name's
                // ending and ordered by oldest creation time first, so tasks are published in the
                // order they were written.
                var taskFiles = Directory.GetFiles(_mainViewModel.TasksFolder).Where(p => p.EndsWith(".pris") || p.EndsWith(".json")).OrderBy(p => new FileInfo(p).CreationTime).ToArray();

                if (taskFiles.Length == 0)
                {
                    return;
                }

                if (showExtendedLog)
                {
                    _mainViewModel.AddLogInfo($"{taskFiles.GetLength(0)} task(s) in work folder found.", LogLevelEnum.Info, true, false);
                }

                _mainViewModel.AddLogInfo("Publishing task(s)...", LogLevelEnum.Info, false, true);

                foreach (string taskFile in taskFiles)
                {
                    DalnoFen.Models.Tasks.Task task;

                    if (Path.GetExtension(taskFile) == ".pris")
                    {
                        // .pris files need a non-empty EncryptionPassword. Without one they are
                        // counted as not published and stay in the folder for a later call.
                        if (_mainViewModel.EncryptionPassword.Length > 0)
                        {
                            string decryptedJson = EncryptionHelper.Decrypt(File.ReadAllText(taskFile), _mainViewModel.EncryptionPassword);
                            task = (new DalnoFen.Models.Tasks.Task()).FromJson<DalnoFen.Models.Tasks.Task>(decryptedJson);

                            // A null result is reported with a wrong password as the likely cause,
                            // and the file stays in the folder.
                            if (task == null)
                            {
                                _mainViewModel.AddLogInfo($"Task file '{Path.GetFileName(taskFile)}' was not deserialized! (Wrong encryption password?)", LogLevelEnum.Error, true, false);
                                _summary.NotPublishedTaskCount++;
                                continue;
                            }
                        }
                        else
                        {
                            _mainViewModel.AddLogInfo($"Cannot deserialize Task file '{Path.GetFileName(taskFile)}' - encryption password is not set!", LogLevelEnum.Error, true, false);
                            _summary.NotPublishedTaskCount++;
                            continue;
                        }
                    }
                    else
                    {
                        task = (new DalnoFen.Models.Tasks.Task()).FromJson<DalnoFen.Models.Tasks.Task>(File.ReadAllText(taskFile));
                    }

                    // This check catches .json files that do not deserialize. As with the other
                    // failures, the file stays in the folder and is read again on the next call.
                    if (task == null)
                    {
                        _mainViewModel.AddLogInfo($"Cannot deserialize Task file '{Path.GetFileName(taskFile)}'!", LogLevelEnum.Error, true, false);
                        _summary.NotPublishedTaskCount++;
                        continue;
                    }

                    // A task with a portal id is sent as an update. Any exception skips the file
                    // without logging or counting here, leaving it in the folder.
                    if (task.Id.HasValue)
                    {
                        try
                        {
                            // Update task in portal
                            await UpdateTaskAsync(task);
                        }
                        catch (Exception)
                        {
                            continue;
                        }
                    }
                    else
                    {
                        Guid portalTaskId;

                        try
                        {
                            // AddTask returns the new portal id, which is only logged. The file
                            // keeps no Id, so archiving or deleting it below is what stops the
                            // next call from adding it again.
                            portalTaskId = await RestService.Instance.AddTask(task);
                            _summary.PublishedTaskCount++;
                        }
                        catch (Exception exception)
                        {
                            _mainViewModel.AddLogInfo($"Cannot publish task with portal Id {task.Id}, reference Id {task.ReferenceId}. Exception:{Environment.NewLine}{exception.Message}", LogLevelEnum.Error, false, false);
                            _summary.NotPublishedTaskCount++;
                            continue;
                        }

                        if (showExtendedLog)
                        {
                            _mainViewModel.AddLogInfo($"The task '{Path.GetFileName(taskFile)}' was published. Portal task Id {portalTaskId}, task reference Id {task.ReferenceId}", LogLevelEnum.Info, false, false);
                        }
                        else
                        {
                            _mainViewModel.AddLogInfo($"Task for IxtaTo '{task.AppTitle}' has been published. Portal task Id {portalTaskId}, task reference Id {task.ReferenceId}", LogLevelEnum.Info, false, false);
                        }
                    }

                    // Only files that were updated or added reach this point. archiveTasks chooses
                    // between keeping the file in ArchiveFolder and deleting it.
                    if (archiveTasks)
                    {
                        _mainViewModel.AddLogInfo("Moving task to archive folder.", LogLevelEnum.Info, false, true);

                        var archivedFileFullName = Path.Combine(_mainViewModel.ArchiveFolder, Path.GetFileName(taskFile));

                        // File.Move throws when the destination exists, so an archived file with
                        // the same name is deleted first. For .pris files named after a reference
                        // id, this replaces the earlier export of the same task.
                        if (File.Exists(archivedFileFullName))
                        {
                            File.Delete(archivedFileFullName);
                        }

                        File.Move(taskFile, archivedFileFullName);
                    }
                    else
                    {
                        File.Delete(taskFile);
                    }
                }

                _mainViewModel.AddLogInfo("Publishing task(s) finished.", LogLevelEnum.Info, true, false);
            }
            catch (Exception exception)
            {
                // An exception outside the per-file handlers, such as an unreadable folder or a
                // failed move, ends the loop. Later files then wait for the next call.
                _mainViewModel.AddLogInfo(exception.Message, LogLevelEnum.Error, false, false);
            }
        }
    }
};
