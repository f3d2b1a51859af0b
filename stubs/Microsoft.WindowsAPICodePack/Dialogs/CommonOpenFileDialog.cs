// Stand-in for Microsoft.WindowsAPICodePack (CommonOpenFileDialog), written from the project's own calls.
// It shows the WinForms folder or file dialog.
using System.Collections.ObjectModel;
using System.Linq;
using System.Windows.Forms;

namespace Microsoft.WindowsAPICodePack.Dialogs
{
	/// <summary>Asks for a file, or for a folder when IsFolderPicker is set.</summary>
	public class CommonOpenFileDialog
	{
		public bool IsFolderPicker { get; set; }

		public string InitialDirectory { get; set; }

		public Collection<CommonFileDialogFilter> Filters { get; } = new Collection<CommonFileDialogFilter>();

		/// <summary>The chosen file or folder; empty until the user confirmed a choice.</summary>
		public string FileName { get; private set; } = string.Empty;

		public CommonFileDialogResult ShowDialog()
		{
			if (IsFolderPicker)
			{
				using (var dlg = new FolderBrowserDialog())
				{
					if (!string.IsNullOrEmpty(InitialDirectory))
					{
						dlg.InitialDirectory = InitialDirectory;
						dlg.SelectedPath = InitialDirectory;
					}
					if (dlg.ShowDialog() != DialogResult.OK)
						return CommonFileDialogResult.Cancel;
					FileName = dlg.SelectedPath;
					return CommonFileDialogResult.Ok;
				}
			}
			using (var dlg = new OpenFileDialog())
			{
				if (!string.IsNullOrEmpty(InitialDirectory))
					dlg.InitialDirectory = InitialDirectory;
				if (Filters.Count > 0)
					dlg.Filter = string.Join("|", Filters.Select(f => f.ToFormsFilter()));
				if (dlg.ShowDialog() != DialogResult.OK)
					return CommonFileDialogResult.Cancel;
				FileName = dlg.FileName;
				return CommonFileDialogResult.Ok;
			}
		}
	}
}
