/*
 * Builds the bare list of table entries for a mapping from a form's controls, using the shared
 * view model's helpers to sanitize names and to collect the controls. Only table names are set;
 * key fields and relations are left empty.
 */
using DalnoFen.AppTransformer.Usercontrol.ViewModels;
using DalnoFen.Interfaces.BriteNex;
using DalnoFen.Models.BriteNex;
using DalnoFen.Models.Pris;
using DalnoFen.Types;

namespace DalnoFen.AppTransformer.Usercontrol.Helper
{
    internal class TablesHelper
    {
        private readonly MainViewModel mainViewModel;

        #region Constructor

        public TablesHelper(MainViewModel mainViewModel)
        {
            this.mainViewModel = mainViewModel;
        }

        #endregion Constructor

        #region Tables

        internal void CreateStandardTables(
            IxtaTo ixtaTo,
            Mapping pRISMapping)
        {
            // Every table name starts with this sanitized form name, so child tables are grouped
            // under the main table by prefix.
            var ixtaToName_MainTableName = mainViewModel.TransformerHelper
                .SanitizeSqlFieldName(ixtaTo.Name);

            // The main table is added first, and nothing here checks for existing entries, so
            // calling this twice on one mapping adds every table twice.
            pRISMapping.Tables.Add(new Table { Name = ixtaToName_MainTableName });

            var formControlsDeep = mainViewModel.CommonHelper.GetIxtaToFormControlsDeep(ixtaTo);

            foreach (var formControlDeep in formControlsDeep)
            {
                if (
                    formControlDeep.Type == FormControlType.DataSet
                    || formControlDeep.Type == FormControlType.Options
                    || formControlDeep.Type == FormControlType.Checkbox)
                {
                    // Multi-value controls get their own table, named from the control's Name
                    // rather than its InputFieldName.
                    pRISMapping.Tables.Add(new Table
                    {
                        Name =
                            $"{ixtaToName_MainTableName}_{mainViewModel.TransformerHelper.SanitizeSqlFieldName(formControlDeep.Name)}"
                    });
                }

                if (formControlDeep.Type == FormControlType.Repeat)
                {
                    pRISMapping.Tables.Add(new Table
                    {
                        Name =
                            $"{ixtaToName_MainTableName}_{mainViewModel.TransformerHelper.SanitizeSqlFieldName(formControlDeep.Name)}"
                    });

                    // Only the direct children of a repeat are scanned here; e.g. form Order,
                    // repeat Items and child checkbox Tags give Order, Order_Items and
                    // Order_Items_Tags, if sanitizing leaves those names unchanged.
                    foreach (IFormControl inRepeatFormControl in formControlDeep.FormControls)
                    {
                        if (
                            inRepeatFormControl.Type == FormControlType.DataSet
                            || inRepeatFormControl.Type == FormControlType.Options
                            || inRepeatFormControl.Type == FormControlType.Checkbox)
                        {
                            pRISMapping.Tables.Add(new Table
                            {
                                Name =
                                    $"{ixtaToName_MainTableName}_{mainViewModel.TransformerHelper.SanitizeSqlFieldName(formControlDeep.Name)}_{mainViewModel.TransformerHelper.SanitizeSqlFieldName(inRepeatFormControl.Name)}"
                            });
                        }
                    }
                }
            }
        }

        #endregion Tables
    }
}
