// Stand-in for ADONetReports, written from the project's own calls.
using System.Windows.Input;

namespace ADONetReports
{
    /// <summary>
    /// The routed commands that report views bind: a view handles them through its own CommandBindings.
    /// </summary>
    public static class ReportCommands
    {
        public static readonly RoutedUICommand Process = new RoutedUICommand("Process", "Process", typeof(ReportCommands));
        public static readonly RoutedUICommand LoadReport = new RoutedUICommand("LoadReport", "LoadReport", typeof(ReportCommands));
    }
}
