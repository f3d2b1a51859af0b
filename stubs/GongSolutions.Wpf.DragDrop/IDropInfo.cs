// Stand-in for GongSolutions.Wpf.DragDrop (IDropInfo), written from the project's own calls: 003
// DropHandlers and MyDefaultDropHandler read where the data is over and answer with Effects and
// DropTargetAdorner.
using System;
using System.Collections;
using System.Windows;
using System.Windows.Controls;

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

		/// <summary>The adorner to draw on the target (DropTargetAdorners.Insert), or null.</summary>
		Type DropTargetAdorner { get; set; }

		/// <summary>The index in the target's items before which the data goes.</summary>
		int InsertIndex { get; }

		/// <summary>InsertIndex in the target's source collection (before sorting or filtering).</summary>
		int UnfilteredInsertIndex { get; }

		IEnumerable TargetCollection { get; }
	}

	/// <summary>One moment of a drag over a drop target, read off the WPF drag event.</summary>
	internal sealed class DropPoint : IDropInfo
	{
		public DropPoint(object target, DragEventArgs e, IDragInfo drag)
		{
			DragInfo = drag;
			VisualTarget = target as UIElement;
			Keys = e.KeyStates;
			Data = e.Data.GetDataPresent(DragDrop.DataName) ? e.Data.GetData(DragDrop.DataName) : e.Data;
			if (target is ItemsControl list)
			{
				TargetCollection = list.ItemsSource ?? list.Items;
				InsertIndex = ListGeometry.InsertIndexAt(list, e.OriginalSource as DependencyObject, e.GetPosition);
				UnfilteredInsertIndex = ListGeometry.SourceIndexOf(list, InsertIndex);
			}
		}

		public object Data { get; }

		public IDragInfo DragInfo { get; }

		public UIElement VisualTarget { get; }

		public DragDropEffects Effects { get; set; }

		public Type DropTargetAdorner { get; set; }

		public int InsertIndex { get; }

		public int UnfilteredInsertIndex { get; }

		public IEnumerable TargetCollection { get; }

		/// <summary>Mouse buttons and modifier keys held (Ctrl asks for a copy).</summary>
		public DragDropKeyStates Keys { get; }
	}
}
