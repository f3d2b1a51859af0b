/*
 * Builds and checks the tables, relations and transformer item entries that map a form's controls
 * onto the view model's PRIS_Mapping. The create and extend methods walk the same deep control
 * list with one naming scheme: the sanitized form name is the main table, each multi-value or
 * repeat control gets a child table, and each multi-value control inside a repeat gets a
 * grandchild table. Every child table is keyed on ID, with a foreign key named after its parent
 * table. Create appends without checks, extend adds only what is missing, and both return a new
 * transformer mapping holding the item entries they made. Validate rebuilds the same names to test
 * a given mapping against the form.
 */
using System.Linq;
using System.Windows.Threading;
using DalnoFen.AppTransformer.Usercontrol.TransformHelper;
using DalnoFen.AppTransformer.Usercontrol.ViewModels;
using DalnoFen.Interfaces.Pris;
using DalnoFen.Models.BriteNex;
using DalnoFen.Models.Pris;
using DalnoFen.Types;

namespace DalnoFen.AppTransformer.Usercontrol.Helper
{
    internal class TemplateHelper
    {
        /// <summary>
        /// Shared view model that supplies the form model, the PRIS_Mapping both build methods
        /// write into, the helpers and the selected transform mode.
        /// </summary>
        private readonly MainViewModel mainViewModel;

        #region Constructor

        public TemplateHelper(MainViewModel mainViewModel)
        {
            this.mainViewModel = mainViewModel;
        }

        #endregion Constructor

        #region Mapping

        /// <summary>
        /// Appends to PRIS_Mapping without checking what it already holds, so it suits an empty
        /// mapping; a second call duplicates every table and relation. Item entries are made
        /// through CreateTransformerItemEntry on the local transformerMapping, which is what the
        /// method returns.
        /// </summary>
        internal ITransformerMapping CreateStandardTemplateTransformerMapping()
        {
            var transformerMapping =
                new TransformerMapping();

            // BeginInvoke only queues this factory lookup on the UI dispatcher and returns at
            // once, so TransformerFactoryItem may still be unset when this method returns.
            System.Windows.Application.Current.Dispatcher.BeginInvoke(
                DispatcherPriority.Normal,
                new System.Action(() =>
                {
                    mainViewModel.TransformerViewModel.TransformerFactoryItem = mainViewModel.TransformFactory
                        .GetInstance(mainViewModel.TransformSelectorViewModel.SelectedTransformDataModeEnumType);
                }));

            // This name is the main table and the prefix of every child table and foreign key name
            // built below.
            var ixtaToName_MainTableName =
                mainViewModel.TransformerHelper.SanitizeSqlFieldName(mainViewModel.IxtaToModel.Name);

            // The main table gets no key fields, unlike each child table added below.
            mainViewModel.PRIS_Mapping.Tables.Add(new Table { Name = ixtaToName_MainTableName });

            #region formControls

            var formControlsDeep = mainViewModel.CommonHelper.GetIxtaToFormControlsDeep(mainViewModel.IxtaToModel);

            foreach (var formControlDeep in formControlsDeep)
            {
                if (
                    formControlDeep.Type == FormControlType.DataSet
                    || formControlDeep.Type == FormControlType.Options
                    || formControlDeep.Type == FormControlType.Checkbox)
                {
                    // Child tables are named from InputFieldName; e.g. form Order with Options
                    // control Color gives table Order_Color with foreign key Order_ID, assuming
                    // sanitizing keeps those names.
                    var multiInputControlTableName =
                        $"{ixtaToName_MainTableName}_{mainViewModel.TransformerHelper.SanitizeSqlFieldName(formControlDeep.InputFieldName)}";

                    // The item entry points at the control's own child table, not the main table.
                    // Across this method the third flag is true only for plain top-level controls
                    // and the fourth only for controls inside a repeat.
                    mainViewModel.TransformerHelper
                        .CreateTransformerItemEntry(transformerMapping, formControlDeep, true, false, false, false,
                            multiInputControlTableName);

                    mainViewModel.PRIS_Mapping.Tables.Add(new Table
                    {
                        Name = multiInputControlTableName,
                        PrimaryKeyField = "ID",
                        ForeignKeyField = $"{ixtaToName_MainTableName}_ID"
                    });

                    // Links the child table to the main table, matching the child's Order_ID style
                    // foreign key.
                    mainViewModel.PRIS_Mapping.Relations.Add(new Relation
                    {
                        MasterTable = ixtaToName_MainTableName,
                        DetailTable = multiInputControlTableName
                    });
                }
                else if (formControlDeep.Type == FormControlType.Repeat)
                {
                    // The repeat control's table is keyed like a multi-value table under the main
                    // table, and is the parent of everything inside the repeat.
                    var repeatControlTableName =
                        $"{ixtaToName_MainTableName}_{mainViewModel.TransformerHelper.SanitizeSqlFieldName(formControlDeep.InputFieldName)}";

                    mainViewModel.PRIS_Mapping.Tables.Add(new Table
                    {
                        Name = repeatControlTableName,
                        PrimaryKeyField = "ID",
                        ForeignKeyField = $"{ixtaToName_MainTableName}_ID"
                    });

                    mainViewModel.PRIS_Mapping.Relations.Add(new Relation
                    {
                        MasterTable = ixtaToName_MainTableName,
                        DetailTable = repeatControlTableName
                    });

                    // The typed foreach casts each child to FormControl, so a child of any other
                    // IFormControl type throws InvalidCastException.
                    foreach (FormControl inRepeatFormControl in formControlDeep.FormControls)
                    {
                        if (
                            inRepeatFormControl.Type == FormControlType.DataSet
                            || inRepeatFormControl.Type == FormControlType.Options
                            || inRepeatFormControl.Type == FormControlType.Checkbox)
                        {
                            // The grandchild name joins main, repeat and child names, e.g.
                            // Order_Items_Color, and its foreign key Order_Items_ID points at the
                            // repeat table, not the main table.
                            var multiInputControlInRepeatControlTableName =
                                $"{ixtaToName_MainTableName}_{mainViewModel.TransformerHelper.SanitizeSqlFieldName(formControlDeep.InputFieldName)}_{mainViewModel.TransformerHelper.SanitizeSqlFieldName(inRepeatFormControl.InputFieldName)}";

                            mainViewModel.TransformerHelper
                                .CreateTransformerItemEntry(
                                    transformerMapping,
                                    inRepeatFormControl,
                                    true,
                                    false,
                                    false,
                                    true,
                                    multiInputControlInRepeatControlTableName);

                            // Table and relation below hang the grandchild off the repeat table,
                            // giving a three-level chain main, repeat, grandchild.
                            mainViewModel.PRIS_Mapping.Tables.Add(new Table
                            {
                                Name = multiInputControlInRepeatControlTableName,
                                PrimaryKeyField = "ID",
                                ForeignKeyField = $"{repeatControlTableName}_ID"
                            });

                            mainViewModel.PRIS_Mapping.Relations.Add(new Relation
                            {
                                MasterTable = repeatControlTableName,
                                DetailTable = multiInputControlInRepeatControlTableName
                            });
                        }
                        else
                        {
                            // Plain controls inside a repeat become columns of the repeat table
                            // itself, e.g. Qty goes into Order_Items.
                            mainViewModel.TransformerHelper
                                .CreateTransformerItemEntry(
                                    transformerMapping,
                                    inRepeatFormControl,
                                    true,
                                    false,
                                    false,
                                    true,
                                    repeatControlTableName);
                        }
                    }
                }
                else
                {
                    // Any other top-level control, including types not named above, becomes a
                    // column of the main table.
                    mainViewModel.TransformerHelper
                        .CreateTransformerItemEntry(
                            transformerMapping,
                            formControlDeep,
                            true,
                            false,
                            true,
                            false,
                            ixtaToName_MainTableName);
                }
            }

            #endregion formControls

            // If there is one and only one table defined in the PRIS_Mapping
            // the main table has to be added that is the only table in all the map items
            if (mainViewModel.PRIS_Mapping.Tables.Count() == 1)
                mainViewModel.PRIS_Mapping.Relations.Add(new Relation
                {
                    MasterTable = ixtaToName_MainTableName
                });

            // Runs after every branch above has made its entries, so entries from all of them are
            // passed through it.
            mainViewModel.TransformerHelper.SanitizeSqlFieldNames(transformerMapping);

            return transformerMapping;
        }

        /// <summary>
        /// Same walk and naming as the create method, but each table, relation and item entry is
        /// added only if PRIS_Mapping lacks it, so it can be rerun on an existing mapping after the
        /// form gains controls. The returned mapping holds entries only for controls whose
        /// sanitized InputFieldName had no map item yet, not for the whole form.
        /// </summary>
        internal ITransformerMapping ExtendStandardTemplateTransformerMapping()
        {
            var transformerMapping = new TransformerMapping();

            // Same queued factory lookup as in the create method; it may also run after this
            // method has returned.
            System.Windows.Application.Current.Dispatcher.BeginInvoke(
                DispatcherPriority.Normal,
                new System.Action(() =>
                {
                    mainViewModel.TransformerViewModel.TransformerFactoryItem = mainViewModel.TransformFactory
                        .GetInstance(mainViewModel.TransformSelectorViewModel.SelectedTransformDataModeEnumType);
                }));

            var ixtaToName_MainTableName =
                mainViewModel.TransformerHelper.SanitizeSqlFieldName(mainViewModel.IxtaToModel.Name);

            // Matched by name only, so an existing main table keeps whatever key fields it already
            // has.
            if (
                !mainViewModel.PRIS_Mapping.Tables.Any(
                    t => t.Name == ixtaToName_MainTableName)
            )
                mainViewModel.PRIS_Mapping.Tables.Add(new Table { Name = ixtaToName_MainTableName });

            #region formControls

            var formControlsDeep = mainViewModel.CommonHelper.GetIxtaToFormControlsDeep(mainViewModel.IxtaToModel);

            foreach (var formControlDeep in formControlsDeep)
            {
                if (
                    formControlDeep.Type == FormControlType.DataSet
                    || formControlDeep.Type == FormControlType.Options
                    || formControlDeep.Type == FormControlType.Checkbox)
                {
                    var multiInputControlTableName =
                        $"{ixtaToName_MainTableName}_{mainViewModel.TransformerHelper.SanitizeSqlFieldName(formControlDeep.InputFieldName)}";

                    // Existing map items are matched by SourceName alone, ignoring table and
                    // field; e.g. if Color is already mapped anywhere, no entry is made, while the
                    // table and relation checks below still run and may add missing pieces.
                    if (
                        !mainViewModel.PRIS_Mapping.MapItems.Any(
                            m => m.SourceName == mainViewModel.TransformerHelper
                                .SanitizeSqlFieldName(formControlDeep.InputFieldName))
                    )
                        mainViewModel.TransformerHelper
                            .CreateTransformerItemEntry(transformerMapping, formControlDeep, true, false, false, false,
                                multiInputControlTableName);

                    // Checked by name only, so an existing table with other key fields is left
                    // untouched.
                    if (
                        !mainViewModel.PRIS_Mapping.Tables.Any(t => t.Name == multiInputControlTableName)
                    )
                        mainViewModel.PRIS_Mapping.Tables.Add(new Table
                        {
                            Name = multiInputControlTableName,
                            PrimaryKeyField = "ID",
                            ForeignKeyField = $"{ixtaToName_MainTableName}_ID"
                        });

                    // A relation counts only when both ends match, so a relation from another
                    // master does not stand in for this one.
                    if (
                        !mainViewModel.PRIS_Mapping.Relations.Any(r =>
                            r.MasterTable == ixtaToName_MainTableName && r.DetailTable == multiInputControlTableName)
                    )
                        mainViewModel.PRIS_Mapping.Relations.Add(new Relation
                        {
                            MasterTable = ixtaToName_MainTableName, DetailTable = multiInputControlTableName
                        });
                }
                else if (formControlDeep.Type == FormControlType.Repeat)
                {
                    // Repeat table name and keys are built as in the create method, so both
                    // methods produce matching names.
                    var repeatControlTableName =
                        $"{ixtaToName_MainTableName}_{mainViewModel.TransformerHelper.SanitizeSqlFieldName(formControlDeep.InputFieldName)}";

                    if (
                        !mainViewModel.PRIS_Mapping.Tables.Any(t => t.Name == repeatControlTableName)
                    )
                        mainViewModel.PRIS_Mapping.Tables.Add(new Table
                        {
                            Name = repeatControlTableName,
                            PrimaryKeyField = "ID",
                            ForeignKeyField = $"{ixtaToName_MainTableName}_ID"
                        });

                    // Added only when missing, so rerunning never doubles the main to repeat link.
                    if (
                        !mainViewModel.PRIS_Mapping.Relations.Any(r =>
                            r.MasterTable == ixtaToName_MainTableName && r.DetailTable == repeatControlTableName)
                    )
                        mainViewModel.PRIS_Mapping.Relations.Add(new Relation
                        {
                            MasterTable = ixtaToName_MainTableName, DetailTable = repeatControlTableName
                        });

                    foreach (var inRepeatingFormControlItem in formControlDeep.FormControls)
                    {
                        // Explicit cast: a child that is not a FormControl throws
                        // InvalidCastException.
                        var inRepeatingFormControl =
                            (FormControl)inRepeatingFormControlItem;

                        if (
                            inRepeatingFormControl.Type == FormControlType.DataSet
                            || inRepeatingFormControl.Type == FormControlType.Options
                            || inRepeatingFormControl.Type == FormControlType.Checkbox)
                        {
                            // E.g. form Order, repeat Items and Options child Color give
                            // Order_Items_Color.
                            var multiInputControlInRepeatControlTableName =
                                $"{ixtaToName_MainTableName}_{mainViewModel.TransformerHelper.SanitizeSqlFieldName(formControlDeep.InputFieldName)}_{mainViewModel.TransformerHelper.SanitizeSqlFieldName(inRepeatingFormControl.InputFieldName)}";

                            // Skipped when any map item already has this child's sanitized name as
                            // SourceName, whatever table it points at.
                            if (
                                !mainViewModel.PRIS_Mapping.MapItems.Any(
                                    m => m.SourceName == mainViewModel.TransformerHelper
                                        .SanitizeSqlFieldName(inRepeatingFormControl.InputFieldName))
                            )
                                mainViewModel.TransformerHelper
                                    .CreateTransformerItemEntry(
                                        transformerMapping,
                                        inRepeatingFormControl,
                                        true,
                                        false,
                                        false,
                                        true,
                                        multiInputControlInRepeatControlTableName);

                            // The foreign key points at the repeat table, e.g. Order_Items_ID, not
                            // at the main table.
                            if (
                                !mainViewModel.PRIS_Mapping.Tables.Any(t =>
                                    t.Name == multiInputControlInRepeatControlTableName)
                            )
                                mainViewModel.PRIS_Mapping.Tables.Add(new Table
                                {
                                    Name = multiInputControlInRepeatControlTableName,
                                    PrimaryKeyField = "ID",
                                    ForeignKeyField = $"{repeatControlTableName}_ID"
                                });

                            // Relation from repeat table to grandchild, matched on both ends
                            // before adding.
                            if (
                                !mainViewModel.PRIS_Mapping.Relations.Any(r =>
                                    r.MasterTable == repeatControlTableName &&
                                    r.DetailTable == multiInputControlInRepeatControlTableName)
                            )
                                mainViewModel.PRIS_Mapping.Relations.Add(new Relation
                                {
                                    MasterTable = repeatControlTableName,
                                    DetailTable = multiInputControlInRepeatControlTableName
                                });
                        }
                        else
                        {
                            // Plain repeat children map into the repeat table, again only if their
                            // source name is not yet mapped.
                            if (
                                !mainViewModel.PRIS_Mapping.MapItems.Any(
                                    m => m.SourceName == mainViewModel.TransformerHelper
                                        .SanitizeSqlFieldName(inRepeatingFormControl.InputFieldName))
                            )
                                mainViewModel.TransformerHelper
                                    .CreateTransformerItemEntry(
                                        transformerMapping,
                                        inRepeatingFormControl,
                                        true,
                                        false,
                                        false,
                                        true,
                                        repeatControlTableName);
                        }
                    }
                }
                else
                {
                    // Plain top-level controls map into the main table, under the same source name
                    // check as above.
                    if (
                        !mainViewModel.PRIS_Mapping.MapItems.Any(
                            m => m.SourceName == mainViewModel.TransformerHelper.SanitizeSqlFieldName(
                                     formControlDeep.InputFieldName))
                    )
                        mainViewModel.TransformerHelper
                            .CreateTransformerItemEntry(
                                transformerMapping,
                                formControlDeep,
                                true,
                                false,
                                true,
                                false,
                                ixtaToName_MainTableName);
                }
            }

            #endregion formControls

            // If there is one and only one table defined in the PRIS_Mapping
            // the main table has to be added that is the only table in all the map items and all rels exists
            if
            (mainViewModel.PRIS_Mapping.Tables.Count() == 1
             && !mainViewModel.PRIS_Mapping.Relations.Any(r => r.MasterTable == ixtaToName_MainTableName)
            )
                mainViewModel.PRIS_Mapping.Relations.Add(new Relation
                {
                    MasterTable = ixtaToName_MainTableName
                });

            // Run after all new entries exist; entries skipped above are not in this mapping and
            // are not touched.
            mainViewModel.TransformerHelper.SanitizeSqlFieldNames(transformerMapping);

            return transformerMapping;
        }

        /// <summary>
        /// Runs every check without stopping early and returns false if any fails, so the result
        /// does not tell which rule broke. Names come from the view model's form, while the tables,
        /// relations and items tested come from the argument. Controls with no map item for their
        /// sanitized InputFieldName are skipped, so an unmapped control never makes the mapping
        /// invalid.
        /// </summary>
        internal bool ValidateStandardTemplatePRISMapping(Mapping pRISMapping)
        {
            var isValid = true;

            var ixtaToName_MainTableName =
                mainViewModel.TransformerHelper.SanitizeSqlFieldName(mainViewModel.IxtaToModel.Name);

            // Same control list the build methods walk, so names line up with what they produce.
            var ixtaToFormControlsDeep = mainViewModel.CommonHelper.GetIxtaToFormControlsDeep(mainViewModel.IxtaToModel);
            var pRISMapping_MapItems = pRISMapping.MapItems;

            // check main table
            if (pRISMapping.Tables.FirstOrDefault()?.Name != ixtaToName_MainTableName)
            {
                // Fails when the first table is not the main table, including when Tables is empty
                // and FirstOrDefault yields null.
                isValid = false;
            }

            // check tables
            foreach (var formControlDeep in ixtaToFormControlsDeep)
            {
                if (
                    formControlDeep.Type == FormControlType.DataSet
                    || formControlDeep.Type == FormControlType.Options
                    || formControlDeep.Type == FormControlType.Checkbox)
                {
                    // A multi-value control is checked only when some map item already uses its
                    // source name.
                    if (pRISMapping_MapItems.Any(m =>
                        m.SourceName == mainViewModel.TransformerHelper
                            .SanitizeSqlFieldName(formControlDeep.InputFieldName)))
                    {
                        // check if map item (col) exists in PRIS table
                        var multiInputControlTableName =
                            $"{ixtaToName_MainTableName}_{mainViewModel.TransformerHelper.SanitizeSqlFieldName(formControlDeep.InputFieldName)}";

                        // The item must sit in the control's own table with Field equal to its
                        // sanitized InputFieldName; e.g. Color must map to table Order_Color,
                        // field Color.
                        if (
                            !pRISMapping_MapItems.Any(m =>
                                m.SourceName == mainViewModel.TransformerHelper.SanitizeSqlFieldName(
                                    formControlDeep.InputFieldName)
                                && m.Table == multiInputControlTableName
                                && m.Field == mainViewModel.TransformerHelper.SanitizeSqlFieldName(
                                    formControlDeep.InputFieldName)
                            )
                        )
                        {
                            isValid = false;
                        }

                        // Key fields must equal exactly what the build methods write: ID and, for
                        // form Order, Order_ID.
                        if (
                            !pRISMapping.Tables.Any(x =>
                                x.Name == multiInputControlTableName
                                && x.PrimaryKeyField == "ID"
                                && x.ForeignKeyField == $"{ixtaToName_MainTableName}_ID")
                        )
                        {
                            isValid = false;
                        }

                        // The main to child relation must exist with both ends as named.
                        if (
                            !pRISMapping.Relations.Any(x =>
                                x.MasterTable == ixtaToName_MainTableName
                                && x.DetailTable == multiInputControlTableName)
                        )
                        {
                            isValid = false;
                        }
                    }
                }
                else if (formControlDeep.Type == FormControlType.Repeat)
                {
                    // The repeat table is tested only below, when a multi-value child is mapped; a
                    // repeat whose children are all plain only needs their items to point at it.
                    var repeatControlTableName =
                        $"{ixtaToName_MainTableName}_{mainViewModel.TransformerHelper.SanitizeSqlFieldName(formControlDeep.InputFieldName)}";

                    foreach (var inRepeatFormControlItem in formControlDeep.FormControls)
                    {
                        // Explicit cast: a child that is not a FormControl throws
                        // InvalidCastException.
                        var inRepeatFormControl = (FormControl)inRepeatFormControlItem;

                        if (
                            inRepeatFormControl.Type == FormControlType.DataSet
                            || inRepeatFormControl.Type == FormControlType.Options
                            || inRepeatFormControl.Type == FormControlType.Checkbox)
                        {
                            // check if map item (col) exists in table; if map item exists
                            if (pRISMapping_MapItems.Any(m =>
                                m.SourceName == mainViewModel.TransformerHelper
                                    .SanitizeSqlFieldName(inRepeatFormControl.InputFieldName)))
                            {
                                // E.g. form Order, repeat Items and child Color give
                                // Order_Items_Color.
                                var multiInputControlInRepeatControlTableName =
                                    $"{ixtaToName_MainTableName}_{mainViewModel.TransformerHelper.SanitizeSqlFieldName(formControlDeep.InputFieldName)}_{mainViewModel.TransformerHelper.SanitizeSqlFieldName(inRepeatFormControl.InputFieldName)}";

                                // The grandchild item must use the grandchild table and the
                                // child's own sanitized name as field.
                                if (
                                    !pRISMapping_MapItems.Any(m =>
                                        m.SourceName == mainViewModel.TransformerHelper.SanitizeSqlFieldName(
                                            inRepeatFormControl.InputFieldName)
                                        && m.Table == multiInputControlInRepeatControlTableName
                                        && m.Field == mainViewModel.TransformerHelper.SanitizeSqlFieldName(
                                            inRepeatFormControl.InputFieldName)
                                    )
                                )
                                {
                                    isValid = false;
                                }

                                // The grandchild's foreign key must name the repeat table, e.g.
                                // Order_Items_ID.
                                if (
                                    !pRISMapping.Tables.Any(x =>
                                        x.Name == multiInputControlInRepeatControlTableName
                                        && x.PrimaryKeyField == "ID"
                                        && x.ForeignKeyField == $"{repeatControlTableName}_ID")
                                )
                                {
                                    isValid = false;
                                }

                                if (
                                    !pRISMapping.Relations.Any(x =>
                                        x.MasterTable == repeatControlTableName
                                        && x.DetailTable == multiInputControlInRepeatControlTableName)
                                )
                                {
                                    isValid = false;
                                }

                                // The repeat table and its link to the main table are rechecked
                                // for each mapped multi-value child, with the same outcome each
                                // time.
                                if (
                                    !pRISMapping.Tables.Any(x =>
                                        x.Name == repeatControlTableName
                                        && x.PrimaryKeyField == "ID"
                                        && x.ForeignKeyField == $"{ixtaToName_MainTableName}_ID")
                                )
                                {
                                    isValid = false;
                                }

                                if (
                                    !pRISMapping.Relations.Any(x =>
                                        x.MasterTable == ixtaToName_MainTableName
                                        && x.DetailTable == repeatControlTableName)
                                )
                                {
                                    isValid = false;
                                }
                            }
                        }
                        else if (pRISMapping_MapItems.Any(
                                     m => m.SourceName == mainViewModel.TransformerHelper.SanitizeSqlFieldName(
                                         inRepeatFormControl.InputFieldName)
                                 )
                                 && !pRISMapping_MapItems.Any(m =>
                                     m.SourceName == mainViewModel.TransformerHelper.SanitizeSqlFieldName(
                                         inRepeatFormControl.InputFieldName)
                                     && m.Table == repeatControlTableName
                                     && m.Field == mainViewModel.TransformerHelper.SanitizeSqlFieldName(
                                         inRepeatFormControl.InputFieldName)
                                 )
                        )
                        {
                            isValid = false;
                        }
                    }
                }
                else
                {
                    // A plain top-level control follows the same rule against the main table:
                    // mapped anywhere means it must be mapped there.
                    if (pRISMapping_MapItems.Any(m =>
                            m.SourceName == mainViewModel.TransformerHelper.SanitizeSqlFieldName(
                                formControlDeep.InputFieldName)) &&
                        !pRISMapping_MapItems.Any(m =>
                            m.SourceName == mainViewModel.TransformerHelper.SanitizeSqlFieldName(
                                formControlDeep.InputFieldName)
                            && m.Table == ixtaToName_MainTableName
                            && m.Field == mainViewModel.TransformerHelper.SanitizeSqlFieldName(
                                formControlDeep.InputFieldName))
                    )
                    {
                        isValid = false;
                    }
                }
            }

            // True only if the main table check and every per-control check above passed.
            return isValid;
        }

        #endregion Mapping
    }
}
