// Stand-in for GongSolutions.Wpf.DragDrop (Utilities.ItemsControlExtensions), written from the project's own calls.
using System;
using System.Collections;
using System.ComponentModel;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Controls.Primitives;
using System.Windows.Media;

namespace GongSolutions.Wpf.DragDrop.Utilities
{
	/// <summary>Finds items, containers and insert positions in an ItemsControl.</summary>
	public static class ItemsControlExtensions
	{
		/// <summary>The item container of itemsControl that holds element, or null.</summary>
		public static FrameworkElement GetItemContainer(this ItemsControl itemsControl, DependencyObject element)
		{
			while (element != null && !(element is Visual))
				element = LogicalTreeHelper.GetParent(element);
			if (element == null)
				return null;
			return ItemsControl.ContainerFromElement(itemsControl, element) as FrameworkElement;
		}

		/// <summary>Whether the items are laid out from left to right.</summary>
		public static bool IsHorizontal(this ItemsControl itemsControl, FrameworkElement container)
		{
			var panel = container == null ? null : VisualTreeHelper.GetParent(container);
			if (panel is StackPanel stack)
				return stack.Orientation == Orientation.Horizontal;
			if (panel is VirtualizingStackPanel virtualizing)
				return virtualizing.Orientation == Orientation.Horizontal;
			if (panel is WrapPanel wrap)
				return wrap.Orientation == Orientation.Horizontal;
			return false;
		}

		/// <summary>
		/// The index before which a drop at the mouse goes: the item under the mouse, or the one
		/// after it when the mouse is on its second half; the end when no item is under the mouse.
		/// </summary>
		public static int GetInsertIndex(this ItemsControl itemsControl, DependencyObject hit, Func<IInputElement, Point> getPosition)
		{
			var container = itemsControl.GetItemContainer(hit);
			if (container == null)
				return itemsControl.Items.Count;
			var index = itemsControl.ItemContainerGenerator.IndexFromContainer(container);
			var position = getPosition(container);
			var secondHalf = itemsControl.IsHorizontal(container)
				? position.X > container.ActualWidth / 2
				: position.Y > container.ActualHeight / 2;
			return secondHalf ? index + 1 : index;
		}

		/// <summary>The index in the source collection of the item now shown at index.</summary>
		public static int GetUnfilteredIndex(this ItemsControl itemsControl, int index)
		{
			var source = itemsControl.ItemsSource.TryGetList();
			if (source == null)
				return index;
			if (index >= 0 && index < itemsControl.Items.Count)
			{
				var sourceIndex = source.IndexOf(itemsControl.Items[index]);
				if (sourceIndex >= 0)
					return sourceIndex;
			}
			return source.Count;
		}

		/// <summary>The collection as a list, looking through a collection view to its source.</summary>
		public static IList TryGetList(this IEnumerable enumerable)
		{
			if (enumerable is ICollectionView view)
				return view.SourceCollection as IList;
			return enumerable as IList;
		}

		/// <summary>Whether a drag should not start from this element (inputs and scroll bars).</summary>
		public static bool IsInputElementBelow(this UIElement source, DependencyObject element)
		{
			while (element != null && !ReferenceEquals(element, source))
			{
				if (element is TextBoxBase || element is PasswordBox || element is RangeBase || element is ComboBox)
					return true;
				element = element is Visual ? VisualTreeHelper.GetParent(element) : LogicalTreeHelper.GetParent(element);
			}
			return false;
		}
	}
}
