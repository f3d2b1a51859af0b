// Stand-in for Microsoft.WindowsAPICodePack (Shell namespace), written from the project's own calls.
// 007 TableHelper only imports this namespace and calls nothing in it; this type lets the import resolve.
namespace Microsoft.WindowsAPICodePack.Shell
{
	/// <summary>A file system item; the project uses no member of it.</summary>
	public abstract class ShellObject
	{
	}
}
