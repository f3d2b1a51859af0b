/*
 * Keeps the mapping's database fields and a plain SQL connection string in step, in both
 * directions. SplitMappingConnectionStringToProps decrypts the stored string and spreads it over
 * server, database, authentication mode, user, password and extra parameters.
 * UpdateSqlConnectionString rebuilds the plain string from those fields and stores it encrypted
 * when it has changed. The other members list SQL Server instances, list databases on the chosen
 * server and test whether a server can be reached, reporting errors in German message boxes. All
 * state lives in the MainViewModel: PRIS_Mapping.Database, DatabaseViewModel.SqlConnectionString
 * and the OnMappingLoadedIsActive flag, which suppresses dialogs and re-encryption while it is
 * set.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Data.Sql;
using System.Data.SqlClient;
using System.Linq;
using System.Windows;
using System.Windows.Controls;

using DalnoFen.AppTransformer.Usercontrol.ViewModels;
using DalnoFen.Models.Pris;
using DalnoFen.Portal;

namespace DalnoFen.AppTransformer.Usercontrol.Helper
{
    internal class DatabaseHelper
    {
        /// <summary>
        /// Owner of every value read or written here; the helper keeps no state of its own.
        /// </summary>
        private readonly MainViewModel mainViewModel;

        public DatabaseHelper(MainViewModel mainViewModel)
        {
            this.mainViewModel = mainViewModel;
        }

        /// <summary>
        /// A stored string that is not null or empty is decrypted and parsed into the mapping
        /// fields; otherwise only the password box is cleared.
        /// </summary>
        internal void SplitMappingConnectionStringToProps()
        {
            if (mainViewModel.PRIS_Mapping.Database != null && mainViewModel.PRIS_Mapping.Database.ConnectionString != null && mainViewModel.PRIS_Mapping.Database.ConnectionString != string.Empty)
            {
                try
                {
                    // The decrypted text is kept in the view model, so a parse failure below still
                    // leaves it there until the parse-error branch blanks it.
                    mainViewModel.DatabaseViewModel.SqlConnectionString = EncryptionHelper.Decrypt(mainViewModel.PRIS_Mapping.Database.ConnectionString);
                    SqlConnectionStringBuilder sqlConnectionStringBuilder = new SqlConnectionStringBuilder();
                    // Assigning ConnectionString parses the text, and an unknown keyword or
                    // malformed value throws here, before any mapping field is touched.
                    sqlConnectionStringBuilder.ConnectionString = mainViewModel.DatabaseViewModel.SqlConnectionString;
                    mainViewModel.PRIS_Mapping.Database.ServerName = sqlConnectionStringBuilder.DataSource;
                    mainViewModel.PRIS_Mapping.Database.DatabaseName = sqlConnectionStringBuilder.InitialCatalog;

                    // These two German strings must match the one UpdateSqlConnectionString
                    // compares against; there, any value other than the Windows one is read as SQL
                    // Server authentication.
                    if (sqlConnectionStringBuilder.IntegratedSecurity)
                    {
                        mainViewModel.PRIS_Mapping.Database.AuthenticationMode = "Windows-Authentifizierung";
                    }
                    else
                    {
                        mainViewModel.PRIS_Mapping.Database.AuthenticationMode = "SQL Server-Authentifizierung";
                    }
                    mainViewModel.PRIS_Mapping.Database.UserName = sqlConnectionStringBuilder.UserID;
                    mainViewModel.PRIS_Mapping.Database.Password = sqlConnectionStringBuilder.Password;
                    List<string> additionalKeyValues = new List<string>();
                    // Every pair except the five held in their own fields is kept in Parameter as
                    // key=value joined by ';', so "Encrypt=True" and "Connect Timeout=30" end up
                    // as "Encrypt=True;Connect Timeout=30".
                    foreach (KeyValuePair<string, object> item in sqlConnectionStringBuilder)
                    {
                        // The excluded names are the builder's canonical keywords, so the
                        // comparison needs exactly this spelling.
                        if (item.Key != "Data Source" && item.Key != "Initial Catalog" && item.Key != "Integrated Security" && item.Key != "Password" && item.Key != "User ID")
                        {
                            additionalKeyValues.Add($"{item.Key}={item.Value?.ToString()}");
                        }
                    }
                    mainViewModel.PRIS_Mapping.Database.Parameter = string.Join(";", additionalKeyValues);
                }
                catch (Exception ex) when (ex is FormatException || ex is ArgumentException)
                {
                    // A string that cannot be parsed is dropped: the plain text is blanked, and
                    // the mapping stores the encryption of the empty string in place of the old
                    // value.
                    _ = MessageBox.Show($"Fehler: {ex.Message}\n\nDie fehlerhafte Zeichenfolge wird entfernt.", $"Auftrennen der SQL Verbindungszeichenkette - {ex.Source}", MessageBoxButton.OK, MessageBoxImage.Hand);
                    mainViewModel.DatabaseViewModel.SqlConnectionString = string.Empty;
                    mainViewModel.PRIS_Mapping.Database.ConnectionString = EncryptionHelper.Encrypt(mainViewModel.DatabaseViewModel.SqlConnectionString);
                }
                catch (Exception ex)
                {
                    // Any other failure, such as one raised during decryption, is only reported;
                    // the stored string and the fields stay as they were.
                    _ = MessageBox.Show($"Fehler: {ex.Message}", $"C - {ex.Source}", MessageBoxButton.OK, MessageBoxImage.Hand);
                }
            }
            else
            {
                // Only the password box on the view is emptied; the mapping's fields keep their
                // values.
                ClearMappingDatabaseProps();
            }
        }

        public void UpdateSqlConnectionString()
        {
            try
            {
                // The builder starts empty, so a field left null simply leaves its keyword out of
                // the result.
                SqlConnectionStringBuilder sqlConnectionStringBuilder = new SqlConnectionStringBuilder();
                if (mainViewModel.PRIS_Mapping.Database == null)
                {
                    // Creating the Database here lets every following read skip null checks on it.
                    mainViewModel.PRIS_Mapping.Database = new Database();
                }
                if (mainViewModel.PRIS_Mapping.Database.ServerName != null)
                {
                    sqlConnectionStringBuilder.DataSource = mainViewModel.PRIS_Mapping.Database.ServerName;
                }
                // A null authentication mode sets neither integrated security nor credentials. Any
                // mode other than the Windows string selects SQL Server authentication, with a
                // null user or password turned into an empty string.
                if (mainViewModel.PRIS_Mapping.Database.AuthenticationMode != null)
                {
                    if (mainViewModel.PRIS_Mapping.Database.AuthenticationMode == "Windows-Authentifizierung")
                    {
                        sqlConnectionStringBuilder.IntegratedSecurity = true;
                    }
                    else
                    {
                        sqlConnectionStringBuilder.IntegratedSecurity = false;
                        sqlConnectionStringBuilder.UserID = mainViewModel.PRIS_Mapping.Database.UserName ?? string.Empty;
                        sqlConnectionStringBuilder.Password = mainViewModel.PRIS_Mapping.Database.Password ?? string.Empty;
                    }
                }
                if (mainViewModel.PRIS_Mapping.Database.DatabaseName != null)
                {
                    sqlConnectionStringBuilder.InitialCatalog = mainViewModel.PRIS_Mapping.Database.DatabaseName;
                }
                if (!string.IsNullOrEmpty(mainViewModel.PRIS_Mapping.Database.Parameter))
                {
                    // Each ';' piece is kept only if the text before its first '=' is one of the
                    // builder's keywords, compared exactly. For "Encrypt=True;Foo=1", Foo is
                    // reported and Parameter becomes "Encrypt=True". An empty piece from a
                    // trailing ';' has an empty key and is dropped the same way.
                    List<string> additionalKeyValues = mainViewModel.PRIS_Mapping.Database.Parameter.Split(';').ToList();
                    List<string> validationKeys = new List<string>();
                    foreach (string item in sqlConnectionStringBuilder.Keys)
                    {
                        validationKeys.Add(item);
                    }

                    List<string> parameterKeyValues = new List<string>();
                    foreach (var item in additionalKeyValues)
                    {
                        string parameterKey = item.Split('=').First();
                        if (validationKeys.Contains(parameterKey))
                        {
                            parameterKeyValues.Add(item);
                        }
                        else
                        {
                            _ = MessageBox.Show($"Fehler:\nDer zusätzliche Parameterschlüssel: '{parameterKey}' ist kein gültiger SQL-Verbindungszeichenketten-Schlüssel und wird entfernt.", "Zusammensetzen der SQL Verbindungszeichenkette", MessageBoxButton.OK, MessageBoxImage.Hand);
                        }
                    }
                    // Parameter is rewritten with only the surviving pieces, so a rejected key is
                    // not reported again on the next rebuild.
                    mainViewModel.PRIS_Mapping.Database.Parameter = string.Join(";", parameterKeyValues.ToArray());
                    // The extra pairs are appended as raw text after the builder's own string
                    // instead of being parsed into the builder; if every piece was rejected, the
                    // result ends in a lone ';'.
                    string sqlConnectionString = sqlConnectionStringBuilder.ConnectionString + ";" + mainViewModel.PRIS_Mapping.Database.Parameter;
                    mainViewModel.DatabaseViewModel.SqlConnectionString = sqlConnectionString;
                }
                else
                {
                    mainViewModel.DatabaseViewModel.SqlConnectionString = sqlConnectionStringBuilder.ConnectionString;
                }

                if (mainViewModel.PRIS_Mapping != null && !string.IsNullOrEmpty(mainViewModel.DatabaseViewModel.SqlConnectionString))
                {
                    if (mainViewModel.PRIS_Mapping.Database == null)
                    {
                        mainViewModel.PRIS_Mapping.Database = new Database();
                    }

                    // A missing stored string is compared as empty, so any non-empty new string
                    // counts as a change.
                    string connectionString = string.Empty;

                    if (mainViewModel.PRIS_Mapping.Database.ConnectionString != null)
                    {
                        connectionString = EncryptionHelper.Decrypt(mainViewModel.PRIS_Mapping.Database.ConnectionString);
                    }
                    // The mapping's encrypted string is rewritten only when the decrypted old
                    // value differs and the mapping-loaded flag is not set.
                    if (mainViewModel.DatabaseViewModel.SqlConnectionString != connectionString && !mainViewModel.OnMappingLoadedIsActive)
                    {
                        mainViewModel.PRIS_Mapping.Database.ConnectionString = EncryptionHelper.Encrypt(mainViewModel.DatabaseViewModel.SqlConnectionString);
                        mainViewModel.OnMappingLoadedIsActive = false;
                    }
                }
            }
            catch (Exception ex)
            {
                _ = MessageBox.Show($"Fehler: {ex.Message}", $"Zusammensetzen der SQL Verbindungszeichenkette - {ex.Source}", MessageBoxButton.OK, MessageBoxImage.Hand);
            }
        }

        /// <summary>
        /// Instances whose ServerName equals the local machine name are listed first, in a separate
        /// pass, and all others follow. The comparison is exact and case-sensitive.
        /// </summary>
        internal List<string> GetAvailableSqlServerNames()
        {
            List<string> allInstances = new List<string>();

            try
            {
                string machineName = Environment.MachineName;
                DataTable sqlServerInstances = Microsoft.Data.Sql.SqlDataSourceEnumerator.Instance.GetDataSources();
                for (int i = 0; i < sqlServerInstances.Rows.Count; i++)
                {
                    if (machineName == sqlServerInstances.Rows[i]["ServerName"].ToString())
                    {
                        // A default instance has a non-string InstanceName and is listed by server
                        // name alone; a named instance is listed as server\instance, e.g.
                        // PC1\SQLEXPRESS.
                        if (sqlServerInstances.Rows[i]["InstanceName"] is string)
                        {
                            allInstances.Add(sqlServerInstances.Rows[i]["ServerName"]?.ToString() + "\\" + sqlServerInstances.Rows[i]["InstanceName"]?.ToString());
                        }
                        else
                        {
                            allInstances.Add(sqlServerInstances.Rows[i]["ServerName"].ToString());
                        }
                    }
                }
                for (int i = 0; i < sqlServerInstances.Rows.Count; i++)
                {
                    if (machineName != sqlServerInstances.Rows[i]["ServerName"].ToString())
                    {
                        if (sqlServerInstances.Rows[i]["InstanceName"] is string)
                        {
                            allInstances.Add(sqlServerInstances.Rows[i]["ServerName"]?.ToString() + "\\" + sqlServerInstances.Rows[i]["InstanceName"]?.ToString());
                        }
                        else
                        {
                            allInstances.Add(sqlServerInstances.Rows[i]["ServerName"].ToString());
                        }
                    }
                }
                return allInstances;
            }
            catch (Exception ex)
            {
                _ = MessageBox.Show($"Fehler: {ex.Message}", $"Ermittlung der verfügbaren SQL-Server - {ex.Source}", MessageBoxButton.OK, MessageBoxImage.Hand);
                // On failure, the names gathered before the exception are still returned, possibly
                // none.
                return allInstances;
            }
        }

        /// <summary>
        /// Returns the names from sys.databases on the server in the current connection string, or
        /// an empty or partial list when the server cannot be reached or an error occurs.
        /// </summary>
        internal System.Collections.ObjectModel.ObservableCollection<string> GetSelectedSqlServerDatabases()
        {
            System.Collections.ObjectModel.ObservableCollection<string> allDatabases = new System.Collections.ObjectModel.ObservableCollection<string>();

            try
            {
                SqlConnectionStringBuilder sqlConnectionStringBuilder = new SqlConnectionStringBuilder(mainViewModel.DatabaseViewModel.SqlConnectionString);
                // The catalog is cleared so the connection opens the login's default database,
                // which lets the list be read even when the configured database does not exist.
                sqlConnectionStringBuilder.InitialCatalog = string.Empty;

                // The reachability check runs first and may itself show the connection dialogs.
                bool isSqlServerAccessible = mainViewModel.DatabaseHelper.IsSqlServerAccessable(sqlConnectionStringBuilder.ConnectionString);
                if (isSqlServerAccessible)
                {
                    using (SqlConnection connection = new SqlConnection(sqlConnectionStringBuilder.ConnectionString))
                    {
                        connection.Open();
                        string sql = "SELECT name from sys.databases";
                        using (SqlCommand databseNamesCommand = new SqlCommand(sql, connection))
                        {
                            using (IDataReader reader = databseNamesCommand.ExecuteReader())
                            {
                                while (reader.Read())
                                {
                                    allDatabases.Add(reader[0].ToString());
                                }
                            }
                        }
                    }
                }
                return allDatabases;
            }
            catch (Exception ex)
            {
                _ = MessageBox.Show($"Fehler: '{ex.Message}", $"Ermittlung der verfügbaren SQL-Datenbanken - {ex.Source}", MessageBoxButton.OK, MessageBoxImage.Hand);
                return allDatabases;
            }
        }

        internal void ClearMappingDatabaseProps()
        {
            // Looks the PasswordBox up by name in the user control; if no such element exists,
            // nothing happens.
            if (mainViewModel.AppTransformer_UserControlView.FindName("SqlPasswordTxtBox") is PasswordBox sqlPasswordTxtBox)
            {
                sqlPasswordTxtBox.Password = string.Empty;
            }
        }

        /// <summary>
        /// Stores the result of a reachability test in ConnectionStringIsValid; IsDatabaseOrganice
        /// is called only when the server could be reached.
        /// </summary>
        internal void TestSqlConnection()
        {
            bool isValid = mainViewModel.DatabaseHelper.IsSqlServerAccessable(mainViewModel.DatabaseViewModel.SqlConnectionString);
            if (isValid)
            {
                mainViewModel.DatabaseViewModel.ConnectionStringIsValid = true;
                mainViewModel.CommonHelper.IsDatabaseOrganice();
            }
            else
            {
                mainViewModel.DatabaseViewModel.ConnectionStringIsValid = false;
            }
        }

        /// <summary>
        /// Returns true only if a connection opens; the connection is disposed either way. The flag
        /// is read once at the start, and while it is set both failure paths return false without
        /// any dialog.
        /// </summary>
        public bool IsSqlServerAccessable(string sqlConnectionString)
        {
            bool isAutomatic = mainViewModel.OnMappingLoadedIsActive;
            try
            {
                using (SqlConnection connection = new SqlConnection(sqlConnectionString))
                {
                    try
                    {
                        // A failed open raises SqlException, handled by the inner catch; other
                        // exceptions, such as a malformed string rejected when the SqlConnection
                        // is created, reach the outer catch.
                        connection.Open();
                        return true;
                    }
                    catch (SqlException ex)
                    {
                        if (!isAutomatic)
                        {
                            // Choosing Yes shows a second box with the exception's message; No
                            // closes it with only the general notice.
                            if (MessageBox.Show("Der gewählte SQL Server:'" + mainViewModel.PRIS_Mapping.Database.ServerName + "' ist mit den angegebenen Verbindungsparametern nicht erreichbar.\nBitte überprüfen Sie die Zugangsdaten.\n\nWählen Sie 'Ja' um weitere Informationen zu erhalten.", "Verbindung zum SQL-Server herstellen", MessageBoxButton.YesNo, MessageBoxImage.Hand) == MessageBoxResult.Yes)
                            {
                                _ = MessageBox.Show(string.Format("Fehler: {0}", ex.Message), string.Format("Fehler in {0}", ex.Source), MessageBoxButton.OK, MessageBoxImage.Hand);
                            }
                        }

                        return false;
                    }
                }
            }
#pragma warning disable CA1031 // Do not catch general exception types
            catch (Exception ex)
#pragma warning restore CA1031 // Do not catch general exception types
            {
                if (!isAutomatic)
                {
                    // Same two-step dialog as for SqlException, but the title of the detail box
                    // names the connection step rather than the error source alone.
                    if (MessageBox.Show("Der gewählte SQL Server:'" + mainViewModel.PRIS_Mapping.Database.ServerName + "' ist mit den angegebenen Verbindungsparametern nicht erreichbar.\nBitte überprüfen Sie die Zugangsdaten.\n\nWählen Sie 'Ja' um weitere Informationen zu erhalten.", "Verbindung zum SQL-Server herstellen", MessageBoxButton.YesNo, MessageBoxImage.Hand) == MessageBoxResult.Yes)
                    {
                        _ = MessageBox.Show(string.Format("Fehler: {0}", ex.Message), string.Format("Verbindung zum SQL-Server herstellen - {0}", ex.Source), MessageBoxButton.OK, MessageBoxImage.Hand);
                    }
                }
                return false;
            }
        }
    }
}
