using System.Windows;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Windows.Input;
using DalnoFen.AppTransformer.Usercontrol.Commands;

namespace DalnoFen.AppTransformer.Usercontrol.ViewModels
{
	/// <summary>
	/// Verantwortlich für eine Datenbankverbindung
	/// (Datenbankkonfiguration im GUI)
	/// </summary>
	public class DatabaseViewModel : ViewModelBase
	{

		private bool _dbProgBarIsIndeterminate;//ProgressBar.IsIndeterminate="{Binding DbProgBarIsIndeterminate}"
		private Visibility _dbProgbarVisibility;//ProgressBar.Visibility="{Binding DbProgbarVisibility}"

		private List<string> _sqlServerNames;// ComboBox.ItemsSource="{Binding SqlServerNames}"
		private List<string> _sqlAuthenticationModes;// ComboBox.ItemsSource="{Binding SqlAuthenticationModes}"
		private ObservableCollection<string> _sqlServerDatabases;// ComboBox.ItemsSource="{Binding SqlServerDatabases}"
		private string _sqlConnectionString;
		private bool _connectionStringIsValid;
		private ICommand _testSqlConnectionCommand;
		private ICommand _refreshSqlServerDatabasesCommand;
		private ICommand _refreshSqlServerListCommand;

		/// <summary>
		/// Konstruktor initialisiert die Objekte
		/// </summary>
		/// <param name="mainViewModel"></param>
		public DatabaseViewModel(MainViewModel mainViewModel) : base(mainViewModel)
		{
			//ProgBar für Verarbeitung im DB-View (Wartebalken)
			DbProgbarVisibility = Visibility.Hidden;
			//SqlAuthenticationComboBox
			SqlAuthenticationModes = new List<string>
			{
				"Windows-Authentifizierung",
				"SQL Server-Authentifizierung"
			};

			// A fresh view-model starts untested; only a successful test may set this to true.
			ConnectionStringIsValid = false;

			// Both lists start empty rather than null so the bound ComboBoxes have a source before
			// any refresh command has run.
			SqlServerNames = new List<string>();
			SqlServerDatabases = new ObservableCollection<string>();

			//Commands des ViewModels
			TestSqlConnectionCommand = new TestSqlConnectionCommand(this);
			// The commands receive this instance, so the view-model must be fully initialised
			// before they are created.
			RefreshSqlServerListCommand = new RefreshSqlServerListCommand(this);
			RefreshSqlServerDatabasesCommand = new RefreshSqlServerDatabasesCommand(this);
		}

		/// <summary>
		/// Events for UC-Databaseview handling
		/// </summary>
		//ViewModel-PropertyChanged muss bei Änderung der Properties die ConnectionString Validierung auf false setzen.
		internal void PRIS_Mapping_Database_PropertyChanged(object sender, System.ComponentModel.PropertyChangedEventArgs e)
		{
			// Only these six connection settings reset validity; any other property name falls
			// through untouched, so a new setting that affects the connection must be added here
			// or a stale "valid" flag survives its change.
			switch (e.PropertyName)
			{
				case "ServerName":
				case "AuthenticationMode":
				case "UserName":
				case "Password":
				case "DatabaseName":
				case "Parameter":
					// Validity is cleared before the connection string is rebuilt, so bindings
					// never see the new string still marked as tested.
					ConnectionStringIsValid = false;
					MainViewModel.DatabaseHelper.UpdateSqlConnectionString();
					break;
			}
		}

		/// <summary>
		/// ProgBar für DBView
		/// </summary>
		public bool DbProgBarIsIndeterminate
		{
			get => _dbProgBarIsIndeterminate;
			set
			{
				_dbProgBarIsIndeterminate = value;
				OnPropertyChanged("DbProgBarIsIndeterminate");
			}
		}

		/// <summary>
		/// ProgBarVisibility für DBView
		/// </summary>
		public Visibility DbProgbarVisibility
		{
			get => _dbProgbarVisibility;
			set
			{
				_dbProgbarVisibility = value;
				OnPropertyChanged("DbProgbarVisibility");
			}
		}

		/// <summary>
		/// Liste der ServerNamen
		/// </summary>
		public List<string> SqlServerNames
		{
			get => _sqlServerNames;
			set
			{
				// Replacing the list raises a notification, but adding to the existing
				// List<string> does not update the bound ComboBox; a new list must be assigned.
				_sqlServerNames = value;
				OnPropertyChanged("SqlServerNames");
			}
		}

		/// <summary>
		/// Liste der Authentifizierungsmodis
		/// </summary>
		public List<string> SqlAuthenticationModes
		{
			get => _sqlAuthenticationModes;
			set
			{
				_sqlAuthenticationModes = value;
				OnPropertyChanged("SqlAuthenticationModes");
			}
		}

		/// <summary>
		/// Liste der aktuell Datenbankeintragungen
		/// </summary>
		public ObservableCollection<string> SqlServerDatabases
		{
			get => _sqlServerDatabases;
			set
			{
				// Unlike the server names, this collection notifies the view on Add and Remove, so
				// it can be filled in place.
				_sqlServerDatabases = value;
				OnPropertyChanged("SqlServerDatabases");
			}
		}


		/// <summary>
		/// Der ConnectionString für eine DB-Verbindung
		/// muss hier zusätzlich noch über ein INotifyPropertyChanged Event bearbeiter werden
		/// </summary>
		public string SqlConnectionString
		{
			get => _sqlConnectionString;
			set
			{
				// The equality check means assigning the same string raises no notification, so
				// listeners only react to a real change of the connection string.
				if (_sqlConnectionString != value)
				{
					_sqlConnectionString = value;
					OnPropertyChanged("SqlConnectionString");
				}
			}
		}

		/// <summary>
		/// Validität des ConnectionStrings
		/// </summary>
		public bool ConnectionStringIsValid
		{
			get => _connectionStringIsValid;
			set
			{
				// Notifies on every assignment, even when the value is unchanged, so repeated
				// resets still reach the bindings.
				_connectionStringIsValid = value;
				OnPropertyChanged("ConnectionStringIsValid");
			}
		}


		#region Commands

		/// <summary>
		///Command zum Verbindungstest, wird im DbConnectionDataView für UI-Button für ServerName-Selection angezeigt
		///Bindung im DbConnectionDataView.xaml: TestSqlConnectionCommand
		/// </summary>
		public ICommand TestSqlConnectionCommand
		{
			get => _testSqlConnectionCommand;
			set
			{
				_testSqlConnectionCommand = value;
				OnPropertyChanged("TestSqlConnectionCommand");
			}
		}

		/// <summary>
		///Command zur Aktualisierung der Datenbanken auf dem Server, wird im DbConnectionDataView.xaml für UI-im-Button für Datenbank-Selection angezeigt
		///Bindung im DbConnectionDataView.xaml: RefreshSqlServerDatabasesCommand
		/// </summary>
		public ICommand RefreshSqlServerDatabasesCommand
		{
			get => _refreshSqlServerDatabasesCommand;
			set
			{
				_refreshSqlServerDatabasesCommand = value;
				OnPropertyChanged("RefreshSqlServerDatabasesCommand");
			}
		}

		/// <summary>
		///Command zur Aktualisierung der DB-Server-Namen-List, wird im DbConnectionDataView.xaml für UI-im-Button für ServerName-Selection angezeigt
		///Bindung im DbConnectionDataView.xaml: RefreshSqlServerListCommand
		/// </summary>
		public ICommand RefreshSqlServerListCommand
		{
			get => _refreshSqlServerListCommand;
			set
			{
				_refreshSqlServerListCommand = value;
				OnPropertyChanged("RefreshSqlServerListCommand");
			}
		}


		#endregion Commands
	}
}
