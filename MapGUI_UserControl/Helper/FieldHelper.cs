using System;
using System.Collections.Generic;
using System.Linq;
using DalnoFen;
using Types = DalnoFen.Types;
using MapGUI_UserControl.Enumerations;

namespace MapGUI_UserControl.Helper
{
	/// <summary>
	/// The field helper.
	/// </summary>
	internal class FieldHelper
	{
		#region Fields

		/// <summary>
		/// The <see cref="MappingGUI_UserControl.MapGUI_UserControl_ViewModel"/>.
		/// </summary>
		private readonly MappingGUI_UserControl.MapGUI_UserControl_ViewModel viewModel;

		#endregion

		#region Constructors

		/// <summary>
		/// Initializes a new instance of the <see cref="FieldHelper"/> class.
		/// </summary>
		/// <param name="viewModel">
		/// The <see cref="MappingGUI_UserControl.MapGUI_UserControl_ViewModel"/>.
		/// </param>
		public FieldHelper(MappingGUI_UserControl.MapGUI_UserControl_ViewModel viewModel)
		{
			this.viewModel = viewModel;
		}

		#endregion

		#region Methods

		/// <summary>
		/// Gets the <see cref="List{string}"/>.
		/// </summary>
		/// <returns>
		/// The <see cref="List{string}"/>.
		/// </returns>
		internal List<string> GetIxtaToInputFieldNames()
		{
			var result = new List<string>();

			// Without a mapping the report/input filter below cannot be evaluated, so an empty
			// list is returned.
			if (this.viewModel.IxtaToModel == null ||
				this.viewModel.PRIS_Mapping == null)
			{
				return result;
			}

			if (this.viewModel.IxtaToModel.Pages != null)
			{
				foreach (var page in this.viewModel.IxtaToModel.Pages)
				{
					if (page.Content != null)
					{
						foreach (var baseControl in page.Content)
						{
							if (baseControl.FormControls != null)
							{
								foreach (var formControl in baseControl.FormControls)
								{
									// According to changes on 20.12.2022
									// from now on also display results in case of report mapping on the mapping GUI
									// for fields that are not an input field

									if (formControl.IsInputField ||
										(this.viewModel.PRIS_Mapping.MappingType == Types.MappingTypes.WorkflowAndCaseExport &&
										formControl.Type != Types.FormControlType.Image))
									{
										// handle accordion form controls by setting the used input field names
										if (formControl.Type == Types.FormControlType.Repeat)
										{
											foreach (var accordionFormControl in formControl.FormControls)
											{
												if (accordionFormControl.IsInputField ||
												(this.viewModel.PRIS_Mapping.MappingType == Types.MappingTypes.WorkflowAndCaseExport &&
												accordionFormControl.Type != Types.FormControlType.Image))
												{
													result.Add(accordionFormControl.InputFieldName);
												}
											}
										}
										else
										{
											result.Add(formControl.InputFieldName);
										}
									}
								}
							}
						}
					}
				}
			}

			return result;
		}

		/// <summary>
		/// The get form control by sourcename.
		/// </summary>
		/// <param name="sourceName">
		/// The source name.
		/// </param>
		/// <returns>
		/// The <see cref="IFormControl"/>.
		/// </returns>
		internal DalnoFen.Interfaces.BriteNex.IFormControl GetFormControlBySourcename(string sourceName)
		{
			// Get the searched control by sourcename from all page controls and from accordion controls
			var ixtaTo = this.viewModel.IxtaToModel;
			if (ixtaTo != null)
			{
				if (ixtaTo.Pages != null)
				{
					foreach (var page in ixtaTo.Pages)
					{
						if (page.Content != null)
						{
							foreach (var baseControl in page.Content)
							{
								if (baseControl.FormControls != null)
								{
									foreach (var formControl in baseControl.FormControls)
									{
										// Accordion children are checked before the accordion's
										// own name. A child sharing that name wins.
										if (formControl.Type == Types.FormControlType.Repeat)
										{
											foreach (var accordionFormcontrol in formControl.FormControls)
											{
												if (accordionFormcontrol.InputFieldName == sourceName)
												{
													return accordionFormcontrol;
												}
											}
										}

										if (formControl.InputFieldName == sourceName)
										{
											return formControl;
										}
									}
								}
							}
						}
					}
				}
			}

			// Null is returned when there is no app or no control has this input field name. The
			// first match in page order wins.
			return null;
		}

		/// <summary>
		/// The add fields map item entries.
		/// </summary>
		internal void AddFieldsMapItemEntries()
		{
			// get all mapitems by input fieldname of updated ixtato, update key must not be added to mapitems, because it is already added from PRIS_Mapping,
			// optional input fieldname parameter has been set to false after "AddMissingParametersToMapping" method execution
			var ixtaToInputFieldNames = this.viewModel.FieldHelper.GetIxtaToInputFieldNames();

			// get all mapping entries by input fieldname
			var mappingEntrySourceNames = this.viewModel.PRIS_Mapping?.MapItems?.Select(mapItem => mapItem.SourceName).ToList();

			// searching for input fieldnames not existing in mapping entrys
			var missedSourceNames = ixtaToInputFieldNames
				.Except(mappingEntrySourceNames)
				.ToList();

			// add MapItemEntry for each missing Inputfieldname
			if (missedSourceNames != null)
			{
				foreach (var missedSourceName in missedSourceNames)
				{
					this.viewModel.PRIS_Mapping?.MapItems?.Add(new DalnoFen.Models.Pris.MapItem()
					{
						SourceName = missedSourceName,
						UseForTasks = true,
						UseForUpdate = true
					});
				}
			}

			this.RefreshFieldsDataGridBindings();
		}

		/// <summary>
		/// The remove fields map item entries.
		/// </summary>
		internal void RemoveFieldsMapItemEntries()
		{
			var ixtaToInputFieldNames = this.viewModel.FieldHelper.GetIxtaToInputFieldNames();
			var mappingEntrySourceNames = this.viewModel.PRIS_Mapping?.MapItems?.Select(mapItem => mapItem.SourceName).ToList();

			var removingSourceNames = mappingEntrySourceNames?.Except(ixtaToInputFieldNames).ToList();

			// Ensure Design Contarols are not Deleted
			removingSourceNames?.RemoveAll(name => name == null || name == string.Empty);

			if (removingSourceNames != null)
			{
				foreach (var removedInputFieldName in removingSourceNames)
				{
					// Every entry sharing the obsolete source name is removed. That includes the
					// extra description and option rows added for it.
					var removingMapItems = this.viewModel.PRIS_Mapping?.MapItems?.Where(i => i.SourceName == removedInputFieldName).ToList();
					// If the mapping has no item list, removingSourceNames is already null and
					// this loop is not reached.
					foreach (var removingMapItem in removingMapItems)
					{
						this.viewModel.PRIS_Mapping?.MapItems?.Remove(removingMapItem);
					}
				}
			}

			this.RefreshFieldsDataGridBindings();
		}

		/// <summary>
		/// Assign field map item values, when a mapping is set on a new mapping configuration.
		/// </summary>
		internal void AssignFieldsMapItemValuesOnNewMapping()
		{
			// set the default appearance for the new created mapping
			if (this.viewModel.PRIS_Mapping?.Id == null)
			{
				foreach (var mapitem in this.viewModel.PRIS_Mapping?.MapItems)
				{
					mapitem.UseForTasks = true;
					mapitem.UseForUpdate = true;
				}
			}
		}

		/// <summary>
		/// Sorts the fields map item entries.
		/// The order is adopted from the app control sequence for mapping entries with a source name.
		/// The other mapping entries will be added to end of list.
		/// </summary>
		internal void SortFieldsMapItemEntries()
		{
			var ixtaToInputFieldNames = this.viewModel.FieldHelper.GetIxtaToInputFieldNames();
			var mappingEntrySourceNames = this.viewModel.PRIS_Mapping?.MapItems?.Select(mapItem => mapItem.SourceName).Distinct().ToList();

			mappingEntrySourceNames.RemoveAll(name => name == null || name == string.Empty);
			// Named entries are ordered by their control's position in the app. A source name the
			// app does not contain gets index -1, so those entries come first. OrderBy is stable,
			// so several rows with the same source name keep their relative order.
			var iteminHeaderSectionMappingList = this.viewModel.PRIS_Mapping?.MapItems?.OrderBy(i => ixtaToInputFieldNames.IndexOf(i.SourceName)).Where(i => i.SourceName != null && i.SourceName != string.Empty).ToList();
			// Entries without a source name go after the named ones. They are sorted by table and
			// then field, because the control index is -1 for all of them.
			var iteminRepeatingDataSectionMappingList = this.viewModel.PRIS_Mapping?.MapItems?.OrderBy(i => ixtaToInputFieldNames.IndexOf(i.SourceName)).ThenBy(i => i.Table).ThenBy(i => i.Field).Where(i => i.SourceName == null || i.SourceName == string.Empty).ToList();
			var mapItemsreordered = iteminHeaderSectionMappingList.Concat(iteminRepeatingDataSectionMappingList).ToList();

			// The list is only cleared and refilled when the order actually changed. This avoids a
			// needless grid refresh.
			if (!mapItemsreordered.SequenceEqual(this.viewModel.PRIS_Mapping?.MapItems))
			{
				this.viewModel.PRIS_Mapping?.MapItems?.Clear();
				foreach (var mapItem in mapItemsreordered)
				{
					this.viewModel.PRIS_Mapping?.MapItems?.Add(mapItem);
				}

				this.RefreshFieldsDataGridBindings();
			}
		}

		/// <summary>
		/// The assign fields map item values.
		/// </summary>
		internal void AssignFieldsMapItemValues()
		{
			// The Count is re-read on every pass, because rows are inserted during the loop. A
			// null mapping or item list makes the condition false, so the loop is skipped.
			for (int i = 0; i < this.viewModel.PRIS_Mapping?.MapItems?.Count; i++)
			{
				var mapItem = this.viewModel.PRIS_Mapping.MapItems[i];

				var formControl = this.GetFormControlBySourcename(mapItem.SourceName);
				if (formControl != null)
				{
					switch (formControl.Type)
					{
						case Types.FormControlType.Text:
							break;
						case Types.FormControlType.Camera:
							// Automatically assign field and insert an entry in the Description column for Camera Input Fields
							if (!this.viewModel.PRIS_Mapping.MapItems.Any(item => item.SourceName == mapItem.SourceName && item.ValueProperty == Enumerations.Enumerations.CameraDrawingAudioControlValuePropertyTypes.Description.ToString()))
							{
								// The index is moved onto the inserted row so the loop does not
								// visit it again. The next original entry then follows right after
								// it.
								i++;
								this.viewModel.PRIS_Mapping.MapItems.Insert(i, new DalnoFen.Models.Pris.MapItem() { SourceName = mapItem.SourceName, ValueProperty = Enumerations.Enumerations.CameraDrawingAudioControlValuePropertyTypes.Description.ToString(), UseForTasks = true, UseForUpdate = true });
							}

							break;
						case Types.FormControlType.Drawing:
							// Automatically assign field and insert an entry in the Description column for Drawing Input Fields
							if (!this.viewModel.PRIS_Mapping.MapItems.Any(item => item.SourceName == mapItem.SourceName && item.ValueProperty == Enumerations.Enumerations.CameraDrawingAudioControlValuePropertyTypes.Description.ToString()))
							{
								i++;
								this.viewModel.PRIS_Mapping.MapItems.Insert(i, new DalnoFen.Models.Pris.MapItem() { SourceName = mapItem.SourceName, ValueProperty = Enumerations.Enumerations.CameraDrawingAudioControlValuePropertyTypes.Description.ToString(), UseForTasks = true, UseForUpdate = true });
							}

							break;
						case Types.FormControlType.Audio:
							// Automatically assign field and insert an entry in the Description column for Audio Input Fields
							if (!this.viewModel.PRIS_Mapping.MapItems.Any(item => item.SourceName == mapItem.SourceName && item.ValueProperty == Enumerations.Enumerations.CameraDrawingAudioControlValuePropertyTypes.Description.ToString()))
							{
								i++;
								this.viewModel.PRIS_Mapping.MapItems.Insert(i, new DalnoFen.Models.Pris.MapItem() { SourceName = mapItem.SourceName, ValueProperty = Enumerations.Enumerations.CameraDrawingAudioControlValuePropertyTypes.Description.ToString(), UseForTasks = true, UseForUpdate = true });
							}

							break;
						case Types.FormControlType.Checkbox:
							// The first option is only given to the current row when it has no
							// index name yet. The loop below then finds that option present and
							// adds rows only for the remaining ones.
							if (mapItem.IndexName == null && formControl.Values.Count > 0)
							{
								mapItem.IndexName = formControl?.Values[0]?.Content;
							}

							foreach (var checkboxValue in formControl.Values)
							{
								if (!this.viewModel.PRIS_Mapping.MapItems.Any(item => item.SourceName == mapItem.SourceName && item.IndexName == checkboxValue.Content))
								{
									// Each missing option row is inserted directly after the
									// current row and the index moves with it. So option rows stay
									// grouped under their control in option order. Rows that were
									// added are then met as the current item and checked again,
									// but nothing is duplicated because the Any test finds them.
									i++;
									this.viewModel.PRIS_Mapping.MapItems.Insert(i, new DalnoFen.Models.Pris.MapItem() { SourceName = mapItem.SourceName, IndexName = checkboxValue.Content, UseForTasks = true, UseForUpdate = true });
								}
							}

							break;
						case Types.FormControlType.RatingScale:
							if (mapItem.IndexName == null && formControl.Values.Count > 0)
							{
								mapItem.IndexName = formControl?.Values[0]?.Content;
							}

							foreach (var ratingScaleValue in formControl.Values)
							{
								// Only rating options targeting "Rows" get their own mapping row.
								// Options with any other target get none.
								if (ratingScaleValue.Target == "Rows" && !this.viewModel.PRIS_Mapping.MapItems.Any(item => item.SourceName == mapItem.SourceName && item.IndexName == ratingScaleValue.Content))
								{
									i++;
									this.viewModel.PRIS_Mapping.MapItems.Insert(i, new DalnoFen.Models.Pris.MapItem() { SourceName = mapItem.SourceName, IndexName = ratingScaleValue.Content, UseForTasks = true, UseForUpdate = true });
								}
							}

							break;
						default:
							break;
					}
				}
			}

			this.RefreshFieldsDataGridBindings();
		}

		/// <summary>
		/// Refreshes fields data grid bindings.
		/// </summary>
		internal void RefreshFieldsDataGridBindings()
		{
			// Raising the change for the whole mapping makes the grid re-read the item list after
			// in-place edits.
			this.viewModel.OnPropertyChanged("PRIS_Mapping");
		}

		#endregion
	}
}
