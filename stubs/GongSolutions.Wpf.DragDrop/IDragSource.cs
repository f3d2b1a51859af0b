// Stand-in for GongSolutions.Wpf.DragDrop (IDragSource), written from the project's own calls.
using System;
using System.Windows;

namespace GongSolutions.Wpf.DragDrop
{
	/// <summary>Decides whether and what a drag source drags, and hears how the drag ended.</summary>
	public interface IDragSource
	{
		void StartDrag(IDragInfo dragInfo);

		bool CanStartDrag(IDragInfo dragInfo);

		void Dropped(IDropInfo dropInfo);

		void DragDropOperationFinished(DragDropEffects operationResult, IDragInfo dragInfo);

		void DragCancelled();

		/// <summary>Called with an exception thrown during the drag; true when it was handled.</summary>
		bool TryCatchOccurredException(Exception exception);
	}
}
