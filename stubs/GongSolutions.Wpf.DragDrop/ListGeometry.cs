// Part of the GongSolutions.Wpf.DragDrop stand-in (our own helper, not a library type): where in a
// list the mouse is, for DragDrop, DropPoint and InsertLine.
using System;
using System.Collections;
using System.ComponentModel;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Controls.Primitives;
using System.Windows.Media;

namespace GongSolutions.Wpf.DragDrop
{
	internal static class ListGeometry
	{
		/// <summary>The item container of list that holds element, or null.</summary>
		public static FrameworkElement ContainerOf(ItemsControl list, DependencyObject element)
		{
			// ContainerFromElement needs a visual; content elements (a Run in a TextBlock) are
			// walked up to one.
			while (element != null && !(element is Visual))
				element = LogicalTreeHelper.GetParent(element);
			return element == null ? null : ItemsControl.ContainerFromElement(list, element) as FrameworkElement;
		}

		/// <summary>Whether the panel holding container lays its items out from left to right.</summary>
		public static bool RunsAcross(FrameworkElement container)
		{
			switch (container == null ? null : VisualTreeHelper.GetParent(container))
			{
				case StackPanel panel: return panel.Orientation == Orientation.Horizontal;
				case VirtualizingStackPanel panel: return panel.Orientation == Orientation.Horizontal;
				case WrapPanel panel: return panel.Orientation == Orientation.Horizontal;
				default: return false;
			}
		}

		/// <summary>
		/// The index before which a drop at the mouse goes: the item under the mouse, or the one after
		/// it when the mouse is on its second half; the end of the list off the items.
		/// </summary>
		public static int InsertIndexAt(ItemsControl list, DependencyObject hit, Func<IInputElement, Point> mouseIn)
		{
			var container = ContainerOf(list, hit);
			if (container == null)
				return list.Items.Count;
			var index = list.ItemContainerGenerator.IndexFromContainer(container);
			var mouse = mouseIn(container);
			var pastMiddle = RunsAcross(container)
				? mouse.X > container.ActualWidth / 2
				: mouse.Y > container.ActualHeight / 2;
			return pastMiddle ? index + 1 : index;
		}

		/// <summary>The index in the list's source collection of the item shown at index (its count past the end).</summary>
		public static int SourceIndexOf(ItemsControl list, int index)
		{
			var source = AsList(list.ItemsSource);
			if (source == null)
				return index;
			var found = index >= 0 && index < list.Items.Count ? source.IndexOf(list.Items[index]) : -1;
			return found >= 0 ? found : source.Count;
		}

		/// <summary>The items as a list, through a collection view to its source.</summary>
		public static IList AsList(IEnumerable items)
		{
			return items is ICollectionView view ? view.SourceCollection as IList : items as IList;
		}

		/// <summary>Whether element lies in a text box, password box, slider/scroll bar or combo box inside source.</summary>
		public static bool InInputOf(UIElement source, DependencyObject element)
		{
			for (; element != null && !ReferenceEquals(element, source);
				element = element is Visual ? VisualTreeHelper.GetParent(element) : LogicalTreeHelper.GetParent(element))
			{
				if (element is TextBoxBase || element is PasswordBox || element is RangeBase || element is ComboBox)
					return true;
			}
			return false;
		}
	}
}
