// Stand-in for GongSolutions.Wpf.DragDrop (IDropTarget), written from the project's own calls.
namespace GongSolutions.Wpf.DragDrop
{
	/// <summary>Decides what a drop target accepts (DragOver sets Effects) and performs the drop.</summary>
	public interface IDropTarget
	{
		void DragEnter(IDropInfo dropInfo);

		void DragOver(IDropInfo dropInfo);

		void DragLeave(IDropInfo dropInfo);

		void Drop(IDropInfo dropInfo);
	}
}
