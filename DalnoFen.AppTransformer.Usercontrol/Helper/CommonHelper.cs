/*
 * Holds one MainViewModel and works only through it: it lists table and column names of the SQL
 * Server database named by the view model's connection string, builds or empties the PRIS mapping,
 * and turns the page control tree of the loaded IxtaTo model into lists of controls or input field
 * names. OnNewIxtaToLoaded and Reset put the view model back to its start state when a model with
 * another Id arrives. The SQL lookups show failures in a German message box and return what they
 * collected instead of throwing. SetCmbBoxToEditMode is a mouse handler for DataGrid cells.
 */
namespace DalnoFen.AppTransformer.Usercontrol.Helper
{
    using DalnoFen.AppTransformer.Usercontrol.ViewModels;
    using DalnoFen.Interfaces.Pris;
    using DalnoFen.Models.BriteNex;
    using DalnoFen.Models.Pris;

    using System;
    using System.Collections.Generic;
    using System.Data;
    using System.Data.SqlClient;
    using System.Linq;
    using System.Windows;
    using System.Windows.Controls;
    using System.Windows.Input;

    internal class CommonHelper
    {
        /// <summary>
        /// Every method reads or writes state through this view model, so results depend on its
        /// current IxtaToModel, PRIS_Mapping and connection string.
        /// </summary>
        private readonly MainViewModel mainViewModel;

        /// <summary>
        /// The common helper
        /// </summary>
        /// <param name="mainViewModel">The main view model.</param>
        public CommonHelper(MainViewModel mainViewModel)
        {
            this.mainViewModel = mainViewModel;
        }

        /// <summary>
        /// Gets the SQL table names.
        /// </summary>
        /// <returns></returns>
        internal List<string> GetSqlTableNames()
        {
            List<string> result = new List<string>();
            try
            {
                // A new connection is opened and disposed on each call; nothing stays open between
                // calls.
                using (SqlConnection sqlConnecion = new SqlConnection(mainViewModel.DatabaseViewModel.SqlConnectionString))
                {
                    sqlConnecion.Open();
                    using (var command = new SqlCommand("SELECT name from sys.databases", sqlConnecion))
                    {
                        if (sqlConnecion.State == ConnectionState.Open)
                        {
                            // The SqlClient schema collection "Tables" has the table name in its
                            // third column (catalog, schema, name, type), so index 2 gives bare
                            // names without schema; same-named tables in two schemas appear twice.
                            result = sqlConnecion.GetSchema("Tables").AsEnumerable().Select(s => s[2].ToString()).ToList();
                        }
                    }
                }
                // Sorted with the default culture-aware comparison, so callers get alphabetical
                // order, not database order.
                result.Sort();
                return result;
            }
            catch (Exception ex)
            {
                // Errors are shown, not rethrown; the returned list is then normally still empty.
                MessageBox.Show(string.Format("Fehler: {0}", ex.Message),
                    string.Format("Ermittlung der SQL Tabellennamen - {0}", ex.Source), MessageBoxButton.OK, MessageBoxImage.Error);
                return result;
            }
        }

        /// <summary>
        /// Gets the SQL field names.
        /// </summary>
        /// <param name="tableName">Name of the table.</param>
        /// <returns></returns>
        internal List<string> GetSqlFieldNames(string tableName)
        {
            List<string> result = new List<string>();

            // A null table name returns an empty list without opening a connection.
            if (tableName == null)
            {
                return result;
            }

            try
            {
                using (SqlConnection sqlConnecion = new SqlConnection(mainViewModel.DatabaseViewModel.SqlConnectionString))
                {
                    sqlConnecion.Open();
                    using (var command =
                            new SqlCommand(
                                "select c.name from sys.columns c inner join sys.tables t on t.object_id = c.object_id and t.name = @tableName and t.type = 'U'",
                                sqlConnecion))
                    {
                        command.Parameters.AddWithValue("@tableName", tableName);
                        using (var dataReader = command.ExecuteReader())
                        {
                            while (dataReader.Read())
                            {
                                result.Add(dataReader[0].ToString());
                            }
                        }
                    }
                }
                result.Sort();
                return result;
            }
            catch (Exception ex)
            {
                // Here the columns read before the failure are returned.
                MessageBox.Show(string.Format("Fehler: {0}", ex.Message), string.Format("Ermittlung der SQL Feldnamen - {0}", ex.Source), MessageBoxButton.OK, MessageBoxImage.Error);
                return result;
            }
        }

        /// <summary>
        /// Gets the defined table names.
        /// </summary>
        /// <returns></returns>
        internal List<string> GetDefinedTableNames()
        {
            var result = new List<string>();

            // Names follow the mapping's order, duplicates included; null Tables gives an empty
            // list.
            if (mainViewModel.PRIS_Mapping.Tables != null)
            {

                foreach (ITable mpTable in mainViewModel.PRIS_Mapping.Tables)
                {
                    result.Add(mpTable.Name);
                }

                return result;
            }

            return result;
        }

        /// <summary>
        /// Erstellt ein neues Basis-Mapping.
        /// </summary>
        /// <returns>Confd.Mapping.</returns>
        internal Mapping CreateNewBasicPrisMapping(IxtaTo ixtaToModel)
        {
            // Builds a separate Mapping and leaves mainViewModel.PRIS_Mapping untouched; Reset
            // assigns the result.
            var confdMapping = new Mapping();
            if (confdMapping != null)
            {
                if (confdMapping.Database == null)
                {
                    confdMapping.Database = new Database();
                }

                // Without a model or model name only Database is set; AppName, the versions and
                // Name are not assigned.
                if(ixtaToModel != null &&
                    !string.IsNullOrEmpty(ixtaToModel.Name))
                {
                    confdMapping.AppName = ixtaToModel.Name;
                    confdMapping.AppVersion = "1.0";
                    confdMapping.XmlVersion = "2.0";
                    // The timestamp is day, month, four-digit year, then 24-hour time to the
                    // second, so two mappings made in the same second get the same name.
                    confdMapping.Name = $"BasicCreatorMapping_{DateTime.Now.ToString("ddMMyyyy-HHmmss")}";
                }
            }
            return confdMapping;
        }

        /// <summary>
        /// Creates the new Confd.Mapping.
        /// </summary>
        /// <returns></returns>
        internal Mapping CreateBasicPrisMapping(IxtaTo ixtaToModel)
        {
            // Works on the view model's current mapping in place, so every holder of that instance
            // sees the emptied lists; a null mapping comes back as null.
            Mapping confdMapping = mainViewModel.PRIS_Mapping;

            if (confdMapping != null)
            {
                if (confdMapping.Database == null)
                {
                    confdMapping.Database = new Database();
                }
                // MapItems, Tables and Relations are emptied but Database is kept, so settings
                // such as IsDatabaseOrganice survive.
                confdMapping.MapItems.Clear();
                confdMapping.Tables.Clear();
                confdMapping.Relations.Clear();

                if (ixtaToModel != null &&
                    !string.IsNullOrEmpty(ixtaToModel.Name))
                {
                    confdMapping.AppName = ixtaToModel.Name;
                    confdMapping.AppVersion = "1.0";
                    confdMapping.XmlVersion = "2.0";
                    // The name starts with the model name, e.g. model name Orders gives
                    // Orders_CreatorMapping_ followed by the timestamp.
                    confdMapping.Name = $"{ixtaToModel.Name}_CreatorMapping_{DateTime.Now.ToString("ddMMyyyy-HHmmss")}";
                }
            }
            return confdMapping;
        }

        /// <summary>
        /// Erstellt eine flache Auflistung aller FormControls
        /// </summary>
        /// <param name="ixtaTo"></param>
        /// <returns></returns>
        internal List<FormControl> GetIxtaToFormControlsFlat(IxtaTo ixtaTo)
        {
            // Reads mainViewModel.IxtaToModel. Page root controls are not added, only their
            // descendants, in depth-first pre-order. Example: root R, child A, grandchild B gives
            // [A, B].
            List<FormControl> result = new List<FormControl>();
            foreach (DalnoFen.Models.BriteNex.Page page in mainViewModel.IxtaToModel.Pages)
            {
                foreach (FormControl content in page.Content)
                {
                    loopIxtaToModelFlat(content, result);
                }
            }
            return result;
        }

        /// <summary>
        /// Erstellt Liste aller FormControls (flaches Erstellen der einzelnen FormControls aus dem scannen des IxtaTo)
        /// </summary>
        /// <param name="formControl"></param>
        /// <param name="formControls"></param>
        private void loopIxtaToModelFlat(FormControl formControl, List<FormControl> formControls)
        {
            // Each child is added before its own children are visited, which gives the pre-order
            // of the list.
            foreach (FormControl fc in formControl.FormControls)
            {
                formControls.Add(fc);
                loopIxtaToModelFlat(fc, formControls);
            }
        }

        /// <summary>
        /// Erstellt eine tiefe Auflistung aller FormControls
        /// </summary>
        /// <param name="ixtaTo"></param>
        /// <returns></returns>
        internal List<FormControl> GetIxtaToFormControlsDeep(IxtaTo ixtaTo)
        {
            // Reads mainViewModel.IxtaToModel, not the parameter; for each page root only its
            // direct children are collected and grandchildren are not visited.
            List<FormControl> result = new List<FormControl>();
            foreach (DalnoFen.Models.BriteNex.Page page in mainViewModel.IxtaToModel.Pages)
            {
                foreach (FormControl content in page.Content)
                {
                    loopIxtaToModelDeep(content, result);
                }
            }
            // Distinct uses FormControl's equality, so a control listed under two roots appears
            // once.
            return result.Distinct().ToList();
        }

        /// <summary>
        /// Erstellt Liste aller FormControls (tiefes Erstellen der einzelnen FormControls aus dem scannen des IxtaTo)
        /// </summary>
        /// <param name="formControl"></param>
        /// <param name="formControls"></param>
        private void loopIxtaToModelDeep(FormControl formControl, List<FormControl> formControls)
        {
            foreach (FormControl fc in formControl.FormControls)
            {
                formControls.Add(fc);
            }
        }

        /// <summary>
        /// Walks the passed model, which must not be null; page roots are not checked themselves,
        /// only their descendants.
        /// </summary>
        internal List<string> GetIxtaToFormControlNames(IxtaTo ixtaToModel)
        {
            List<string> result = new List<string>();
            foreach (DalnoFen.Models.BriteNex.Page page in ixtaToModel.Pages)
            {
                foreach (FormControl content in page.Content)
                {
                    GetIxtaToFormControlNamesLoopRecursive(content, result);
                }
            }
            return result;
        }

        private void GetIxtaToFormControlNamesLoopRecursive(FormControl formControl, List<string> formControlNames)
        {
            foreach (FormControl fc in formControl.FormControls)
            {
                // Non-input controls add nothing but are still descended into, so inputs inside
                // containers are found; names are added as stored, including null or repeated
                // ones.
                if (fc.IsInputField)
                {
                    formControlNames.Add(fc.InputFieldName);
                }
                GetIxtaToFormControlNamesLoopRecursive(fc, formControlNames);
            }
        }

        /// <summary>
        /// if the ID of the IxtaTo has changed -> Reset()
        /// </summary>
        internal void OnNewIxtaToLoaded()
        {
            // A model with the same Id keeps all user work; the Id is stored before Reset, so a
            // second call with the same model does not reset again.
            if (mainViewModel.IxtaToModel.Id != mainViewModel.LastIxtaToId)
            {
                mainViewModel.LastIxtaToId = mainViewModel.IxtaToModel.Id;
                Reset();
            }
        }

        /// <summary>
        /// Resets this instance.
        /// </summary>
        internal void Reset()
        {
            // Shows the selector view and selects the first transform mode, which needs
            // TransformDataModeTypes to be non-empty, before the mapping is replaced.
            mainViewModel.DisplayViewModel = mainViewModel.TransformSelectorViewModel;
            mainViewModel.TransformSelectorViewModel.SelectedTransformDataModeType = mainViewModel.TransformSelectorViewModel.TransformDataModeTypes.First();
            // Replaces the mapping object instead of clearing it, so old references keep the
            // previous content; the transformer mapping is dropped with it.
            mainViewModel.PRIS_Mapping = mainViewModel.CommonHelper.CreateNewBasicPrisMapping(mainViewModel.IxtaToModel);
            mainViewModel.TransformerViewModel.TransformerMapping = null;
            mainViewModel.CreatorViewModel.IsCreateChosenFormatBtnEnabled = true;
            mainViewModel.HasUserInput = false;
        }

        /// <summary>
        /// Add logging information to the debug window
        /// </summary>
        /// <param name="debugText"></param>
        internal void WriteToAppCreatorDebugWindow(string debugText)
        {
            // Each entry is one line with an HH:mm:ss timestamp; the text only grows.
            mainViewModel.CreatorViewModel.DebugInformationsWindowText += $"{DateTime.Now.ToString("HH:mm:ss")}: {debugText}\n";
        }


        /// <summary>
        /// Ermittelt anhand der aufstehenden SQl-Tabellen und der tatsächlichen Datenbanktabellen, ob schon eine organice Datenbank verwendet wird
        /// </summary>
        internal void IsDatabaseOrganice()
        {
            // If the connection fails, GetSqlTableNames shows an error and returns an empty list,
            // so the flag ends as false.
            var sqlTableNames = GetSqlTableNames();

            // Both tables must exist; Contains compares case-sensitively and names carry no
            // schema, so any schema counts.
            if (sqlTableNames.Contains("__Org_Documents") && sqlTableNames.Contains("__Org_Sessions"))
            {
                mainViewModel.PRIS_Mapping.Database.IsDatabaseOrganice = true;
            }
            else
            {
                mainViewModel.PRIS_Mapping.Database.IsDatabaseOrganice = false;
            }
        }

        /// <summary>
        /// Umsetzen, dass das ComboBox- bzw. DataGrid- Cell-Item in den Edit-Modus versetzt wird, wenn der User auf die Zelle klickt
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        internal void SetCmbBoxToEditMode(object sender, MouseButtonEventArgs e)
        {
            DataGridCell dataGridCell = sender as DataGridCell;

            DependencyObject parent = System.Windows.Media.VisualTreeHelper.GetParent(dataGridCell);
            // Climbs the visual tree to the owning grid; the exact type test means a grid of a
            // DataGrid subclass is not found and the click is ignored.
            while (parent != null && parent.GetType() != typeof(DataGrid))
            {
                parent = System.Windows.Media.VisualTreeHelper.GetParent(parent);
            }

            var dataGrid = parent as DataGrid;

            if (!dataGridCell.IsEditing && dataGrid != null)
            {
                // Focus and CurrentCell come first so BeginEdit applies to this cell; BeginEdit
                // then builds the editing template.
                dataGridCell.Focus();
                dataGrid.CurrentCell = new DataGridCellInfo(dataGridCell);
                dataGrid.BeginEdit();

                // The cast expects the cell content to be a ContentPresenter; its first visual
                // child, e.g. the ComboBox of the editing template, gets focus so the user can
                // pick without a second click.
                var contentPresenter = (ContentPresenter)dataGridCell.Content;
                if (contentPresenter != null && System.Windows.Media.VisualTreeHelper.GetChildrenCount(contentPresenter) > 0)
                {
                    if (System.Windows.Media.VisualTreeHelper.GetChild(contentPresenter, 0) is Control control)
                    {
                        control.Focus();
                    }
                }
            }
        }
    }
}
