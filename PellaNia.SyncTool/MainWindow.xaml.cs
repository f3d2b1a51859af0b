/*
 * Sets up the main window's code-behind: it applies the current culture to the UI, then builds the
 * view model from any command-line arguments and makes it the DataContext. It keeps the log list
 * scrolled to its newest entry and limits a period text box to digits. It hands each password box
 * change to the view model and saves user settings when the window closes.
 */
using System;
using System.ComponentModel;
using System.Windows.Input;
using System.Globalization;
using System.Windows;
using System.Windows.Markup;
using System.Windows.Controls;
using System.Threading;
using System.Collections.Specialized;

namespace PellaNia.SyncTool
{
    public partial class MainWindow
    {
        public MainWindow()
        {
            InitializeComponent();
            InitializeLocalization();

            // The first element of GetCommandLineArgs is the executable path, so a length above
            // one means at least one real argument was given; the full array, path included, is
            // then passed on.
            if (Environment.GetCommandLineArgs().Length > 1)
            {
                DataContext = new MainViewModel(Environment.GetCommandLineArgs());
            }
            else
            {
                DataContext = new MainViewModel();
            }

            ((INotifyCollectionChanged)ListViewLogEntries.Items).CollectionChanged += ListViewLogEntries_CollectionChanged;
        }

        /// <summary>
        /// Runs on every change to the log items and moves the selection to the last entry, so the
        /// newest entry scrolls into view.
        /// </summary>
        private void ListViewLogEntries_CollectionChanged(object sender, NotifyCollectionChangedEventArgs e)
        {
            ListViewLogEntries.Items.MoveCurrentToLast();
            ListViewLogEntries.ScrollIntoView(ListViewLogEntries.Items.CurrentItem);
        }

        private void InitializeLocalization()
        {
            // Makes resource lookup use the same culture as number and date formatting.
            Thread.CurrentThread.CurrentUICulture = Thread.CurrentThread.CurrentCulture;
            // WPF elements default to an en-US language, so bindings would format values that way;
            // this sets the default for every FrameworkElement to the current culture.
            FrameworkElement.LanguageProperty.OverrideMetadata(typeof(FrameworkElement),
                new FrameworkPropertyMetadata(
                    XmlLanguage.GetLanguage(CultureInfo.CurrentCulture.IetfLanguageTag)));
        }

        private void CheckPeriod_PreviewTextInput(Object sender, TextCompositionEventArgs e)
        {
            // Only the last character of the typed text is checked; marking a non-digit as handled
            // stops it from reaching the text box.
            if (!Char.IsDigit(e.Text, e.Text.Length - 1))
            {
                e.Handled = true;
            }
        }

        // A PasswordBox's SecurePassword cannot be bound, so each change is handed to the view model.
        private void CcPassword_PasswordChanged(object sender, RoutedEventArgs e)
        {
            ((MainViewModel)DataContext).CCSecurePassword = ((PasswordBox)sender).SecurePassword;
        }

        /// <summary>
        /// Each of the two new-password boxes feeds its own view-model property.
        /// </summary>
        private void NewEncryptionPassword1_PasswordChanged(object sender, RoutedEventArgs e)
        {
            ((MainViewModel)DataContext).NewEnctryptionPassword1 = ((PasswordBox)sender).SecurePassword;
        }

        private void NewEncryptionPassword2_PasswordChanged(object sender, RoutedEventArgs e)
        {
            ((MainViewModel)DataContext).NewEnctryptionPassword2 = ((PasswordBox)sender).SecurePassword;
        }

        private void MainWindow_OnClosing(object sender, CancelEventArgs e)
        {
            // Persists user-scoped settings changed during the session before the window goes
            // away.
            Properties.Settings.Default.Save();
        }
    }
}
