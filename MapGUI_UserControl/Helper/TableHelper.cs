/*
 * Queries SQL Server through the view model's connection string for the names of a table's
 * primary-key columns, and reports any failure in an error box.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Data.SqlClient;
using System.Windows;
using Microsoft.WindowsAPICodePack.Shell;
using DalnoFen.Types;

namespace MapGUI_UserControl.Helper
{
    internal class TableHelper
    {
        private readonly MappingGUI_UserControl.MapGUI_UserControl_ViewModel viewModel;

        public TableHelper(MappingGUI_UserControl.MapGUI_UserControl_ViewModel viewModel)
        {
            this.viewModel = viewModel;
        }

        /// <summary>
        /// Returns the columns belonging to primary-key constraints of tables with this name in any
        /// schema, in the order the server returns them, unsorted. A null name is sent as DBNull,
        /// which matches no row, so the result is empty.
        /// </summary>
        internal List<string> GetTableIdentityFieldNames(string tableName)
        {
            List<string> sqlTableIndentityFieldNames = new List<string>();

            try
            {
                using (var connection = new SqlConnection(this.viewModel.SqlConnectionString))
                {
                    // Connect to the database then bail out if connection is miss
                    connection.Open();

                    string query = "SELECT column_name FROM INFORMATION_SCHEMA.KEY_COLUMN_USAGE WHERE OBJECTPROPERTY(OBJECT_ID(constraint_name), 'IsPrimaryKey') = 1 AND table_name = @tableName";
                    using (var command = new SqlCommand(query, connection))
                    {
                        command.Parameters.AddWithValue("@tableName", (object)tableName ?? DBNull.Value);
                        using (IDataReader dr = command.ExecuteReader())
                        {
                            while (dr.Read())
                            {
                                sqlTableIndentityFieldNames.Add(dr[0].ToString());
                            }
                        }
                    }
                }

                return sqlTableIndentityFieldNames;
            }
            catch (Exception ex)
            {
                // Errors are always shown here, and the list returned holds whatever column names
                // were read before the failure.
                MessageBox.Show($"Fehler: {ex.Message}", $"Ermittlung der Tabellen-Identitätsfelder - {ex.Source}",
                    MessageBoxButton.OK, MessageBoxImage.Error);
                return sqlTableIndentityFieldNames;
            }
        }
    }
}
