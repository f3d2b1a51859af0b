// Stand-in for Microsoft.WindowsAPICodePack (CommonFileDialogFilter), written from the project's own calls.
namespace Microsoft.WindowsAPICodePack.Dialogs
{
	/// <summary>A named file type filter; extensionList holds patterns separated by ';' or ','.</summary>
	public class CommonFileDialogFilter
	{
		public CommonFileDialogFilter(string rawDisplayName, string extensionList)
		{
			DisplayName = rawDisplayName;
			Extensions = extensionList;
		}

		public string DisplayName { get; set; }

		public string Extensions { get; set; }

		/// <summary>The filter in the "name|*.a;*.b" form of the WinForms dialogs.</summary>
		internal string ToFormsFilter()
		{
			var patterns = (Extensions ?? "*.*").Replace(',', ';').Split(';');
			for (int i = 0; i < patterns.Length; i++)
			{
				var p = patterns[i].Trim();
				if (!p.StartsWith("*"))
					p = p.StartsWith(".") ? "*" + p : "*." + p;
				patterns[i] = p;
			}
			return DisplayName + "|" + string.Join(";", patterns);
		}
	}
}
