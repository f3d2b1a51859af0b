/*
 * Puts a DataGrid into edit mode whenever one of its rows gets focus, hooking each row's GotFocus
 * as it loads and unhooking it as it unloads.
 */
using System.Windows;
using System.Windows.Controls;
using System.Windows.Interactivity;

namespace MapGUI_UserControl.Behavior
{
    public class EditCellOnSingleClickBehavior : Behavior<DataGrid>
    {
        protected override void OnAttached()
        {
            base.OnAttached();
            AssociatedObject.LoadingRow += OnLoadingRow;
            AssociatedObject.UnloadingRow += OnUnloading;
        }

        protected override void OnDetaching()
        {
            base.OnDetaching();
            AssociatedObject.LoadingRow -= OnLoadingRow;
            AssociatedObject.UnloadingRow -= OnUnloading;
        }

        private void OnLoadingRow(object sender, DataGridRowEventArgs e)
        {
            // Paired with OnUnloading, so a row that is loaded again never carries this handler
            // twice.
            e.Row.GotFocus += OnGotFocus;
        }

        private void OnUnloading(object sender, DataGridRowEventArgs e)
        {
            e.Row.GotFocus -= OnGotFocus;
        }

        private void OnGotFocus(object sender, RoutedEventArgs e)
        {
            // BeginEdit edits the grid's current cell.
            AssociatedObject.BeginEdit(e);
        }
    }
}
