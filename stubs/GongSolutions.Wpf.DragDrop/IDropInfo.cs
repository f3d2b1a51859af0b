// Stand-in for GongSolutions.Wpf.DragDrop (IDropInfo, DropInfo), written from the project's own calls.
using System;
using System.Collections;
using System.Windows;
using System.Windows.Controls;
using GongSolutions.Wpf.DragDrop.Utilities;

namespace GongSolutions.Wpf.DragDrop
{
	/// <summary>Where the dragged data is over, and what the drop target answers.</summary>
	public interface IDropInfo
	{
		object Data { get; }

		/// <summary>The drag started in this application; null for data from outside.</summary>
		IDragInfo DragInfo { get; }

		UIElement VisualTarget { get; }

		DragDropEffects Effects { get; set; }

		/// <summary>The adorner type to draw on the target (DropTargetAdorners), or null.</summary>
		Type DropTargetAdorner { get; set; }

		/// <summary>The index in the target's items before which the data goes.</summary>
		int InsertIndex { get; }

		/// <summary>InsertIndex mapped to the target's source collection (before sorting or filtering).</summary>
		int UnfilteredInsertIndex { get; }

		IEnumerable TargetCollection { get; }

		DragDropKeyStates KeyStates { get; }
	}

	public class DropInfo : IDropInfo
	{
		public DropInfo(object sender, DragEventArgs e, IDragInfo dragInfo)
		{
			DragInfo = dragInfo;
			VisualTarget = sender as UIElement;
			KeyStates = e.KeyStates;
			var format = DragDrop.DataFormat.Name;
			Data = e.Data.GetDataPresent(format) ? e.Data.GetData(format) : e.Data;

			var itemsControl = sender as ItemsControl;
			if (itemsControl == null)
				return;
			TargetCollection = itemsControl.ItemsSource ?? itemsControl.Items;
			InsertIndex = itemsControl.GetInsertIndex(e.OriginalSource as DependencyObject, e.GetPosition);
			UnfilteredInsertIndex = itemsControl.GetUnfilteredIndex(InsertIndex);
		}

		public object Data { get; }

		public IDragInfo DragInfo { get; }

		public UIElement VisualTarget { get; }

		public DragDropEffects Effects { get; set; }

		public Type DropTargetAdorner { get; set; }

		public int InsertIndex { get; }

		public int UnfilteredInsertIndex { get; }

		public IEnumerable TargetCollection { get; }

		public DragDropKeyStates KeyStates { get; }
	}
}
