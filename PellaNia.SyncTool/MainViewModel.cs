/*
 * A WPF view model for a folder-based sync tool. It loads saved settings, applies command-line
 * options, checks portal credentials and exposes commands that start or stop a ProcessingManager,
 * which syncs periodically. Most setting-backed properties write through to
 * Properties.Settings.Default, and the credential, sync and folder setters ignore changes while a
 * periodic check runs. The work folder is the root of everything: each subfolder property builds
 * on it and creates its folder on read, and the log file, last sync time file and failed-results
 * watcher all live under it. Log lines go both to the bound LogEntries list, through the UI
 * context captured at construction, and to a dated file in the Logs folder. With the exit option
 * set, the app shuts down after a completed run or a failed start.
 */
using PellaNia.SyncTool.Resources.Localization;
using DalnoFen.Interfaces.Portal;
using DalnoFen.Models.Portal;
using DalnoFen.Portal;
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.ComponentModel;
using System.Diagnostics;
using System.Globalization;
using System.IO;
using System.Net;
using System.Reflection;
using System.Runtime.CompilerServices;
using System.Runtime.InteropServices;
using System.Security;
using System.Threading;
using System.Threading.Tasks;
using System.Windows;
using System.Windows.Input;

namespace PellaNia.SyncTool
{
	public sealed class MainViewModel : INotifyPropertyChanged
	{
		/// <summary>
		/// Static, so it serialises log and last-sync-time file writes across every instance, not
		/// just this one.
		/// </summary>
		private static readonly object Locker = new object();
		/// <summary>
		/// Set once in Init; while it is null or LogsFolder is empty, AddLogInfo drops messages.
		/// </summary>
		private string _logFileName;
		private const string _archiveFolderName = "Archive";
		private const string _logsFolderName = "Logs";
		private const string _mappingsFolderName = "Mappings";
		private const string _resultsFolderName = "Results";
		private const string _tasksFolderName = "Tasks";
		private const string _dataListsFolderName = "DataLists";
		private const string _successFolderName = "Success";
		private const string _failedFolderName = "Failed";
		private const string _settingsFolderName = "Settings";
		private const string _lastSyncTimeFileName = "LastSyncTime.config";
		/// <summary>
		/// Set only from the command line; when true, the constructor skips the credential check
		/// and starts the periodic sync at once.
		/// </summary>
		private bool _startSync;
		/// <summary>
		/// Also set only from the command line; it picks a daily log file name in Init and lets
		/// ExitAfterSync shut the app down.
		/// </summary>
		private bool _exitAfterSync;
		/// <summary>
		/// Snapshot taken by ShowAccountControl so that CancelAccountEdition can restore the
		/// credentials in place before editing.
		/// </summary>
		private string _savedUser;
		private string _savedDomain;
		private SecureString _savedPassword;
		/// <summary>
		/// Captured in Init from the constructing thread; when it is null, log entries reach only
		/// the file.
		/// </summary>
		private SynchronizationContext _uiContext;
		private string _appVersion;
		private string _domain;
		private string _user;
		private SecureString _ccSecurePassword;
		private int _checkPeriod;
		private string _startStopPeriodicCaption;
		private bool _periodicCheckIsStarted;
		private bool _syncWithPortal;
		private bool _syncWithDatabase;
		private string _workFolder;
		private DateTime _lastSyncTime;
		private DateTime _lastCheckTime;
		private bool _encryptData;
		private SecureString _encryptionPassword;
		// Visibility is kept as its number, so this class loads where WPF is absent (tests).
		private int _accountControlVisibility;
		/// <summary>
		/// Starts at 0, which is Visibility.Visible, so the encryption password panel shows unless
		/// Init collapses it.
		/// </summary>
		private int _encryptionPasswordControlVisibility;
		private bool _workLocally;
		private bool _deleteAfterProcessing;
		private bool _isAuthenticated;
		private int _failedResultCount;

		public MainViewModel()
		{
			Init();
			LogAppInfo();
		}

		/// <summary>
		/// The first HandleArguments pass runs before Init so that options such as exit already
		/// shape the log file name; its messages are dropped because no log file name exists yet.
		/// Values such as user or work folder survive because LoadSettings only fills empty ones.
		/// The second pass re-applies every option over what LoadSettings loaded and writes the log
		/// lines.
		/// </summary>
		public MainViewModel(string[] args)
		{
			HandleArguments(args);
			Init();
			HandleArguments(args);
			LogAppInfo();
			// With startsync, the credential check is skipped and authentication is assumed, so
			// the sync can start at once.
			if (_startSync)
				IsAuthenticated = true;
			else
				CheckCredentials();

			// Starts the periodic sync only if the command's own readiness checks pass, e.g. local
			// mode still needs a sync target.
			if (_startSync && StartStopPeriodic.CanExecute(null))
				StartStopPeriodic.Execute(null);
		}

		private void LogAppInfo()
		{
			AddLogInfo("Opened log file: " + _logFileName, LogLevelEnum.Info);
			AddLogInfo("Process-Integration-Service version: " + _appVersion, LogLevelEnum.Info);
			AddLogInfo("<<< Process-Integration-Service started >>>", LogLevelEnum.Info);
		}

		private void Init()
		{
			// With the exit flag, runs on the same day share one file; otherwise each start gets
			// its own file named to the second.
			if (_exitAfterSync)
				_logFileName = "Process-Integration-Service " + DateTime.Now.ToString("yyyy-MM-dd") + ".log";
			else
				_logFileName = "Process-Integration-Service " + DateTime.Now.ToString("yyyy-MM-dd HH-mm-ss") + ".log";
			LogLevel = LogLevelEnum.Info;
			_appVersion = Assembly.GetExecutingAssembly().GetName().Version.ToString();

			// Runs before the UI context is captured and LogEntries exists, so any message logged
			// while loading goes only to the file.
			LoadSettings();

			_uiContext = SynchronizationContext.Current;
			LogEntries = new ObservableCollection<string>();
			CheckCredentials();

			// Shows the account panel only when the stored credentials are missing or failed the
			// check.
			AccountControlVisibility = IsAuthenticated ? Visibility.Collapsed : Visibility.Visible;
			// Hides the encryption password panel unless the tool works locally with encryption on
			// and no password yet, so the user is asked for one in just that case.
			if (!WorkLocally || !EncryptData ||
				(WorkLocally && EncryptData && EncryptionPassword?.Length > 0))
			{
				EncryptionPasswordControlVisibility = Visibility.Collapsed;
			}

			// Reading FailedFolder creates the folder, so the count starts at 0 on a fresh work
			// folder.
			FailedResultCount = Directory.GetFiles(FailedFolder).Length;
			MonitorFailedResultsDirectory();

			StartStopPeriodicCaption = Strings.ButtonStartCaption;
			StartStopPeriodic = new RelayCommand(
				e =>
				{
					try
					{
						// Settings changed through the property setters are only held in memory
						// until this save.
						Properties.Settings.Default.Save();
						if (PeriodicCheckIsStarted)
						{
							ProcessingManager.StopPeriodicSyncWithPortal();
							PeriodicCheckIsStarted = false;
							lock (this)
							{
								StartStopPeriodicCaption = Strings.ButtonStartCaption;
							}
						}
						else
						{
							ProcessingManager = new ProcessingManager(this);
							ProcessingManager.ProcessCompleted += ProcessingManager_ProcessCompleted;
							// A failed start leaves PeriodicCheckIsStarted false; ExitAfterSync
							// closes the app only when the exit option was given.
							if (!ProcessingManager.StartPeriodicSyncWithPortal())
							{
								ExitAfterSync();
								return;
							}
							PeriodicCheckIsStarted = true;
							lock (this)
							{
								StartStopPeriodicCaption = Strings.ButtonStopCaption;
							}
						}
					}
					catch (Exception ex)
					{
						AddLogInfo(ex.Message, LogLevelEnum.Error);
					}
				},
				e =>
				{
					// Ready when remote mode has credentials, or when local mode has a usable
					// target (the portal needs authentication, the database does not) and
					// encryption is either off or has a password. Example: local, not
					// authenticated, portal only: the portal branch fails, so the command stays
					// disabled.
					if ((WorkLocally || IsAuthenticated) &&
						( (WorkLocally && ((SyncWithPortal && IsAuthenticated) || SyncWithDatabase) && (!EncryptData || (EncryptData && EncryptionPassword?.Length > 0))) ||
							 !WorkLocally)
						)
						return true;
					// While running, the command stays enabled whatever the settings, so the user
					// can always stop.
					if (PeriodicCheckIsStarted && ProcessingManager != null)
						return true;
					return false;
				});
			// Folder browsing is disabled while running, matching the WorkFolder setter, which
			// ignores changes then.
			GetWorkFolderDialog = new RelayCommand(
				e =>
				{
					try
					{
					using (System.Windows.Forms.FolderBrowserDialog folderDialog = new System.Windows.Forms.FolderBrowserDialog())
					{
						var drResult = folderDialog.ShowDialog();
						if (drResult == System.Windows.Forms.DialogResult.OK)
							WorkFolder = folderDialog.SelectedPath;
					}
					}
					catch (Exception ex)
					{
						AddLogInfo(ex.Message, LogLevelEnum.Error);
					}
				},
				e => !PeriodicCheckIsStarted);
			ShowAccountControl = new RelayCommand(
				e =>
				{
					try
					{
						// Taken before the panel opens, so that a later cancel puts these exact
						// values back.
						_savedUser = User;
						_savedDomain = Domain;
						_savedPassword = CCSecurePassword;
						AccountControlVisibility = Visibility.Visible;
					}
					catch (Exception ex)
					{
						AddLogInfo(ex.Message, LogLevelEnum.Error);
					}
				},
				e => !PeriodicCheckIsStarted);
			SaveAccount = new RelayCommand(
				e =>
				{
					try
					{
						// Validates whatever the panel has bound into User, Domain and
						// CCSecurePassword; on failure, the panel stays open and IsAuthenticated
						// is false.
						if (CheckCredentials())
							AccountControlVisibility = Visibility.Collapsed;
						else
							AddLogInfo("Entered credentials are invalid!", LogLevelEnum.Warning);
					}
					catch (Exception ex)
					{
						AddLogInfo(ex.Message, LogLevelEnum.Error);
					}
				},
				e => true);
			CancelAccountEdition = new RelayCommand(
				e =>
				{
					try
					{
						AccountControlVisibility = Visibility.Collapsed;
						// Restoring through the setters also writes the old values back into the
						// settings.
						User = _savedUser;
						Domain = _savedDomain;
						CCSecurePassword = _savedPassword;
					}
					catch (Exception ex)
					{
						AddLogInfo(ex.Message, LogLevelEnum.Error);
					}
				},
				e => true);
			ShowEncryptionPasswordControl = new RelayCommand(
				e =>
				{
					try
					{
						EncryptionPasswordControlVisibility = Visibility.Visible;
					}
					catch (Exception ex)
					{
						AddLogInfo(ex.Message, LogLevelEnum.Error);
					}
				},
				e => true);
			SaveEncryptionPassword = new RelayCommand(
				e =>
				{
					try
					{
						// Both entries must be non-null and match byte for byte; only then is the
						// first one taken as the password.
						if (IsEqual(NewEnctryptionPassword1, NewEnctryptionPassword2))
						{
							EncryptionPassword = NewEnctryptionPassword1;
							AddLogInfo("New encryption password is set.", LogLevelEnum.Info);
							EncryptionPasswordControlVisibility = Visibility.Collapsed;
						}
						else
							AddLogInfo("Encryption passwords are not equal!", LogLevelEnum.Warning);
					}
					catch (Exception ex)
					{
						AddLogInfo(ex.Message, LogLevelEnum.Error);
					}
				},
				e => true);
			CancelEncryptionPasswordEdition = new RelayCommand(
				e =>
				{
					try
					{
						EncryptionPasswordControlVisibility = Visibility.Collapsed;
					}
					catch (Exception ex)
					{
						AddLogInfo(ex.Message, LogLevelEnum.Error);
					}
				},
				e => true);
			OpenLogFolder = new RelayCommand(
				e =>
				{
					try
					{
						// UseShellExecute lets the shell open the folder path; only a
						// Win32Exception is caught here.
						Process.Start(new ProcessStartInfo(LogsFolder) { UseShellExecute = true });
					}
					catch (System.ComponentModel.Win32Exception ex)
					{
						AddLogInfo(ex.Message, LogLevelEnum.Error);
					}
				},
				e => true);
			OpenFailedFolder = new RelayCommand(
				e =>
				{
					try
					{
						Process.Start(new ProcessStartInfo(FailedFolder) { UseShellExecute = true });
					}
					catch (System.ComponentModel.Win32Exception ex)
					{
						AddLogInfo(ex.Message, LogLevelEnum.Error);
					}
				},
				e => true);
		}

		#region Commands
		public ICommand StartStopPeriodic { get; private set; }
		public ICommand GetWorkFolderDialog { get; private set; }
		public ICommand ShowAccountControl { get; private set; }
		public ICommand SaveAccount { get; private set; }
		public ICommand CancelAccountEdition { get; private set; }
		public ICommand ShowEncryptionPasswordControl { get; private set; }
		public ICommand SaveEncryptionPassword { get; private set; }
		public ICommand CancelEncryptionPasswordEdition { get; private set; }
		public ICommand OpenLogFolder { get; private set; }
		public ICommand OpenFailedFolder { get; private set; }
		#endregion Commands

		#region Public properties
		public string Domain
		{
			get => _domain;
			set
			{
				// Like the other credential setters, this ignores changes while a periodic check
				// runs; the value is put into settings but saved only by a later Save call.
				if (_domain == value || PeriodicCheckIsStarted)
					return;
				_domain = value;
				Properties.Settings.Default.CCDomain = _domain;
				OnPropertyChanged(nameof(Domain));
			}
		}
		public string User
		{
			get => _user;
			set
			{
				if (_user == value || PeriodicCheckIsStarted)
					return;
				_user = value;
				Properties.Settings.Default.CCUser = _user;
				OnPropertyChanged(nameof(User));
			}
		}

		public SecureString CCSecurePassword
		{
			get => _ccSecurePassword;
			set
			{
				if (_ccSecurePassword == value || PeriodicCheckIsStarted)
					return;
				_ccSecurePassword = value;
				// Kept in settings only in the form EncryptionHelper produces.
				Properties.Settings.Default.CCPwd = EncryptionHelper.EncryptPassword(_ccSecurePassword);
				OnPropertyChanged(nameof(CCSecurePassword));
			}
		}

		public int CheckPeriod
		{
			get => _checkPeriod;
			set
			{
				if (_checkPeriod == value)
					return;
				_checkPeriod = value;
				Properties.Settings.Default.CheckPeriod = _checkPeriod;
				OnPropertyChanged(nameof(CheckPeriod));
			}
		}

		/// <summary>
		/// Replaced with a new instance on each start and null until the first one.
		/// </summary>
		private ProcessingManager ProcessingManager { get; set; }

		public string StartStopPeriodicCaption
		{
			get => _startStopPeriodicCaption;
			set
			{
				if (_startStopPeriodicCaption == value)
					return;
				_startStopPeriodicCaption = value;
				OnPropertyChanged(nameof(StartStopPeriodicCaption));
			}
		}
		public bool PeriodicCheckIsStarted
		{
			get => _periodicCheckIsStarted;
			set
			{
				if (_periodicCheckIsStarted == value)
					return;
				_periodicCheckIsStarted = value;
				OnPropertyChanged(nameof(PeriodicCheckIsStarted));
			}
		}
		public bool SyncWithPortal
		{
			get => _syncWithPortal;
			set
			{
				if (_syncWithPortal == value || PeriodicCheckIsStarted)
					return;
				if (value)
				{
					// Turning the portal sync on needs a domain, a user, a non-empty password and
					// an existing work folder; otherwise the request is silently ignored and the
					// flag stays off. Turning it off goes through whenever no check is running.
					if (string.IsNullOrEmpty(Domain)
						|| string.IsNullOrEmpty(User)
						|| CCSecurePassword == null || CCSecurePassword?.Length == 0
						|| string.IsNullOrEmpty(WorkFolder)
						|| !Directory.Exists(WorkFolder))
						return;
				}
				_syncWithPortal = value;
				Properties.Settings.Default.DownloadResults = _syncWithPortal;
				OnPropertyChanged(nameof(SyncWithPortal));
			}
		}
		public bool SyncWithDatabase
		{
			get => _syncWithDatabase;
			set
			{
				if (_syncWithDatabase == value || PeriodicCheckIsStarted)
					return;
				if (value)
				{
					// Database sync only needs an existing work folder.
					if (string.IsNullOrEmpty(WorkFolder)
						|| !Directory.Exists(WorkFolder))
						return;
				}
				_syncWithDatabase = value;
				Properties.Settings.Default.ImportResults = _syncWithDatabase;
				OnPropertyChanged(nameof(SyncWithDatabase));
			}
		}
		public string WorkFolder
		{
			get => _workFolder;
			set
			{
				if (_workFolder == value || PeriodicCheckIsStarted)
					return;

				_workFolder = value;
				Properties.Settings.Default.WorkFolder = _workFolder;
				OnPropertyChanged(nameof(WorkFolder));
				// An unusable folder forces both sync flags off, so no sync points at a missing
				// folder; this is also why LoadSettings sets WorkFolder before the sync flags.
				if (string.IsNullOrEmpty(_workFolder) || !Directory.Exists(_workFolder))
				{
					SyncWithPortal = false;
					SyncWithDatabase = false;
				}
			}
		}
		public DateTime LastSyncTime
		{
			get => _lastSyncTime;
			set
			{
				if (_lastSyncTime == value)
					return;
				_lastSyncTime = value;
				OnPropertyChanged(nameof(LastSyncTime));
				// Each change is written at once to a file and to the saved settings.
				SaveLastSyncTime(value);
			}
		}
		public DateTime LastCheckTime
		{
			get => _lastCheckTime;
			set
			{
				if (_lastCheckTime == value)
					return;
				_lastCheckTime = value;
				Properties.Settings.Default.LastCheckTime = value;
				// Saved immediately, unlike most settings here.
				Properties.Settings.Default.Save();
				OnPropertyChanged(nameof(LastCheckTime));
			}
		}

		public bool EncryptData
		{
			get => _encryptData;
			set
			{
				if (_encryptData == value)
					return;
				_encryptData = value;
				Properties.Settings.Default.EncryptData = value;
				// Any change hides the password panel; Init decides the panel's first state
				// separately.
				EncryptionPasswordControlVisibility = Visibility.Collapsed;
				OnPropertyChanged(nameof(EncryptData));
			}
		}
		public bool CanEncryptData
		{
			// True only with encryption on and a non-empty password.
			get => (EncryptData && EncryptionPassword != null && EncryptionPassword?.Length > 0) ? true : false;
		}
		public SecureString EncryptionPassword
		{
			get => _encryptionPassword;
			set
			{
				if (_encryptionPassword == value || PeriodicCheckIsStarted)
					return;
				_encryptionPassword = value;
				Properties.Settings.Default.EncryptionPwd = EncryptionHelper.EncryptPassword(_encryptionPassword);
				OnPropertyChanged(nameof(EncryptionPassword));
				// The caption depends on whether a password exists, so it is refreshed together
				// with it.
				OnPropertyChanged(nameof(TextSetChangeEncryption));
			}
		}
		public SecureString NewEnctryptionPassword1 { get; set; }
		public SecureString NewEnctryptionPassword2 { get; set; }
		/// <summary>
		/// Each folder property creates its subfolder on every read and returns an empty string
		/// when the work folder is unset or missing.
		/// </summary>
		public string ArchiveFolder => GetFolderPathByName(_archiveFolderName);
		private string LogsFolder => GetFolderPathByName(_logsFolderName);
		public string MappingsFolder => GetFolderPathByName(_mappingsFolderName);
		public string ResultsFolder => GetFolderPathByName(_resultsFolderName);
		public string TasksFolder => GetFolderPathByName(_tasksFolderName);
		public string DataListsFolder => GetFolderPathByName(_dataListsFolderName);
		public string SuccessFolder => GetFolderPathByName(_successFolderName);
		public string FailedFolder => GetFolderPathByName(_failedFolderName);
		public string SettingsFolder => GetFolderPathByName(_settingsFolderName);

		public Visibility AccountControlVisibility
		{
			get => (Visibility)_accountControlVisibility;
			set
			{
				if (_accountControlVisibility == (int)value)
					return;
				_accountControlVisibility = (int)value;
				OnPropertyChanged(nameof(AccountControlVisibility));
			}
		}
		public Visibility EncryptionPasswordControlVisibility
		{
			get => (Visibility)_encryptionPasswordControlVisibility;
			set
			{
				if (_encryptionPasswordControlVisibility == (int)value)
					return;
				_encryptionPasswordControlVisibility = (int)value;
				OnPropertyChanged(nameof(EncryptionPasswordControlVisibility));
			}
		}
		public bool WorkLocally
		{
			get => _workLocally;
			set
			{
				if (_workLocally == value)
					return;
				_workLocally = value;
				Properties.Settings.Default.WorkLocally = value;
				OnPropertyChanged(nameof(WorkLocally));
			}
		}
		public bool DeleteAfterProcessing
		{
			get => _deleteAfterProcessing;
			set
			{
				if (_deleteAfterProcessing == value)
					return;
				_deleteAfterProcessing = value;
				Properties.Settings.Default.DeleteAfterProcessing = value;
				OnPropertyChanged(nameof(DeleteAfterProcessing));
			}
		}
		public string TextSetChangeEncryption
		{
			// Example: a null or empty password gives the set caption; any stored password gives
			// the change caption.
			get => (EncryptionPassword != null && EncryptionPassword.Length > 0) ? Strings.TextChangeEncryptionPassword : Strings.TextSetEncryptionPassword;
		}
		public ObservableCollection<string> LogEntries { get; set; }
		public bool IsAuthenticated
		{
			get => _isAuthenticated; 
			set
			{
				if (_isAuthenticated == value)
					return;
				_isAuthenticated = value;
				OnPropertyChanged(nameof(IsAuthenticated));
			}
		}
		public int FailedResultCount
		{
			get => _failedResultCount;
			set
			{
				if (_failedResultCount == value)
					return;
				_failedResultCount = value;
				OnPropertyChanged(nameof(FailedResultCount));
			}
		}
		/// <summary>
		/// Only Info and Debug are ever assigned; Debug messages are dropped unless this is Debug.
		/// </summary>
		public LogLevelEnum LogLevel { get; set; }

		#endregion Public properties

		#region  Public methods
		public void AddLogInfo(string message, LogLevelEnum logLevel = LogLevelEnum.Info, bool newLineBefore = false, bool newLineAfter = false,
			bool showDateTime = true, bool showInTrayIcon = false, bool logIndent = false)
		{
			lock (Locker)
			{
				// With no log folder or file name yet, the message is dropped entirely, from the
				// list as well as the file.
				if (string.IsNullOrEmpty(LogsFolder) || string.IsNullOrEmpty(_logFileName))
					return;
			}

			if (logLevel == LogLevelEnum.Debug && LogLevel != LogLevelEnum.Debug)
				return;

			// An error flags the current run's summary, if one exists, so the run is marked as
			// having errors.
			if (ProcessingManager != null && logLevel == LogLevelEnum.Error && ProcessingManager.Summary != null)
				ProcessingManager.Summary.ErrorsOccured = true;

			// logIndent sets the line off under the one before it; the tool has no tray icon, so
			// showInTrayIcon entries go to the list and the file like any other.
			string logEntry = (showDateTime ? $"{DateTime.Now} " : string.Empty) + $"{logLevel}: {(logIndent ? "\t" : string.Empty)}{message}";
			// Example: Warning "Done" with logIndent and no date gives "Warning: " plus a tab plus
			// "Done"; with both newline flags, the entry is wrapped in a line break before and
			// after.
			if (newLineBefore & newLineAfter)
				logEntry = $"{Environment.NewLine}{logEntry}{Environment.NewLine}";
			else if (newLineBefore)
				logEntry = $"{Environment.NewLine}{logEntry}";
			else if (newLineAfter)
				logEntry = $"{logEntry}{Environment.NewLine}";
			// Send blocks until the UI thread has added the entry, so a background caller waits
			// for the UI; the file write follows either way.
			_uiContext?.Send(x => LogEntries.Add(logEntry), null);
			WriteLog(logEntry);
		}
		#endregion  Puiblic methods

		#region  Private methods
		private void LoadSettings()
		{
			// Upgrade carries settings over from a previous install once; the flag is then cleared
			// and saved so it does not repeat.
			if (Properties.Settings.Default.UpdateSettings)
			{
				Properties.Settings.Default.Upgrade();
				Properties.Settings.Default.UpdateSettings = false;
				Properties.Settings.Default.Save();
			}

			// The work folder and the credentials are filled only while still empty, so values
			// already set by the first command-line pass win over saved ones.
			if (string.IsNullOrEmpty(WorkFolder))
				WorkFolder = Properties.Settings.Default.WorkFolder;
			if (string.IsNullOrEmpty(WorkFolder) || !Directory.Exists(WorkFolder))
			{
				SetDefaultWorkFolder();
			}
			if (string.IsNullOrEmpty(User))
				User = Properties.Settings.Default.CCUser;
			if (string.IsNullOrEmpty(Domain))
				Domain = Properties.Settings.Default.CCDomain;
			if (CCSecurePassword == null || CCSecurePassword?.Length == 0)
				CCSecurePassword = EncryptionHelper.DecryptPassword(Properties.Settings.Default.CCPwd);
			CheckPeriod = Properties.Settings.Default.CheckPeriod;
			LastSyncTime = GetLastSyncTime();
			DeleteAfterProcessing = Properties.Settings.Default.DeleteAfterProcessing;
			WorkLocally = Properties.Settings.Default.WorkLocally;
			EncryptData = Properties.Settings.Default.EncryptData;
			if (EncryptionPassword == null || EncryptionPassword?.Length == 0)
				EncryptionPassword = EncryptionHelper.DecryptPassword(Properties.Settings.Default.EncryptionPwd);

			// The sync flags come last because their setters check the work folder and credentials
			// loaded above; a flag whose checks fail stays off.
			SyncWithPortal = Properties.Settings.Default.DownloadResults;
			SyncWithDatabase = Properties.Settings.Default.ImportResults;
		}
		/// <summary>
		/// Each step builds on the previous folder, and GetFolderPathByName creates it. The result
		/// is ApplicationData\TelvoliaCenter\PRIS.
		/// </summary>
		private void SetDefaultWorkFolder()
		{
			// The first step must be an existing folder, because GetFolderPathByName returns an
			// empty string otherwise.
			WorkFolder = Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData);
			WorkFolder = GetFolderPathByName("TelvoliaCenter");
			WorkFolder = GetFolderPathByName("PRIS");
		}
		/// <summary>
		/// Accepts "key", "/key=value" or "-key=value" and splits at the first '='. Example:
		/// "-CheckPeriod=5" gives key "CheckPeriod" and value "5"; "/startsync" gives key
		/// "startsync" with an empty value.
		/// </summary>
		private void HandleArguments(string[] args)
		{
			try
			{
				var cmdArgs = new Dictionary<string, string>();
				string defaultProperty = string.Empty;
				foreach (string arg in args)
				{
					string key;
					string value = string.Empty;
					var workingArg = arg;
					// An empty argument makes Substring throw; the catch logs the exception, and
					// the remaining arguments are not applied.
					if (workingArg.Substring(0, 1) == "/" ||
						workingArg.Substring(0, 1) == "-")
						workingArg = workingArg.Substring(1, workingArg.Length - 1);

					if (workingArg.Contains("="))
					{
						key = workingArg.Substring(0, workingArg.IndexOf('='));
						value = workingArg.Substring(workingArg.IndexOf('=') + 1,
							workingArg.Length - workingArg.IndexOf('=') - 1);
					} 
					else
					{
						key = workingArg;
					}
					// The work folder key is remembered so that it can be applied before all the
					// others.
					if (key.ToLower() == "workfolder")
						defaultProperty = key;
					// Keys are compared case-sensitively, so the first of two identical keys wins,
					// while "User" and "user" are both kept and both applied.
					if (!cmdArgs.ContainsKey(key))
						cmdArgs.Add(key, value);
				}
				if (cmdArgs.ContainsKey(defaultProperty)) //Default parameter
				{
					// Setting the work folder first means the following log lines and every folder
					// property use the new folder.
					WorkFolder = cmdArgs[defaultProperty];
					AddLogInfo("Reading command line arguments:", LogLevelEnum.Info);
					// Applying the work folder again through AssignProperty logs it with the other
					// options.
					AssignProperty(defaultProperty, cmdArgs[defaultProperty]);
					cmdArgs.Remove(defaultProperty);
				}
				else
					AddLogInfo("Reading command line arguments:", LogLevelEnum.Info);
				foreach (var cmdArg in cmdArgs)
				{
					AssignProperty(cmdArg.Key, cmdArg.Value);
				}
			}
			catch (Exception ex)
			{
				AddLogInfo(ex.Message, LogLevelEnum.Error);
			}
		}
		private void AssignProperty(string key, string value)
		{
			try
			{
				// Password values are masked in the log; other values appear as given.
				AddLogInfo(key + (!string.IsNullOrEmpty(value) ? ":" : "") + " " + ((key.ToLower() == "password" || key.ToLower() == "encryptionpassword") ? "********" : value), LogLevelEnum.Info);
				switch (key.Trim().ToLower())
				{
					case "workfolder":
						WorkFolder = value;
						break;

					case "user":
						User = value;
						break;

					case "domain":
						Domain = value;
						break;

					case "password":
						var ccPassword = new SecureString();
						if (value != null)
							foreach (var ch in value)
								ccPassword.AppendChar(ch);
						CCSecurePassword = ccPassword;
						break;

					case "checkperiod":
						// A non-numeric period falls back to 10.
						CheckPeriod = int.TryParse(value, out int i1) ? i1 : 10;
						break;

					// Boolean options accept true or false in any letter case, or a number where
					// anything above 0 means true; other text leaves the value unchanged.
					case "syncwithcloud":
						if (bool.TryParse(value, out bool b1))
							SyncWithPortal = b1;
						else if (int.TryParse(value, out int i2))
							SyncWithPortal = i2 > 0;
						break;

					case "syncwithdatabase":
						if (bool.TryParse(value, out bool b2))
							SyncWithDatabase = b2;
						else if (int.TryParse(value, out int i3))
							SyncWithDatabase = i3 > 0;
						break;

					case "startsync":
						if (bool.TryParse(value, out bool b3))
							_startSync = b3;
						else if (int.TryParse(value, out int i4))
							_startSync = i4 > 0;
						break;
					case "lastsync":
						// Parsed with the invariant culture; a value with only a time gets no
						// current date added. An unparsable value only produces a warning.
						if (DateTime.TryParse(value, CultureInfo.InvariantCulture, DateTimeStyles.NoCurrentDateDefault, out DateTime sync))
							LastSyncTime = sync;
						else
							AddLogInfo($"Value '{value}' from command line parameter '{key}' was not set!", LogLevelEnum.Warning);
						break;

					case "worklocally":
						if (bool.TryParse(value, out bool b4))
							WorkLocally = b4;
						else if (int.TryParse(value, out int i5))
							WorkLocally = i5 > 0;
						break;

					case "deleteresults":
						if (bool.TryParse(value, out bool b6))
							DeleteAfterProcessing = b6;
						else if (int.TryParse(value, out int i6))
							DeleteAfterProcessing = i6 > 0;
						break;

					case "encryptdata":
						if (bool.TryParse(value, out bool b7))
							EncryptData = b7;
						else if (int.TryParse(value, out int i7))
							EncryptData = i7 > 0;
						break;

					case "encryptionpassword":
						var encPassword = new SecureString();
						if (value != null)
							foreach (var ch in value)
								encPassword.AppendChar(ch);
						EncryptionPassword = encPassword;
						break;

					case "loglevel":
						// Any other level leaves LogLevel unchanged.
						if (value?.ToLower() == "debug")
							LogLevel = LogLevelEnum.Debug;
						break;

					case "exit":
						if (bool.TryParse(value, out bool b9))
							_exitAfterSync = b9;
						else if (int.TryParse(value, out int i8))
							_exitAfterSync = i8 > 0;
						break;
					default:
						break;
				}
			}
			catch (Exception ex)
			{
				// The key is logged before the exception text so that the failing option can be
				// found.
				AddLogInfo($"Set command line parameter '{key}'", LogLevelEnum.Error);
				AddLogInfo(ex.Message, LogLevelEnum.Error);
			}
		}
		private string GetFolderPathByName(string folderName)
		{
			if (string.IsNullOrEmpty(WorkFolder) || !Directory.Exists(WorkFolder))
				return string.Empty;

			string path = System.IO.Path.Combine(WorkFolder, folderName);
			// CreateDirectory does nothing if the folder already exists, so repeated reads of a
			// folder property are harmless.
			Directory.CreateDirectory(path);
			return path;
		}
		private void WriteLog(string message)
		{
			try
			{
				lock (Locker)
				{
					// Each entry gets its own line break, and the lock keeps concurrent entries
					// from interleaving.
					File.AppendAllText(Path.Combine(LogsFolder, _logFileName), message + Environment.NewLine);
				}
			}
			catch (Exception ex)
			{
				// The failure goes only to the list, because AddLogInfo would call WriteLog again.
				_uiContext?.Send(x => LogEntries.Add($"{DateTime.Now} {LogLevelEnum.Error}: {ex.Message}"), null);
			}
		}
		/// <summary>
		/// The file under Settings takes priority; the saved settings are the fallback when it is
		/// missing or unreadable.
		/// </summary>
		private DateTime GetLastSyncTime()
		{
			string filePath = Path.Combine(SettingsFolder, _lastSyncTimeFileName);
			if (!File.Exists(filePath))
				return Properties.Settings.Default.LastSyncTime;

			if (DateTime.TryParse(File.ReadAllText(filePath), out DateTime dateTime))
				return dateTime;

			AddLogInfo($"Unable to read last sync time from file '{filePath}'", LogLevelEnum.Warning);
			return Properties.Settings.Default.LastSyncTime;
		}
		private void SaveLastSyncTime(DateTime lastSyncTime)
		{
			try
			{
				lock (Locker)
				{
					// The sortable "s" pattern is what GetLastSyncTime parses back.
					File.WriteAllText(Path.Combine(SettingsFolder, _lastSyncTimeFileName), lastSyncTime.ToString("s"));
				}
				Properties.Settings.Default.LastSyncTime = lastSyncTime;
				Properties.Settings.Default.Save();
			}
			catch (Exception ex)
			{
				AddLogInfo(ex.Message, LogLevelEnum.Error);
			}
		}
		/// <summary>
		/// Compares two SecureStrings by copying each into an unmanaged BSTR, whose byte length
		/// sits in the four bytes before the pointer. Example: two two-character strings each
		/// report 4 bytes, so 4 bytes are compared. A null argument gives false, so two nulls are
		/// not equal.
		/// </summary>
		public static bool IsEqual(SecureString ss1, SecureString ss2)
		{
			if (ss1 == null || ss2 == null)
				return false;

			IntPtr bstr1 = IntPtr.Zero, bstr2 = IntPtr.Zero;
			try
			{
				bstr1 = Marshal.SecureStringToBSTR(ss1);
				bstr2 = Marshal.SecureStringToBSTR(ss2);
				int length1 = Marshal.ReadInt32(bstr1, -4);
				int length2 = Marshal.ReadInt32(bstr2, -4);
				if (length1 == length2)
				{
					for (int x = 0; x < length1; ++x)
					{
						byte b1 = Marshal.ReadByte(bstr1, x);
						byte b2 = Marshal.ReadByte(bstr2, x);
						if (b1 != b2)
							return false;
					}
				}
				else
					return false;
				return true;
			}
			finally
			{
				// Both copies are zeroed and freed even after an early return.
				if (bstr2 != IntPtr.Zero)
					Marshal.ZeroFreeBSTR(bstr2);
				if (bstr1 != IntPtr.Zero)
					Marshal.ZeroFreeBSTR(bstr1);
			}
		}
		/// <summary>
		/// Clears IsAuthenticated first, so any missing value or failure leaves it false; an empty
		/// but non-null password is still tried.
		/// </summary>
		private bool CheckCredentials()
		{
			IsAuthenticated = false;
			if (string.IsNullOrEmpty(User) || string.IsNullOrEmpty(Domain) ||
				CCSecurePassword == null)
				return IsAuthenticated;
			try
			{
				// The new service object itself is discarded; the check then goes through
				// RestService.Instance.
				_ = new RestService(new DomainUser(User + "@" + Domain, new NetworkCredential(string.Empty, CCSecurePassword).Password), "PRIS-" + _appVersion);
				// Blocks the calling thread until the check finishes on a pool thread.
				IsAuthenticated = Task.Run(() => RestService.Instance.IsAuthenticated()).Result;
			}
			catch (Exception ex)
			{
				// Task.Run wraps failures in an AggregateException, so up to two inner messages
				// are logged as well to show the underlying cause.
				AddLogInfo(ex.Message, LogLevelEnum.Error);
				if (ex.InnerException != null)
				{
					AddLogInfo(ex.InnerException.Message, LogLevelEnum.Error);
					if (ex.InnerException.InnerException != null)
						AddLogInfo(ex.InnerException.InnerException.Message, LogLevelEnum.Error);
				}
			}
			return IsAuthenticated;
		}
		private void MonitorFailedResultsDirectory()
		{
			try
			{
				System.IO.FileSystemWatcher failedWatcher = new System.IO.FileSystemWatcher
				{
					Path = FailedFolder
				};

				// Created, Renamed and Deleted each trigger a full recount; edits inside a file
				// are not watched.
				failedWatcher.Created += FailedFolderChanged;
				failedWatcher.Renamed += FailedFolderChanged;
				failedWatcher.Deleted += FailedFolderChanged;
				failedWatcher.EnableRaisingEvents = true;
			}
			catch (Exception ex)
			{
				AddLogInfo(ex.Message, LogLevelEnum.Error);
			}
		}
		private void FailedFolderChanged(object sender, System.IO.FileSystemEventArgs e)
		{
			// Runs on a watcher thread, so PropertyChanged for the count is raised there, not on
			// the UI thread.
			FailedResultCount = Directory.GetFiles(FailedFolder).Length;
		}
		private void ExitAfterSync()
		{
			// Does nothing without the exit option.
			if (!_exitAfterSync)
				return;
			try
			{
				if (PeriodicCheckIsStarted)
					ProcessingManager.StopPeriodicSyncWithPortal();
				// The trailing line break and rule separate runs that share one daily log file.
				AddLogInfo($"Closing application{Environment.NewLine}{Environment.NewLine}==============================================================================================================", LogLevelEnum.Info, false, true);
			}
			catch (Exception ex)
			{
				AddLogInfo(ex.Message, LogLevelEnum.Error);
			}
			finally
			{
				// Shutdown is queued on the dispatcher, so it works from a background thread and
				// happens even if stopping failed.
				Application.Current.Dispatcher.BeginInvoke(
					new Action(() => { Application.Current.Shutdown(); }));
			}
		}
		private void ProcessingManager_ProcessCompleted(object sender, EventArgs e)
		{
			// Each completed run closes the app when the exit option is set.
			ExitAfterSync();
		}
		#endregion  Private methods

		#region INotifyPropertyChanged implementation
		public event PropertyChangedEventHandler PropertyChanged;
		/// <summary>
		/// Callers pass nameof explicitly, so the CallerMemberName default is not relied on.
		/// </summary>
		private void OnPropertyChanged([CallerMemberName] string propertyName = null) => PropertyChanged?.Invoke(this, new PropertyChangedEventArgs(propertyName));
		#endregion INotifyPropertyChanged implementation

	}
}
