/*
 * Builds the mapped output for one result by matching each input control against the mapping
 * entries whose SourceName equals the control's name, with one branch per control data type.
 * Detail, repeat-list and string-collection controls call this method again for each row and add
 * every row to resultList as its own grid. Tables filled by those rows are gathered in
 * detailsTables and left out of the later table pass. That pass adds the remaining mapping entries
 * of each table the result touched, and the last step fills in relation default values for fields
 * that are still missing.
 */
using System;
using System.Collections.Generic;
using System.Globalization;
using System.Linq;
using PellaNia.SyncTool.MappingObjects;
using DalnoFen.Interfaces;
using DalnoFen.Interfaces.Results;
using DalnoFen.Interfaces.Pris;
using DalnoFen.Interfaces.Tasks;
using DalnoFen.Models;
using DalnoFen.Models.Pris;
using DalnoFen.Models.Result;
using DalnoFen.Models.Tasks;
using DalnoFen.Types;
using Newtonsoft.Json;

namespace PellaNia.SyncTool {
    public partial class ProcessingManager
    {
        /// <summary>
        /// Turns the input fields of one result into mapped items, recursing into detail, repeat
        /// and group fields. Rows for those nested fields go into resultList as separate grid
        /// results rather than into the returned list. Any exception is passed on, so the caller
        /// counts the result as failed instead of writing it incomplete.
        /// </summary>
        private List<MappedItem> LinkResults(List<IInputControl> inputFields, List<IMapItem> mappedItems, List<MappedResult> resultList, List<IMapItem> defaultValues, List<IRelation> relations, string resultId, int repeatListItemIndex = 0, bool isRepeatControl = false) {
			var linkedResults = new List<MappedItem>();

			// Tables filled by nested rows; they are subtracted from the table pass below so the
			// parent result does not claim them.
			var detailsTables = new List<string>();
			try
			{
				foreach (var inputField in inputFields)
				{
					if (inputField.DataType == ResultDataTypeEnum.Gps)
					{
						// GPS controls with no value or empty first content produce no items; the
						// null-conditional also covers a null first value.
						if (inputField.Values.Count == 0)
							continue;
						if (string.IsNullOrEmpty(inputField.Values.First()?.Content))
							continue;
						Waypoint waypointLocation;

						try
						{
							// A malformed payload is logged and only this control is skipped, so
							// the rest of the result is still mapped.
							waypointLocation = JsonConvert.DeserializeObject<Waypoint>(inputField.Values.First().Content);
						}
						catch (Exception e)
						{
							_mainViewModel.AddLogInfo($"An error occurred while deserializing gps content!", LogLevelEnum.Error);
							_mainViewModel.AddLogInfo($"Message: {e.Message}", LogLevelEnum.Error);
							continue;
						}

						var gpsMappings = mappedItems.Where(x => x.SourceName == inputField.InputName).ToList();
						foreach (var item in gpsMappings)
						{
							var value = string.Empty;
							// ValueProperty is compared in lower case, so "Latitude" matches. A
							// null or unknown property still adds an item, with an empty string as
							// its value.
							switch (item.ValueProperty?.ToLower())
							{
								case "latitude":
									// The invariant culture keeps the decimal point, so 52.5 is
									// written as "52.5" whatever the machine's locale.
									value = waypointLocation.Latitude.ToString(CultureInfo.InvariantCulture);
									break;
								case "longitude":
									value = waypointLocation.Longitude.ToString(CultureInfo.InvariantCulture);
									break;
								case "accuracy":
									value = waypointLocation.Accuracy.ToString(CultureInfo.InvariantCulture);
									break;
								case "locationname":
									value = waypointLocation.LocationName;
									break;
								case "timestamp":
									// The "s" format gives the sortable pattern
									// yyyy-MM-ddTHH:mm:ss.
									value = waypointLocation.TimeStamp.ToString("s");
									break;
								case "altitude":
									value = waypointLocation.Altitude.ToString(CultureInfo.InvariantCulture);
									break;

							}

							linkedResults.Add(new MappedItem(item) {
								Value = value,
								ReferenceId = inputField.Values.FirstOrDefault()?.ReferenceId ?? Guid.Empty
							});
						}
					}
					else if (inputField.DataType == ResultDataTypeEnum.Signature)
					{
						if (inputField.Values.Count == 0)
							continue;
						if (string.IsNullOrEmpty(inputField.Values.First()?.Content))
							continue;
						SignatureImage signature;

						try
						{
							signature = JsonConvert.DeserializeObject<SignatureImage>(inputField.Values.First().Content);
						}
						catch (Exception e)
						{
							_mainViewModel.AddLogInfo($"An error occurred while deserializing signature content!", LogLevelEnum.Error);
							_mainViewModel.AddLogInfo($"Message: {e.Message}", LogLevelEnum.Error);
							continue;
						}

						var signatureMappings = mappedItems.Where(x => x.SourceName == inputField.InputName).ToList();
						foreach (var item in signatureMappings)
						{
							// Only "signaturedata" gets the stroke data, serialized back to JSON;
							// every other property, null included, gets the image tagged as png.
							if (item.ValueProperty?.ToLower() == "signaturedata")
							{
								linkedResults.Add(new MappedItem(item) {
									Value = JsonConvert.SerializeObject(signature.SignatureData),
									ReferenceId = inputField.Values.FirstOrDefault()?.ReferenceId ?? Guid.Empty
								});
							}
							else
							{
								linkedResults.Add(new MappedItem(item) {
									Value = signature.Image,
									FileFormat = "png",
									ReferenceId = inputField.Values.FirstOrDefault()?.ReferenceId ?? Guid.Empty
								});
							}
						}
					}
					else if (inputField.DataType == ResultDataTypeEnum.Detail)
					{
						// Each value is one detail row. It recurses with the row's own fields and
						// ItemIndex, and its own grids go into the row's own list, not into
						// resultList.
						inputField.Values.ToList().ForEach(x => {
							var subDetailResults = new List<MappedResult>();
							var subLinkedResults = LinkResults(x.InputFields.ToList(), mappedItems, subDetailResults, defaultValues, relations, resultId, x.ItemIndex, isRepeatControl: true);
							var gridResult = new MappedResult(subLinkedResults, subDetailResults);
							resultList.Add(gridResult);
							detailsTables.AddRange(subLinkedResults.Select(x => x.Table).Distinct());
						});
					}
					else if (inputField.DataType == ResultDataTypeEnum.Calculation)
					{
						// Values flagged as defaults are skipped. Each remaining value goes to
						// every mapping whose ValueProperty is contained in its CalculationTarget,
						// whatever that mapping's SourceName.
						inputField.Values.Where(x => x.DefaultValue == false).ToList().ForEach(x => {
							var mappedItemsValueProperties = mappedItems.Where(i => x.CalculationTarget.Contains(i.ValueProperty)).ToList();


							foreach (var valueProperty in mappedItemsValueProperties)
							{



								linkedResults.Add(new MappedItem(valueProperty) {
									Value = x.Content,
									ReferenceId = x.ReferenceId
								});
							}
						});
					}
					else if (inputField.DataType == ResultDataTypeEnum.StringCollection)
					{
						// The counter rises only for non-empty entries because they are filtered
						// first. For a control "Tags" inside repeat item 2 the names are
						// "Tags_2_1", "Tags_2_2"; at top level, "Tags_1".
						var offset = 1;
						inputField.Values.Where(x => string.IsNullOrEmpty(x.Content) == false).ToList().ForEach(x => {
							var resultInput = new InputControl {
								InputName = $"{inputField.InputName}_{(repeatListItemIndex > 0 ? $"{repeatListItemIndex}_" : string.Empty)}{offset++}",
								TimeStamp = inputField.TimeStamp
							};

							resultInput.Values.Add(x);

							// A synthesized mapping that writes the entry into a table and a field
							// both named after the control, so each entry becomes its own row.
							var map = new MapItem() {
								Field = inputField.InputName,
								SourceName = resultInput.InputName,
								Table = inputField.InputName,
								UseForUpdate = inputField.ExcludeFromResult == false,
								Value = string.Empty
							};

							var subMapList = new List<IMapItem>() { map };
							// The control's own mappings are copied with SourceName changed to the
							// synthesized name, so that the recursive call matches them.
							subMapList.AddRange(mappedItems.Where(x => x.SourceName == inputField.InputName).Select(x => new MapItem() {
								Field = x.Field,
								SourceName = resultInput.InputName,
								Table = x.Table,
								UseForUpdate = x.UseForUpdate,
								Value = x.Value,
								ValueProperty = x.ValueProperty
							}));
							// The full original list is appended so that the recursive call's
							// table pass can still find every mapping by its table.
							subMapList.AddRange(mappedItems);

							var subDetailResults = new List<MappedResult>();
							// Index 0 is passed because the item index is already part of the
							// synthesized name.
							var subLinkedResults = LinkResults(new List<IInputControl>() { resultInput }, subMapList, subDetailResults, defaultValues, relations, resultId, 0, isRepeatControl: true);
							var gridResult = new MappedResult(subLinkedResults, subDetailResults);
							resultList.Add(gridResult);
							// The control's table is added once per entry; the Except below
							// removes the duplicates.
							detailsTables.Add(inputField.InputName);
						});
					}
					else if (inputField.DataType == ResultDataTypeEnum.RepeatList)
					{
						// Repeat lists iterate Items rather than Values, but otherwise work like
						// detail rows.
						foreach (var item in inputField.Items)
						{
							var subDetailResults = new List<MappedResult>();
							var subLinkedResults = LinkResults(item.InputFields.ToList(), mappedItems, subDetailResults, defaultValues, relations, resultId, item.ItemIndex, isRepeatControl: true);
							var gridResult = new MappedResult(subLinkedResults, subDetailResults);
							resultList.Add(gridResult);
							detailsTables.AddRange(subLinkedResults.Select(x => x.Table).Distinct());
						}
					}
					else if (inputField.DataType == ResultDataTypeEnum.Base64Binary)
					{
						// This yields one item per value and mapping pair. Most properties read
						// the first value; the empty-ValueProperty case takes each value's own file
						// format and the content case each value's own content.
						linkedResults.AddRange(inputField.Values.ToList().SelectMany(value => mappedItems.Where(x => x.SourceName == inputField.InputName), (value, mappedItem) => new MappedItem(mappedItem) {
							Value = string.IsNullOrEmpty(mappedItem.ValueProperty) ? value.FileFormat : mappedItem.ValueProperty.ToLower() switch {
								"timestamp" => inputField.Values.FirstOrDefault()?.TimeStamp.ToString("s") ?? DateTime.MinValue.ToString("s"),
								"guid" => inputField.Id.ToString(),
								"description" => inputField.Values.First().CustomData switch {
									null or { Length: 0 } => string.Empty,
									{} cd => JsonConvert.DeserializeObject<Dictionary<string, string>>(cd) is {} d && d.TryGetValue("Description", out var desc) ? desc ?? cd : cd
								},
								"fileformat" => inputField.Values.First().FileFormat,
								"filename" => SqlDatabaseProvider.GetFileName(mappedItem.SourceName, resultId),
								"controlname" => inputField.InputName,
								_ => value.Content
							},
							FileFormat = inputField.Values.First().FileFormat,
							ReferenceId = inputField.Values.FirstOrDefault()?.ReferenceId ?? Guid.Empty
						}));
					}
					else
					{
						var controlTableMapping = mappedItems.Where(mappedItem => mappedItem.SourceName == inputField.InputName).ToList();
						foreach (var item in controlTableMapping)
						{
							var fileFormat = string.Empty;
							// A file format is attached only to the plain-content mapping, the one
							// with an empty ValueProperty.
							if (string.IsNullOrEmpty(item.ValueProperty))
							{
								fileFormat = inputField.Values.FirstOrDefault()?.FileFormat;
							}

							string value;
							switch (item.ValueProperty?.ToLower())
							{
								case "filename":
									value = SqlDatabaseProvider.GetFileName(item.SourceName, resultId);
									break;

								case "timestamp":
									DateTimeOffset? timeStamp = inputField.Values.FirstOrDefault()?.TimeStamp;
									// A control with no value gets DateTime.MinValue in the same
									// "s" format, so the value is never null.
									value = !timeStamp.HasValue ? DateTime.MinValue.ToString("s") : timeStamp?.ToString("s");
									break;

								case "guid":
									value = inputField.Id.ToString();
									break;

								case "description":
									value = string.Empty;
									if (string.IsNullOrWhiteSpace(inputField.Values.FirstOrDefault()?.CustomData))
										break;
									// CustomData that is not valid JSON throws here. The exception
									// reaches the outer catch and fails the whole result.
									var customData = JsonConvert.DeserializeObject<Dictionary<string, string>>(inputField.Values.First().CustomData);
									if (customData == null || !customData.ContainsKey("Description"))
										break;
									value = customData["Description"];
									break;

								case "fileformat":
									// Null when the control has no value.
									value = inputField.Values.FirstOrDefault()?.FileFormat;
									break;

								case "controlname":
									value = inputField.InputName;
									break;

								default:
									value = inputField.Values.FirstOrDefault()?.Content;
									break;
							}

							linkedResults.Add(new MappedItem(item) {
								Value = value,
								FileFormat = fileFormat,
								ReferenceId = inputField.Values.FirstOrDefault()?.ReferenceId ?? Guid.Empty
							});
						}
					}
				}

				// The top-level call considers every mapped table, and a nested call only the
				// tables its own row produced.
				var tables = new List<string>();

				if (!isRepeatControl)
					tables = mappedItems.Select(x => x.Table).Distinct().ToList();
				else
					tables = linkedResults.Select(x => x.Table).Distinct().ToList();

				// Except also removes duplicate names.
				var resultTables = tables.Except(detailsTables);

				foreach (var table in resultTables.ToList())
				{
					if (string.IsNullOrEmpty(table))
						continue;

					// Tables the result never wrote to are skipped, so mapping-only items are not
					// emitted for them.
					if (linkedResults.All(x => x.Table != table))
						continue;

					// Every mapping of the table is added again as a further item, keeping its
					// mapped Value and overriding only FileName and FileFormat. For most
					// properties both are empty, and only "pdfreport" gets the "pdf" format and a
					// file name.
					var fileResult = mappedItems.Where(x => x.Table == table).ToList();
					foreach (var item in fileResult)
					{
						var fileName = string.Empty;
						var fileFormat = string.Empty;

						switch (item.ValueProperty?.ToLower())
						{
							case "pdfreport":
								fileFormat = "pdf";
								
								fileName = mappedItems.Where(x => x.Table == table).FirstOrDefault(x => x.ValueProperty?.ToLower() == "filename")?.Value;	// gets the filename from the other record in the map item with the table so the pdf is named the same as the other files
								break;
						}

						switch (item.ValueProperty?.ToLower())
						{
							case "filename":
								// Don't create a linked result for the filename so we don't override the generated file name
								break;

							default:
								linkedResults.Add(new MappedItem(item) {
									FileName = fileName,
									FileFormat = fileFormat
								});
								break;
						}
					}
				}

				// Defaults are added for a table only when it appears as a DetailTable in some
				// relation; otherwise curlistDetailTable.table is empty and nothing is added.
				var extraTablesResult = linkedResults.Select(x => x.Table).Distinct().ToList();
				foreach (var extraTable in extraTablesResult)
				{
					var table = extraTable;
					var relation = relations.Where(x => x.DetailTable == table);

					var curlistDetailTable = new
					{
						table = relation.Select(x => x.DetailTable).Distinct().ToList()
					};

					var defaultFields = defaultValues.Where(x => curlistDetailTable.table.Contains(x.Table));
					foreach (var dv in defaultFields.Select(x => new MappedItem(x)))
					{
						// A default never replaces a field that already has an item, so real input
						// wins over the default.
						if (!linkedResults.Any(x => x.Table == dv.Table && x.Field == dv.Field))
						{
							linkedResults.Add(dv);
						}
					}
				}

				// Nested grids have already been added to resultList; only this level's items are
				// returned.
				return linkedResults;
			}
			catch (Exception)
			{
				// A failure anywhere, including in a nested call, fails the whole result.
				throw;
			}
		}
    }
}
