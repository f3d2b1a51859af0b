using System.Windows;

namespace PellaNia.SyncTool
{
	public partial class App : Application
	{
	}
}
