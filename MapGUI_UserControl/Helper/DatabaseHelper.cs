/*
 * Keeps the mapping's encrypted connection string and its editable parts in step, lists reachable
 * SQL servers and databases, and tests connectivity. The plain string lives in
 * viewModel.SqlConnectionString and the encrypted one in PRIS_Mapping.Database.ConnectionString.
 * SplitMappingConnectionStringToProps fills the editable fields from the stored string.
 * UpdateSqlConnectionString rebuilds and re-encrypts it from those fields. The database listing
 * and the connection test read the plain string, so it must be built first. While
 * viewModel.OnMappingLoadedIsActive is true, connection-failure dialogs are suppressed and the
 * stored encrypted string is not overwritten.
 */
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Data;
using System.Data.Sql;
using SqlDataSourceEnumerator = Microsoft.Data.Sql.SqlDataSourceEnumerator;
using System.Data.SqlClient;
using System.Linq;
using System.Windows;
using System.Windows.Controls;
using MappingGUI_UserControl;
using DalnoFen.Models.Pris;

namespace MapGUI_UserControl.Helper
{
    class DatabaseHelper
    {
        private readonly MapGUI_UserControl_ViewModel viewModel;

        public DatabaseHelper(MapGUI_UserControl_ViewModel viewModel)
        {
            this.viewModel = viewModel;
        }

        /// <summary>
        /// Decrypts the stored connection string and spreads it over the Database properties and
        /// the password box. If nothing is stored, only the plain string and the password box are
        /// cleared.
        /// </summary>
        internal void SplitMappingConnectionStringToProps()
        {
            if (viewModel.PRIS_Mapping.Database != null && viewModel.PRIS_Mapping.Database.ConnectionString != null && viewModel.PRIS_Mapping.Database.ConnectionString != string.Empty)
            {
                try
                {
                    viewModel.SqlConnectionString = DalnoFen.Portal.EncryptionHelper.Decrypt(viewModel.PRIS_Mapping.Database.ConnectionString);
                    SqlConnectionStringBuilder sqlBuilder = new SqlConnectionStringBuilder();
                    sqlBuilder.ConnectionString = viewModel.SqlConnectionString;
                    viewModel.PRIS_Mapping.Database.ServerName = sqlBuilder.DataSource;
                    viewModel.PRIS_Mapping.Database.DatabaseName = sqlBuilder.InitialCatalog;
                    // The authentication mode is stored as a display string.
                    // UpdateSqlConnectionString compares against the same literal, so both places
                    // must use the same text.
                    if (sqlBuilder.IntegratedSecurity == true)
                        viewModel.PRIS_Mapping.Database.AuthenticationMode = "Windows-Authentifizierung";
                    else
                        viewModel.PRIS_Mapping.Database.AuthenticationMode = "SQL Server-Authentifizierung";
                    viewModel.PRIS_Mapping.Database.UserName = sqlBuilder.UserID;
                    (viewModel.MapGUI_UserControlView.FindName("SqlPasswordTxtBox") as PasswordBox).Password = sqlBuilder.Password;

                    var parsedParams = new List<string>();

                    // Any key not mapped to its own field is kept in Parameter. For example, "Data
                    // Source=srv;Initial Catalog=db;Integrated Security=True;Encrypt=True" leaves
                    // Parameter as "Encrypt=True".
                    foreach (KeyValuePair<string, object> item in sqlBuilder)
                    {
                        if (item.Key != "Data Source" && item.Key != "Initial Catalog" && item.Key != "Integrated Security" && item.Key != "Password" && item.Key != "User ID")
                            parsedParams.Add(item.Key + "=" + item.Value?.ToString());
                    }

                    viewModel.PRIS_Mapping.Database.Parameter = string.Join(";", parsedParams);
                }
                catch (Exception parseException) when (parseException is FormatException || parseException is ArgumentException)
                {
                    // A decrypted value the builder rejects is discarded. The plain string becomes
                    // empty, and its encrypted form replaces the stored one.
                    MessageBox.Show($"Fehler: {parseException.Message}\n\nDie fehlerhafte Zeichenfolge wird entfernt.",
                        $"Auftrennen der SQL Verbindungszeichenkette - {parseException.Source}",
                        MessageBoxButton.OK, MessageBoxImage.Hand);

                    viewModel.SqlConnectionString = string.Empty;
                    viewModel.PRIS_Mapping.Database.ConnectionString = DalnoFen.Portal.EncryptionHelper.Encrypt(viewModel.SqlConnectionString);
                }
                catch (Exception exception)
                {
                    // Any other error is only reported, and fields set before the failure keep
                    // their new values.
                    MessageBox.Show($"Fehler: {exception.Message}",
                        $"C - {exception.Source}",
                        MessageBoxButton.OK, MessageBoxImage.Hand);
                }
            }
            else
                ClearMappingDatabaseProps();
        }

        /// <summary>
        /// Rebuilds the plain connection string from the Database properties and stores it
        /// encrypted when it differs from the saved one.
        /// </summary>
        public void UpdateSqlConnectionString()
        {
            try
            {
                SqlConnectionStringBuilder sqlBuilder = new SqlConnectionStringBuilder();

                // Null fields are skipped, so the builder keeps its defaults for them.
                if (viewModel.PRIS_Mapping.Database.ServerName != null)
                    sqlBuilder.DataSource = viewModel.PRIS_Mapping.Database.ServerName;
                if (viewModel.PRIS_Mapping.Database.AuthenticationMode != null)
                {
                    // Any mode other than the Windows string means SQL authentication. A missing
                    // user name or password is sent as empty.
                    if (viewModel.PRIS_Mapping.Database.AuthenticationMode == "Windows-Authentifizierung")
                        sqlBuilder.IntegratedSecurity = true;
                    else
                    {
                        sqlBuilder.IntegratedSecurity = false;
                        sqlBuilder.UserID = viewModel.PRIS_Mapping.Database.UserName ?? string.Empty;
                        sqlBuilder.Password = viewModel.PRIS_Mapping.Database.Password ?? string.Empty;
                    }
                }
                if (viewModel.PRIS_Mapping.Database.DatabaseName != null)
                    sqlBuilder.InitialCatalog = viewModel.PRIS_Mapping.Database.DatabaseName;
                if (!string.IsNullOrEmpty(viewModel.PRIS_Mapping.Database.Parameter))
                {
                    // Each segment of Parameter is checked by the text before '='.
                    // SqlConnectionStringBuilder.Keys lists every keyword the builder accepts.
                    var parsedParams = viewModel.PRIS_Mapping.Database.Parameter.Split(';').ToList<string>();
                    var correctKeys = new List<string>();

                    foreach (string key in sqlBuilder.Keys)
                        correctKeys.Add(key);

                    var correctParams = new List<string>();
                    foreach (string parsedParam in parsedParams)
                    {
                        var paramKeyArr = parsedParam.Split('=');
                        var paramKey = paramKeyArr.First();
                        // List.Contains compares exactly. With "Encrypt=True;Foo=1", Foo is
                        // reported and dropped, and Parameter becomes "Encrypt=True".
                        if (correctKeys.Contains(paramKey))
                            correctParams.Add(parsedParam);
                        else
                        {
                            MessageBox.Show($"Fehler:\nDer zusätzliche Parameterschlüssel: '{paramKey}' ist kein gültiger SQL-Verbindungszeichenketten-Schlüssel und wird entfernt.",
                                        "Zusammensetzen der SQL Verbindungszeichenkette",
                                        MessageBoxButton.OK, MessageBoxImage.Hand);
                        }
                    }

                    viewModel.PRIS_Mapping.Database.Parameter = string.Join(";", correctParams.ToArray());
                    // Extra parameters are appended after the builder's own string.
                    var connectionStringExtended = sqlBuilder.ConnectionString + ";" + viewModel.PRIS_Mapping.Database.Parameter; ;
                    viewModel.SqlConnectionString = connectionStringExtended;
                }
                else
                    viewModel.SqlConnectionString = sqlBuilder.ConnectionString;

                if (viewModel.PRIS_Mapping != null && viewModel.SqlConnectionString != null && viewModel.SqlConnectionString != string.Empty)
                {
                    if (viewModel.PRIS_Mapping.Database == null)
                        viewModel.PRIS_Mapping.Database = new Database();

                    string unencrypedConnectionString = string.Empty;
                    if (viewModel.PRIS_Mapping.Database.ConnectionString != null)
                        unencrypedConnectionString = DalnoFen.Portal.EncryptionHelper.Decrypt(viewModel.PRIS_Mapping.Database.ConnectionString);

                    // Writing back happens only when the plain string actually changed compared
                    // with the decrypted stored value.
                    if (viewModel.SqlConnectionString != unencrypedConnectionString)
                    {
                        if (viewModel.OnMappingLoadedIsActive == false)
                        {
                            viewModel.PRIS_Mapping.Database.ConnectionString = DalnoFen.Portal.EncryptionHelper.Encrypt(viewModel.SqlConnectionString);

                            // A changed string has not been tested, so the validity flag drops
                            // back to false until TestSqlConnection succeeds.
                            viewModel.ConnectionStringIsValid = false;
                            viewModel.OnMappingLoadedIsActive = false;
                        }
                    }
                }
            }
            catch (Exception exception)
            {
                MessageBox.Show($"Fehler: {exception.Message}",
                        $"Zusammensetzen der SQL Verbindungszeichenkette - {exception.Source}",
                        MessageBoxButton.OK, MessageBoxImage.Hand);
            }
        }

        /// <summary>
        /// Lists SQL Server instances visible on the network, with entries for this machine first
        /// and all others after.
        /// </summary>
        internal List<string> GetAvailableSqlServerNames()
        {
            List<string> availableSQlServerNames = new List<string>();

            try
            {
                var machineName = Environment.MachineName;

                DataTable dt = SqlDataSourceEnumerator.Instance.GetDataSources();

                for (var i = 0; i < dt.Rows.Count; i++)
                {
                    if (machineName == dt.Rows[i]["ServerName"].ToString())
                    {
                        // An InstanceName that is not a string (for example DBNull for a default
                        // instance) gives the bare server name. Otherwise the result is
                        // "SERVER\INSTANCE", such as "PC1\SQLEXPRESS".
                        if (dt.Rows[i]["InstanceName"] is string)
                            availableSQlServerNames.Add(dt.Rows[i]["ServerName"]?.ToString() + "\\" + dt.Rows[i]["InstanceName"]?.ToString());
                        else
                            availableSQlServerNames.Add(dt.Rows[i]["ServerName"].ToString());
                    }
                }

                for (var i = 0; i < dt.Rows.Count; i++)
                {
                    if (machineName != dt.Rows[i]["ServerName"].ToString())
                    {
                        if (dt.Rows[i]["InstanceName"] is string)
                            availableSQlServerNames.Add(dt.Rows[i]["ServerName"]?.ToString() + "\\" + dt.Rows[i]["InstanceName"]?.ToString());
                        else
                            availableSQlServerNames.Add(dt.Rows[i]["ServerName"].ToString());
                    }
                }

                return availableSQlServerNames;
            }
            catch (Exception exception)
            {
                MessageBox.Show($"Fehler: {exception.Message}",
                        $"Ermittlung der verfügbaren SQL-Server - {exception.Source}",
                        MessageBoxButton.OK, MessageBoxImage.Hand);

                // After a failure, whatever was collected before the exception is returned.
                return availableSQlServerNames;
            }
        }

        /// <summary>
        /// Reads the database names on the server in the current connection string. The result is
        /// empty if the server is unreachable or the query fails.
        /// </summary>
        internal ObservableCollection<string> GetSelectedSqlServerDatabases()
        {
            ObservableCollection<string> availableSQlServerDatabases = new ObservableCollection<string>();

            try
            {
                SqlConnectionStringBuilder sqlConnectionStringBuilder = new SqlConnectionStringBuilder(viewModel.SqlConnectionString);
                // The database name is cleared so the connection opens against the server default.
                // The list can then load even when the selected database is wrong or missing.
                sqlConnectionStringBuilder.InitialCatalog = string.Empty;

                if (viewModel.DatabaseHelper.IsSqlServerAccessable(sqlConnectionStringBuilder.ConnectionString) == true)
                {
                    using (SqlConnection sqlConnection = new SqlConnection(sqlConnectionStringBuilder.ConnectionString))
                    {
                        sqlConnection.Open();

                        using (SqlCommand myCommand = new SqlCommand("SELECT name from sys.databases", sqlConnection))
                        {
                            using (IDataReader reader = myCommand.ExecuteReader())
                            {
                                while (reader.Read())
                                    availableSQlServerDatabases.Add(reader[0].ToString());
                            }
                        }
                    }
                }

                return availableSQlServerDatabases;
            }
            catch (Exception exception)
            {
                MessageBox.Show($"Fehler: '{exception.Message}",
                    $"Ermittlung der verfügbaren SQL-Datenbanken - {exception.Source}",
                    MessageBoxButton.OK, MessageBoxImage.Hand);

                return availableSQlServerDatabases;
            }
        }

        /// <summary>
        /// Clears only the plain connection string and the password box. The Database properties
        /// and the encrypted string stay as they are.
        /// </summary>
        internal void ClearMappingDatabaseProps()
        {
            viewModel.SqlConnectionString = string.Empty;
            var passwordBox = viewModel.MapGUI_UserControlView.FindName("SqlPasswordTxtBox") as PasswordBox;
            if (passwordBox != null)
                passwordBox.Password = string.Empty;
        }

        /// <summary>
        /// Sets ConnectionStringIsValid from a live connection attempt.
        /// CommonHelper.IsDatabaseOrganice is called only when the connection succeeds.
        /// </summary>
        internal void TestSqlConnection()
        {
            if (viewModel.DatabaseHelper.IsSqlServerAccessable(viewModel.SqlConnectionString) == true)
            {
                viewModel.ConnectionStringIsValid = true;
                viewModel.CommonHelper.IsDatabaseOrganice();
            }
            else
                viewModel.ConnectionStringIsValid = false;
        }


        /// <summary>
        /// Opens and disposes a connection and returns true only if Open succeeds. All failures
        /// return false.
        /// </summary>
        public bool IsSqlServerAccessable(string sqlConnectionString)
        {
            // The flag is read once, so dialogs stay suppressed for the whole call if a mapping
            // load is in progress when it starts.
            bool messageBoxShowingIsSupressed = viewModel.OnMappingLoadedIsActive;

            try
            {
                using (SqlConnection sqlConnection = new SqlConnection(sqlConnectionString))
                {
                    try
                    {
                        sqlConnection.Open();
                        return true;
                    }
                    catch (SqlException exSql)
                    {
                        // The summary dialog offers the driver's error text only when the user
                        // answers Yes.
                        if (messageBoxShowingIsSupressed == false)
                        {
                            if (MessageBox.Show("Der gewählte SQL Server:'" + viewModel.PRIS_Mapping.Database.ServerName + "' ist mit den angegebenen Verbindungsparametern nicht erreichbar.\nBitte überprüfen Sie die Zugangsdaten.\n\nWählen Sie 'Ja' um weitere Informationen zu erhalten.",
                                        "Verbindung zum SQL-Server herstellen",
                                        MessageBoxButton.YesNo, MessageBoxImage.Hand) == MessageBoxResult.Yes)
                            {
                                MessageBox.Show($"Fehler: {exSql.Message}",
                                    $"Fehler in {exSql.Source}",
                                    MessageBoxButton.OK, MessageBoxImage.Hand);
                            }
                        }

                        return false;
                    }
                }
            }
            catch (Exception exception)
            {
                // Non-SQL errors land here as well, such as a malformed connection string rejected
                // by the SqlConnection constructor.
                if (messageBoxShowingIsSupressed == false)
                {
                    if (MessageBox.Show("Der gewählte SQL Server:'" + viewModel.PRIS_Mapping.Database.ServerName + "' ist mit den angegebenen Verbindungsparametern nicht erreichbar.\nBitte überprüfen Sie die Zugangsdaten.\n\nWählen Sie 'Ja' um weitere Informationen zu erhalten.",
                                "Verbindung zum SQL-Server herstellen",
                                MessageBoxButton.YesNo, MessageBoxImage.Hand) == MessageBoxResult.Yes)
                    {
                        MessageBox.Show($"Fehler: {exception.Message}",
                            $"Verbindung zum SQL-Server herstellen - {exception.Source}",
                            MessageBoxButton.OK, MessageBoxImage.Hand);
                    }
                }

                return false;
            }
        }
    }
}
