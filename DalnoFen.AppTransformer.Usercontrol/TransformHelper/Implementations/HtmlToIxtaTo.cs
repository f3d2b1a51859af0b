/*
 * Turns the form controls of an HTML source into a mapping, then writes that mapping into the app
 * model as form fields placed on pages. CreateMappingFromSource walks the selected input, textarea
 * and select nodes in order. For each one it picks a field type, a cleaned unique name, a label
 * and any option values, and it keeps only one item per name, so a radio group collapses into a
 * single item that holds all of its values. WriteMappingToTarget then builds a FormControl for
 * each selected item and places it according to the layout's predefined design. The mapping being
 * built is held in a field that the naming helpers read, so names are made unique only against
 * items of the current run.
 */
using DalnoFen.AppTransformer.Usercontrol.Enumerations;
using DalnoFen.AppTransformer.Usercontrol.ViewModels;
using DalnoFen.Models.BriteNex;
using System;
using System.Collections.ObjectModel;
using System.Globalization;
using System.Linq;
using System.Text.RegularExpressions;
using DalnoFen.Types;
using DalnoFen.Models.Pris;
using HtmlAgilityPack;
using static DalnoFen.AppTransformer.Usercontrol.Enumerations.Enumerations;

namespace DalnoFen.AppTransformer.Usercontrol.TransformHelper.Implementations
{
    /// <summary>
    /// Keeps per-run state in two fields, the mapping under construction and a counter for
    /// generated names. CreateMappingFromSource resets both at its start, so each run begins with
    /// an empty mapping.
    /// </summary>
    internal class HtmlToIxtaTo : ITransformerFactoryItem
    {
        /// <summary>
        /// Supplies both the HTML input nodes that are read and the app model that
        /// WriteMappingToTarget fills.
        /// </summary>
        private readonly MainViewModel mainViewModel;
        /// <summary>
        /// Holds the mapping of the current run. TransfomerItemShouldBeCreated and
        /// CheckExistingFormControlNames check candidate names against its items, so they depend on
        /// CreateMappingFromSource having created it first.
        /// </summary>
        private TransformerMapping transform;
        /// <summary>
        /// Supplies the numeric suffix for generated fallback names and labels. It is raised once
        /// per recognized control, before that control is named.
        /// </summary>
        private int undefControlCounter;

        public HtmlToIxtaTo(MainViewModel mainViewModel)
        {
            this.mainViewModel = mainViewModel;
        }

        /// <summary>
        /// Returns a new mapping on every call and repoints the field at it. Any mapping returned
        /// earlier stays with its caller but is no longer the one the helpers check against.
        /// </summary>
        public ITransformerMapping CreateMappingFromSource()
        {
            this.transform = new TransformerMapping();
            // Because the counter starts at 1 and is raised before each recognized control is
            // named, the first such control gets suffix 2 in generated names, e.g.
            // "Baustein_text_2".
            this.undefControlCounter = 1;
            // Nodes are handled in collection order. That order decides which radio button of a
            // group becomes the kept item and which duplicate names receive the suffixes _1, _2
            // and so on.
            foreach (HtmlNode sourceFormControl in mainViewModel.HtmlSourceSelectorViewModel.HtmlSourceInputNodes)
            {
                string htmlControlType = string.Empty;
                string htmlControlID = string.Empty;
                Enumerations.Enumerations.FormControlTypesExtended formControlType = Enumerations.Enumerations.FormControlTypesExtended.None;

                // For an input, the type attribute selects the field type and the id attribute
                // becomes the HTML ID. A missing or unknown type leaves the type at None, so the
                // node is skipped below.
                if (sourceFormControl.Name == "input")
                {
                    htmlControlType = sourceFormControl.GetAttributeValue("type", string.Empty);
                    formControlType = this.GetFormControlTypeByInputNodeType(htmlControlType);
                    htmlControlID = sourceFormControl.GetAttributeValue("id", string.Empty);
                }
                else if (sourceFormControl.Name == "textarea")
                {
                    // Textarea and select take their HTML ID from the name attribute rather than
                    // from id.
                    htmlControlType = "textarea";
                    formControlType = Enumerations.Enumerations.FormControlTypesExtended.Textfeld_mehrzeilig;
                    htmlControlID = sourceFormControl.GetAttributeValue("name", string.Empty);
                }
                else if (sourceFormControl.Name == "select")
                {
                    htmlControlType = "select";
                    formControlType = Enumerations.Enumerations.FormControlTypesExtended.Auswahlliste;
                    htmlControlID = sourceFormControl.GetAttributeValue("name", string.Empty);
                }

                // Only recognized controls raise the counter, so generated suffixes count
                // recognized controls and not every node.
                if (formControlType != Enumerations.Enumerations.FormControlTypesExtended.None)
                {
                    this.undefControlCounter++;
                    // Initializer order matters here. The name is computed before the label, and
                    // both read the counter that was just raised. For a textarea, htmlControlType
                    // is "textarea", which GetFormControlValuesByNodeType does not handle, so its
                    // value list is empty.
                    TransformerItem transformerItem = new TransformerItem
                    {
                        IsItemSelected = true,
                        HtmlControlID = htmlControlID,
                        HtmlControlType = htmlControlType,
                        HtmlControlNode = sourceFormControl,
                        FormControlName = this.GetPreselectedFormControlNameByNode(sourceFormControl),
                        FormControlLabel = this.GetPreselectedFormControlLabelByNode(sourceFormControl),
                        FormControlType = formControlType,
                        FormControlValues = this.GetFormControlValuesByNodeType(htmlControlType, sourceFormControl),
                    };

                    // Non-radio names have already been made unique, so they always pass this
                    // check. Radio names are the raw group name without a suffix, so the second
                    // and later buttons of a group are dropped here. Their values were already
                    // gathered with the first button. A radio whose cleaned name equals any
                    // earlier item's name is dropped as well.
                    if (TransfomerItemShouldBeCreated(transformerItem))
                    {
                        this.transform.TransformerItems.Add(transformerItem);
                    }
                }
            }

            return this.transform;
        }

        public void WriteMappingToTarget(ITransformerMapping transformerMapping)
        {
            // Nothing is written unless the view model holds a mapping and the app model and its
            // layout both exist. The check looks at the view model's mapping, not at the
            // transformerMapping argument.
            if (mainViewModel.TransformerViewModel.TransformerMapping != null && this.mainViewModel.IxtaToModel != null && this.mainViewModel.IxtaToModel.Layout != null)
            {
                // One variable is reused across all items. Each case that builds a field replaces
                // it with a fresh control before the control is placed.
                FormControl newFormControl = new FormControl();

                foreach (TransformerItem transformerItem in transformerMapping.TransformerItems)
                {
                    // Items deselected in the mapping are skipped entirely and add nothing to the
                    // model.
                    if (transformerItem.IsItemSelected)
                    {
                        switch (transformerItem.FormControlType)
                        {
                            // Input types "number" and "range" arrive here. Bounds are taken from
                            // the HTML only when both min and max are present and non-empty.
                            case Enumerations.Enumerations.FormControlTypesExtended.Zahlenfeld_ganzzahlig:
                                newFormControl = new FormControl(FormControlType.Textbox);
                                newFormControl.LogTimestamp = mainViewModel.IxtaToModel.LogTimestamp;
                                newFormControl.TextMode = TextboxMode.IsNumeric;
                                newFormControl.InputFieldName = transformerItem.FormControlName;
                                newFormControl.Label = transformerItem.FormControlLabel;
                                newFormControl.Title = transformerItem.FormControlLabel;
                                newFormControl.Id = Guid.NewGuid();

                                if (!string.IsNullOrEmpty(transformerItem.HtmlControlNode.GetAttributeValue("min", string.Empty)) && !string.IsNullOrEmpty(transformerItem.HtmlControlNode.GetAttributeValue("max", string.Empty)))
                                {
                                    // The bounds may be fractional and are rounded inward to
                                    // whole numbers. Text that is not a number throws a
                                    // FormatException.
                                    newFormControl.Minimum = Convert.ToInt32(Math.Ceiling(double.Parse(transformerItem.HtmlControlNode.GetAttributeValue("min", string.Empty), NumberStyles.Float, CultureInfo.InvariantCulture)));
                                    // Convert.ToInt32 throws OverflowException when the rounded
                                    // bound lies outside the int range, e.g. max="1e10".
                                    newFormControl.Maximum = Convert.ToInt32(Math.Floor(double.Parse(transformerItem.HtmlControlNode.GetAttributeValue("max", string.Empty), NumberStyles.Float, CultureInfo.InvariantCulture)));
                                }
                                else
                                {
                                    // If either bound is missing, both fall back to the full int
                                    // range, so a lone min="5" is ignored.
                                    newFormControl.Minimum = int.MinValue;
                                    newFormControl.Maximum = int.MaxValue;
                                }

                                break;

                            // GetFormControlTypeByInputNodeType maps no input type to this value.
                            // The bounds are still parsed and rounded inward to whole numbers as
                            // in the integer case, e.g. min 0.5 becomes 1 and max 2.5 becomes 2.
                            case Enumerations.Enumerations.FormControlTypesExtended.Zahlenfeld_dezimal:
                                newFormControl = new FormControl(FormControlType.Textbox);
                                newFormControl.LogTimestamp = mainViewModel.IxtaToModel.LogTimestamp;
                                newFormControl.TextMode = TextboxMode.IsDouble;
                                newFormControl.InputFieldName = transformerItem.FormControlName;
                                newFormControl.Label = transformerItem.FormControlLabel;
                                newFormControl.Title = transformerItem.FormControlLabel;
                                newFormControl.Id = Guid.NewGuid();

                                if (!string.IsNullOrEmpty(transformerItem.HtmlControlNode.GetAttributeValue("min", string.Empty)) && !string.IsNullOrEmpty(transformerItem.HtmlControlNode.GetAttributeValue("max", string.Empty)))
                                {
                                    newFormControl.Minimum = Convert.ToInt32(Math.Ceiling(double.Parse(transformerItem.HtmlControlNode.GetAttributeValue("min", string.Empty), NumberStyles.Float, CultureInfo.InvariantCulture)));
                                    newFormControl.Maximum = Convert.ToInt32(Math.Floor(double.Parse(transformerItem.HtmlControlNode.GetAttributeValue("max", string.Empty), NumberStyles.Float, CultureInfo.InvariantCulture)));
                                }
                                else
                                {
                                    newFormControl.Minimum = int.MinValue;
                                    newFormControl.Maximum = int.MaxValue;
                                }
                                break;

                            // The date and time cases differ only in Mode, which selects what is
                            // captured, and they set no bounds. Here input type "date" gives
                            // TimeMode.Date.
                            case Enumerations.Enumerations.FormControlTypesExtended.Datumserfassung:
                                newFormControl = new FormControl(FormControlType.DateTime);
                                newFormControl.LogTimestamp = mainViewModel.IxtaToModel.LogTimestamp;
                                newFormControl.Mode = TimeMode.Date;
                                newFormControl.InputFieldName = transformerItem.FormControlName;
                                newFormControl.Label = transformerItem.FormControlLabel;
                                newFormControl.Title = transformerItem.FormControlLabel;
                                newFormControl.Id = Guid.NewGuid();
                                break;

                            // Input type "time" arrives here and captures the time only.
                            case Enumerations.Enumerations.FormControlTypesExtended.Zeiterfassung:
                                newFormControl = new FormControl(FormControlType.DateTime);
                                newFormControl.LogTimestamp = mainViewModel.IxtaToModel.LogTimestamp;
                                newFormControl.Mode = TimeMode.Time;
                                newFormControl.InputFieldName = transformerItem.FormControlName;
                                newFormControl.Label = transformerItem.FormControlLabel;
                                newFormControl.Title = transformerItem.FormControlLabel;
                                newFormControl.Id = Guid.NewGuid();
                                break;

                            // Input types "datetime-local", "week" and "month" all land here and
                            // capture both date and time.
                            case Enumerations.Enumerations.FormControlTypesExtended.Datums_Zeiterfassung:
                                newFormControl = new FormControl(FormControlType.DateTime);
                                newFormControl.LogTimestamp = mainViewModel.IxtaToModel.LogTimestamp;
                                newFormControl.Mode = TimeMode.DateTime;
                                newFormControl.InputFieldName = transformerItem.FormControlName;
                                newFormControl.Label = transformerItem.FormControlLabel;
                                newFormControl.Title = transformerItem.FormControlLabel;
                                newFormControl.Id = Guid.NewGuid();
                                break;

                            // The text-like cases set only an upper bound of int.MaxValue. Minimum
                            // keeps whatever default FormControl gives it.
                            case Enumerations.Enumerations.FormControlTypesExtended.Textfeld_einzeilig:
                                newFormControl = new FormControl(FormControlType.Textbox);
                                newFormControl.LogTimestamp = mainViewModel.IxtaToModel.LogTimestamp;
                                newFormControl.TextMode = TextboxMode.IsSingleLine;
                                newFormControl.InputFieldName = transformerItem.FormControlName;
                                newFormControl.Label = transformerItem.FormControlLabel;
                                newFormControl.Title = transformerItem.FormControlLabel;
                                newFormControl.Id = Guid.NewGuid();
                                newFormControl.Maximum = int.MaxValue;
                                break;

                            case Enumerations.Enumerations.FormControlTypesExtended.Textfeld_mehrzeilig:
                                newFormControl = new FormControl(FormControlType.Textbox);
                                newFormControl.LogTimestamp = mainViewModel.IxtaToModel.LogTimestamp;
                                newFormControl.TextMode = TextboxMode.IsMultiLine;
                                newFormControl.InputFieldName = transformerItem.FormControlName;
                                newFormControl.Label = transformerItem.FormControlLabel;
                                newFormControl.Title = transformerItem.FormControlLabel;
                                newFormControl.Id = Guid.NewGuid();
                                newFormControl.Maximum = int.MaxValue;
                                break;

                            case Enumerations.Enumerations.FormControlTypesExtended.Telefonnummernfeld:
                                newFormControl = new FormControl(FormControlType.Textbox);
                                newFormControl.LogTimestamp = mainViewModel.IxtaToModel.LogTimestamp;
                                newFormControl.TextMode = TextboxMode.IsPhoneNumber;
                                newFormControl.InputFieldName = transformerItem.FormControlName;
                                newFormControl.Label = transformerItem.FormControlLabel;
                                newFormControl.Title = transformerItem.FormControlLabel;
                                newFormControl.Id = Guid.NewGuid();
                                newFormControl.Maximum = int.MaxValue;
                                break;

                            case Enumerations.Enumerations.FormControlTypesExtended.EMailfeld:
                                newFormControl = new FormControl(FormControlType.Textbox);
                                newFormControl.LogTimestamp = mainViewModel.IxtaToModel.LogTimestamp;
                                newFormControl.TextMode = TextboxMode.IsMailInput;
                                newFormControl.InputFieldName = transformerItem.FormControlName;
                                newFormControl.Label = transformerItem.FormControlLabel;
                                newFormControl.Title = transformerItem.FormControlLabel;
                                newFormControl.Id = Guid.NewGuid();
                                newFormControl.Maximum = int.MaxValue;
                                break;

                            // A checkbox carries the single value taken from its value attribute.
                            case Enumerations.Enumerations.FormControlTypesExtended.Kontrollkästchen:
                                newFormControl = new FormControl(FormControlType.Checkbox);
                                newFormControl.LogTimestamp = mainViewModel.IxtaToModel.LogTimestamp;
                                newFormControl.InputFieldName = transformerItem.FormControlName;
                                newFormControl.Label = transformerItem.FormControlLabel;
                                newFormControl.Title = transformerItem.FormControlLabel;
                                newFormControl.Id = Guid.NewGuid();

                                // The mapping's value objects are added to the control one by one,
                                // in the order GetFormControlValuesByNodeType collected them.
                                foreach (Value item in transformerItem.FormControlValues)
                                {
                                    newFormControl.Values.Add(item);
                                }
                                break;

                            // A select list carries the values of its option children, in document
                            // order.
                            case Enumerations.Enumerations.FormControlTypesExtended.Auswahlliste:
                                newFormControl = new FormControl(FormControlType.Options);
                                newFormControl.LogTimestamp = mainViewModel.IxtaToModel.LogTimestamp;
                                newFormControl.InputFieldName = transformerItem.FormControlName;
                                newFormControl.Label = transformerItem.FormControlLabel;
                                newFormControl.Title = transformerItem.FormControlLabel;
                                newFormControl.Id = Guid.NewGuid();

                                foreach (Value item in transformerItem.FormControlValues)
                                {
                                    newFormControl.Values.Add(item);
                                }
                                break;

                            // A radio group carries the values of every source node that shares
                            // the group's name attribute.
                            case Enumerations.Enumerations.FormControlTypesExtended.Optionsfelder:
                                newFormControl = new FormControl(FormControlType.RadioButton);
                                newFormControl.LogTimestamp = mainViewModel.IxtaToModel.LogTimestamp;
                                newFormControl.InputFieldName = transformerItem.FormControlName;
                                newFormControl.Label = transformerItem.FormControlLabel;
                                newFormControl.Title = transformerItem.FormControlLabel;
                                newFormControl.Id = Guid.NewGuid();

                                foreach (Value item in transformerItem.FormControlValues)
                                {
                                    newFormControl.Values.Add(item);
                                }
                                break;

                            case Enumerations.Enumerations.FormControlTypesExtended.GPS_Koordinaten:
                                break;

                            case Enumerations.Enumerations.FormControlTypesExtended.Punkteskala:
                                break;

                            case Enumerations.Enumerations.FormControlTypesExtended.Formel:
                                break;

                            case Enumerations.Enumerations.FormControlTypesExtended.None:
                                break;
                            default:
                                break;
                        }

                        // Every control gets the same fixed ReferenceId literal that the pages and
                        // groups created below also receive.
                        newFormControl.ReferenceId = Guid.Parse("99999999-9999-9999-9999-999999999999");

                        // Placement depends on the layout's predefined design. Any design other
                        // than Profi, Standard and Grouped falls to default, and the control is
                        // not added to the model.
                        switch (this.mainViewModel.IxtaToModel.Layout.PredefinedDesign)
                        {
                            case Design.Profi:
                                // A control with an empty InputFieldName is not placed. That
                                // happens when every character of the name was stripped by
                                // RemoveSpecialCharacters, e.g. a name made only of umlauts, and
                                // no earlier item already took the empty name.
                                if (newFormControl != null && !string.IsNullOrEmpty(newFormControl.InputFieldName))
                                {
                                    Page page = new Page
                                    {
                                        Id = Guid.NewGuid(),
                                        ReferenceId = Guid.Parse("99999999-9999-9999-9999-999999999999")
                                    };

                                    // The page is titled with the field name, not with its label.
                                    page.Title = transformerItem.FormControlName;
                                    // In the Profi design each field gets its own page. The page's
                                    // only content is a group, and the field is nested
                                    // inside that group.
                                    page.Content.Add(new FormControl(FormControlType.Group));
                                    // First() is the group added on the line above, because the
                                    // new page starts with no content.
                                    page.Content.First().FormControls.Add(newFormControl);

                                    // Pages are appended after any existing pages, in the order of
                                    // the mapping's items.
                                    this.mainViewModel.IxtaToModel.Pages.Add(page);
                                }
                                break;

                            case Design.Standard:
                            case Design.Grouped:
                                if (newFormControl != null && !string.IsNullOrEmpty(newFormControl.InputFieldName))
                                {
                                    // Creating the first page when none exists guarantees that the
                                    // First() calls below have a page to work on.
                                    if (this.mainViewModel.IxtaToModel.Pages.Count == 0)
                                    {
                                        this.mainViewModel.IxtaToModel.Pages.Add(new Page
                                        {
                                            Id = Guid.NewGuid(),
                                            ReferenceId = Guid.Parse("99999999-9999-9999-9999-999999999999")
                                        });
                                    }

                                    // In Standard and Grouped every field goes into one section
                                    // on the first page, a group titled
                                    // "App-Creator". A new marker is added only when the first
                                    // page is empty or its last section is not that marker, so
                                    // repeated runs reuse it while it stays last.
                                    if (this.mainViewModel.IxtaToModel.Pages.First().Content.Count == 0 || this.mainViewModel.IxtaToModel.Pages.First().Content.Last().Title != "App-Creator")
                                    {
                                        // Adding the group here also guarantees that Content is
                                        // non-empty, so the First() and Last() calls that follow
                                        // cannot fail on an empty list.
                                        this.mainViewModel.IxtaToModel.Pages.First().Content.Add(new FormControl(FormControlType.Group)
                                        {
                                            Title = "App-Creator",
                                            Id = Guid.NewGuid(),
                                            ReferenceId = Guid.Parse("99999999-9999-9999-9999-999999999999")
                                        });
                                    }

                                    // If the first page starts with an untitled, empty group, it
                                    // is marked deleted by setting DeletedAt rather than
                                    // being removed, so the page keeps no empty leading section.
                                    if (this.mainViewModel.IxtaToModel.Pages.First().Content.First().Title != "App-Creator" && this.mainViewModel.IxtaToModel.Pages.First().Content.First().Type == FormControlType.Group && this.mainViewModel.IxtaToModel.Pages.First().Content.First().FormControls.Count == 0)
                                    {
                                        // While the condition holds, the timestamp is set again
                                        // for each field placed in the same run, so it ends at the
                                        // time of the last one.
                                        this.mainViewModel.IxtaToModel.Pages.First().Content.First().DeletedAt = DateTimeOffset.Now;
                                    }

                                    // The field is appended to the last section, which the step
                                    // above guarantees is an "App-Creator" group.
                                    this.mainViewModel.IxtaToModel.Pages.First().Content.Last().FormControls.Add(newFormControl);
                                }
                                break;

                            default:
                                break;
                        }
                    }
                }
            }
        }

        /// <summary>
        /// Any call throws NotSupportedException. Callers must not use this transformer for the
        /// final mapping step.
        /// </summary>
        public void CreateFinalPrisMapping(ITransformerMapping transformerMapping, IxtaTo ixtaToModel, Mapping pRISMapping, MappingTypes mappingType)
        {
            throw new NotSupportedException();
        }

        /// <summary>
        /// Rejects an item whose FormControlName equals, by ordinal case-sensitive comparison, the
        /// name of any item already in the current mapping.
        /// </summary>
        private bool TransfomerItemShouldBeCreated(TransformerItem transformerItem)
        {
            if(transform.TransformerItems.Any(p => p.FormControlName == transformerItem.FormControlName))
            {
                return false;
            }

            return true;
        }

        /// <summary>
        /// Builds the option values for one control. The node type string picks the source: a
        /// checkbox's own value, every input sharing a radio's name, or a select's option children.
        /// Any other type yields an empty list.
        /// </summary>
        private ObservableCollection<Value> GetFormControlValuesByNodeType(string nodeType, HtmlNode node)
        {
            ObservableCollection<Value> valueList = new ObservableCollection<Value>();

            switch (nodeType)
            {
                case "checkbox":
                    // Text and Content are both the value attribute. A checkbox without one gets a
                    // single value whose strings are empty.
                    valueList.Add(new Value { Text = node.GetAttributeValue("value", string.Empty), Content = node.GetAttributeValue("value", string.Empty) });
                    break;
                case "radio":
                    string nodeName = node.GetAttributeValue("name", string.Empty);
                    // A radio button with no name attribute gets no values.
                    if (!string.IsNullOrEmpty(nodeName))
                    {
                        // Scans the whole source list, including the node itself and nodes of any
                        // other kind with the same name. Names are compared raw, before any
                        // cleaning, and case-sensitively.
                        foreach (HtmlNode item in this.mainViewModel.HtmlSourceSelectorViewModel.HtmlSourceInputNodes)
                        {
                            if (item.GetAttributeValue("name", string.Empty) == nodeName)
                            {
                                valueList.Add(new Value { Text = item.GetAttributeValue("value", string.Empty), Content = item.GetAttributeValue("value", string.Empty) });
                            }
                        }
                    }
                    break;
                case "select":
                    // Only direct children named option are read. Options nested deeper, e.g.
                    // inside an optgroup, are not collected. The value attribute is used instead
                    // of the visible text, so an option without value yields empty strings.
                    foreach (HtmlNode item in node.ChildNodes)
                    {
                        if (item.Name == "option")
                        {
                            valueList.Add(new Value { Text = item.GetAttributeValue("value", string.Empty), Content = item.GetAttributeValue("value", string.Empty) });
                        }
                    }
                    break;
                default:
                    break;
            }

            return valueList;
        }

        /// <summary>
        /// Exact, case-sensitive matching. Types such as "password", "hidden", "submit", "TEXT" or
        /// an empty string return None, and the caller then skips the node.
        /// </summary>
        private FormControlTypesExtended GetFormControlTypeByInputNodeType(string nodeType)
        {
            FormControlTypesExtended formControlTypesExtended = FormControlTypesExtended.None;
            if (nodeType == "text")
                formControlTypesExtended = FormControlTypesExtended.Textfeld_einzeilig;
            else if (nodeType == "email")
                formControlTypesExtended = FormControlTypesExtended.EMailfeld;
            else if (nodeType == "tel")
                formControlTypesExtended = FormControlTypesExtended.Telefonnummernfeld;
            else if (nodeType == "number")
                formControlTypesExtended = FormControlTypesExtended.Zahlenfeld_ganzzahlig;
            else if (nodeType == "range")
                formControlTypesExtended = FormControlTypesExtended.Zahlenfeld_ganzzahlig;
            else if (nodeType == "datetime-local")
                formControlTypesExtended = FormControlTypesExtended.Datums_Zeiterfassung;
            else if (nodeType == "week")
                formControlTypesExtended = FormControlTypesExtended.Datums_Zeiterfassung;
            else if (nodeType == "month")
                formControlTypesExtended = FormControlTypesExtended.Datums_Zeiterfassung;
            else if (nodeType == "date")
                formControlTypesExtended = FormControlTypesExtended.Datumserfassung;
            else if (nodeType == "time")
                formControlTypesExtended = FormControlTypesExtended.Zeiterfassung;
            else if (nodeType == "radio")
                formControlTypesExtended = FormControlTypesExtended.Optionsfelder;
            else if (nodeType == "checkbox")
                formControlTypesExtended = FormControlTypesExtended.Kontrollkästchen;
            return formControlTypesExtended;
        }

        /// <summary>
        /// Derives the field name. A radio uses its group name. Other controls try, in order: id,
        /// name, a label whose for attribute matches the node's Id, aria-label, and finally a
        /// generated name. The result is then cleaned and, for non-radio controls only, made
        /// unique.
        /// </summary>
        private string GetPreselectedFormControlNameByNode(HtmlNode node)
        {
            string formControlName = string.Empty;

            if (node.GetAttributeValue("type", string.Empty) == "radio")
            {
                formControlName = node.GetAttributeValue("name", string.Empty);
            }
            else
            {
                if (formControlName == string.Empty && !string.IsNullOrEmpty(node.GetAttributeValue("id", string.Empty)))
                    formControlName = node.GetAttributeValue("id", string.Empty);

                if (formControlName == string.Empty && !string.IsNullOrEmpty(node.GetAttributeValue("name", string.Empty)))
                    formControlName = node.GetAttributeValue("name", string.Empty);

                if (formControlName == string.Empty)
                {
                    // Searches the whole owning document, not just the form. The loop never stops
                    // early, so when several labels match, the last one in document order wins.
                    HtmlNodeCollection htmlLabelList = node.OwnerDocument.DocumentNode.SelectNodes("//label");

                    if (htmlLabelList != null)
                    {
                        foreach (HtmlNode htmlLabel in htmlLabelList)
                        {
                            if(htmlLabel.Attributes.Contains("for"))
                            {
                                string htmlAttributeValueFor = htmlLabel.Attributes["for"].Value;

                                if (node.Id == htmlAttributeValueFor)
                                    formControlName = htmlLabel.InnerText.Trim();
                            }
                        }
                    }
                }

                if (formControlName == string.Empty && !string.IsNullOrEmpty(node.GetAttributeValue("aria-label", string.Empty)))
                    formControlName = node.GetAttributeValue("aria-label", string.Empty);

                if (formControlName == string.Empty)
                {
                    // Example: a type "text" input with no usable attributes, handled as the third
                    // recognized control, sees counter 4 and gets "Baustein_text_4". A textarea or
                    // select has no type attribute, so its generated name is "Baustein__4".
                    formControlName = $"Baustein_{node.GetAttributeValue("type", string.Empty)}_{this.undefControlCounter}";
                }
            }

            // Cleaning applies on every path, radio group names included, e.g. "first-name"
            // becomes "firstname" and "E-Mail Adresse" becomes "EMailAdresse".
            formControlName = RemoveSpecialCharacters(formControlName);

            // Radio names are left without suffixes, so all buttons of a group share one name and
            // collapse in TransfomerItemShouldBeCreated.
            if (node.GetAttributeValue("type", string.Empty) != "radio")
            {
                formControlName = CheckExistingFormControlNames(formControlName);
            }

            return formControlName;
        }

        /// <summary>
        /// Appends the lowest free numeric suffix. If "Name" is taken, the result is "Name_1", and
        /// if that is also taken, "Name_2". Suffixes are always built on the original name, so
        /// "Name_1_1" is never produced. The loop ends because each try is a new string and the
        /// item list is finite.
        /// </summary>
        private string CheckExistingFormControlNames(string formControlName)
        {
            string extendedFormControlName = formControlName;
            int counter = 1;

            while (true)
            {
                if (transform.TransformerItems.Any(x => x.FormControlName == extendedFormControlName))
                {
                    extendedFormControlName = $"{formControlName}_{counter.ToString()}";
                    counter++;
                }
                else
                {
                    break;
                }
            }

            return extendedFormControlName;
        }

        /// <summary>
        /// Derives the display label with a different order than the name: a matching label element
        /// first, then aria-label, id, name, and a generated text. The label is neither cleaned nor
        /// made unique, and a radio's label is its raw group name.
        /// </summary>
        private string GetPreselectedFormControlLabelByNode(HtmlNode node)
        {
            string formControlLabel = string.Empty;

            if (node.GetAttributeValue("type", string.Empty) == "radio")
            {
                formControlLabel = node.GetAttributeValue("name", string.Empty);
            }
            else
            {
                // Uses the same label lookup as the name derivation, so again the last matching
                // label in document order wins.
                HtmlNodeCollection htmlLabelList = node.OwnerDocument.DocumentNode.SelectNodes("//label");

                if (htmlLabelList != null)
                {
                    foreach (HtmlNode htmlLabel in htmlLabelList)
                    {
                        if (htmlLabel.Attributes.Contains("for"))
                        {
                            string htmlAttributeValueFor = htmlLabel.Attributes["for"].Value;

                            if (node.Id == htmlAttributeValueFor)
                                formControlLabel = htmlLabel.InnerText.Trim();
                        }
                    }
                }

                if (formControlLabel == string.Empty && !string.IsNullOrEmpty(node.GetAttributeValue("aria-label", string.Empty)))
                    formControlLabel = node.GetAttributeValue("aria-label", string.Empty);

                if (formControlLabel == string.Empty && !string.IsNullOrEmpty(node.GetAttributeValue("id", string.Empty)))
                    formControlLabel = node.GetAttributeValue("id", string.Empty);

                if (formControlLabel == string.Empty && !string.IsNullOrEmpty(node.GetAttributeValue("name", string.Empty)))
                    formControlLabel = node.GetAttributeValue("name", string.Empty);

                // Uses the same counter value as the name, so a control with no usable attributes
                // gets a matching generated name and label, e.g. "Baustein_text_2" for both.
                if (formControlLabel == string.Empty)
                    formControlLabel = $"Baustein_{node.GetAttributeValue("type", string.Empty)}_{this.undefControlCounter}";
            }

            return formControlLabel;
        }

        private string RemoveSpecialCharacters(string str)
        {
            // Keeps only ASCII letters, digits, underscore and dot. Spaces, hyphens, umlauts and
            // all other characters are removed, so the result may be an empty string.
            return Regex.Replace(str, "[^a-zA-Z0-9_.]+", "", RegexOptions.Compiled);
        }
    }
}
