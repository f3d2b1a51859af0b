// Stand-in for GongSolutions.Wpf.DragDrop (the DragDrop attached properties and DefaultDropHandler),
// written from the project's own calls: 003's list views set dd:DragDrop.IsDragSource, IsDropTarget,
// DragHandler and DropHandler, and 003's drop handlers fall back on DragDrop.DefaultDropHandler.
using System;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Documents;
using System.Windows.Input;

namespace GongSolutions.Wpf.DragDrop
{
	/// <summary>
	/// Makes an element (mostly a list) a drag source or a drop target over WPF drag and drop. The
	/// element's DragHandler / DropHandler decides, or the plain handlers here when none is set.
	/// </summary>
	public static class DragDrop
	{
		public static readonly DependencyProperty IsDragSourceProperty = DependencyProperty.RegisterAttached(
			"IsDragSource", typeof(bool), typeof(DragDrop), new UIPropertyMetadata(false, (d, e) => ListenAsSource((UIElement)d, (bool)e.NewValue)));

		public static readonly DependencyProperty IsDropTargetProperty = DependencyProperty.RegisterAttached(
			"IsDropTarget", typeof(bool), typeof(DragDrop), new UIPropertyMetadata(false, (d, e) => ListenAsTarget((UIElement)d, (bool)e.NewValue)));

		public static readonly DependencyProperty DragHandlerProperty = DependencyProperty.RegisterAttached(
			"DragHandler", typeof(IDragSource), typeof(DragDrop), new UIPropertyMetadata(null));

		public static readonly DependencyProperty DropHandlerProperty = DependencyProperty.RegisterAttached(
			"DropHandler", typeof(IDropTarget), typeof(DragDrop), new UIPropertyMetadata(null));

		/// <summary>Moves or copies the dragged items into the target list at the insert position.</summary>
		public static IDropTarget DefaultDropHandler { get; } = new ListDropHandler();

		/// <summary>The name under which the dragged data travels in the WPF data object.</summary>
		internal const string DataName = "InProcessDraggedData";

		private static readonly IDragSource PlainSource = new AnyItemSource();
		private static DragStart _pressed;      // pressed on a source, not yet moved far enough
		private static Point _pressedAt;
		private static DragStart _running;      // the drag under way in this application
		private static InsertLine _line;

		public static bool GetIsDragSource(UIElement target) { return (bool)target.GetValue(IsDragSourceProperty); }

		public static void SetIsDragSource(UIElement target, bool value) { target.SetValue(IsDragSourceProperty, value); }

		public static bool GetIsDropTarget(UIElement target) { return (bool)target.GetValue(IsDropTargetProperty); }

		public static void SetIsDropTarget(UIElement target, bool value) { target.SetValue(IsDropTargetProperty, value); }

		public static IDragSource GetDragHandler(UIElement target) { return (IDragSource)target.GetValue(DragHandlerProperty); }

		public static void SetDragHandler(UIElement target, IDragSource value) { target.SetValue(DragHandlerProperty, value); }

		public static IDropTarget GetDropHandler(UIElement target) { return (IDropTarget)target.GetValue(DropHandlerProperty); }

		public static void SetDropHandler(UIElement target, IDropTarget value) { target.SetValue(DropHandlerProperty, value); }

		private static IDragSource SourceHandlerOf(UIElement element) { return GetDragHandler(element) ?? PlainSource; }

		private static IDropTarget TargetHandlerOf(object element) { return GetDropHandler((UIElement)element) ?? DefaultDropHandler; }

		private static void ListenAsSource(UIElement element, bool on)
		{
			element.PreviewMouseLeftButtonDown -= Pressed;
			element.PreviewMouseLeftButtonUp -= Released;
			element.PreviewMouseMove -= Moved;
			if (!on)
				return;
			element.PreviewMouseLeftButtonDown += Pressed;
			element.PreviewMouseLeftButtonUp += Released;
			element.PreviewMouseMove += Moved;
		}

		private static void ListenAsTarget(UIElement element, bool on)
		{
			element.DragEnter -= Entered;
			element.DragOver -= Over;
			element.DragLeave -= Left;
			element.Drop -= Dropped;
			element.AllowDrop = on;
			if (!on)
				return;
			element.DragEnter += Entered;
			element.DragOver += Over;
			element.DragLeave += Left;
			element.Drop += Dropped;
		}

		private static void Pressed(object sender, MouseButtonEventArgs e)
		{
			// Preview events reach the outer source first, so an inner source pressed later wins.
			var source = (UIElement)sender;
			var hit = e.OriginalSource as DependencyObject;
			_pressed = null;
			if (e.ClickCount != 1 || ListGeometry.InInputOf(source, hit))
				return;
			if (sender is ItemsControl list)
			{
				var container = ListGeometry.ContainerOf(list, hit);
				if (container == null)
					return;
				_pressed = new DragStart(source, list.ItemContainerGenerator.ItemFromContainer(container),
					list.ItemContainerGenerator.IndexFromContainer(container), list.ItemsSource ?? list.Items);
			}
			else
			{
				_pressed = new DragStart(source, (source as FrameworkElement)?.DataContext, -1, null);
			}
			_pressedAt = e.GetPosition(source);
		}

		private static void Released(object sender, MouseButtonEventArgs e)
		{
			_pressed = null;
		}

		private static void Moved(object sender, MouseEventArgs e)
		{
			var drag = _pressed;
			if (drag == null || !ReferenceEquals(drag.VisualSource, sender) || e.LeftButton != MouseButtonState.Pressed)
				return;
			var offset = e.GetPosition(drag.VisualSource) - _pressedAt;
			if (Math.Abs(offset.X) < SystemParameters.MinimumHorizontalDragDistance
				&& Math.Abs(offset.Y) < SystemParameters.MinimumVerticalDragDistance)
				return;
			_pressed = null;

			var handler = SourceHandlerOf(drag.VisualSource);
			try
			{
				if (!handler.CanStartDrag(drag))
					return;
				drag.Effects = drag.Data == null ? DragDropEffects.None : DragDropEffects.Copy | DragDropEffects.Move;
				handler.StartDrag(drag);
				if (drag.Data == null || drag.Effects == DragDropEffects.None)
					return;
				_running = drag;
				var outcome = System.Windows.DragDrop.DoDragDrop(drag.VisualSource, new DataObject(DataName, drag.Data), drag.Effects);
				if (outcome == DragDropEffects.None)
					handler.DragCancelled();
				handler.DragDropOperationFinished(outcome, drag);
			}
			catch (Exception ex) when (handler.TryCatchOccurredException(ex))
			{
			}
			finally
			{
				_running = null;
				HideLine();
			}
		}

		private static void Entered(object sender, DragEventArgs e)
		{
			var point = new DropPoint(sender, e, _running);
			TargetHandlerOf(sender).DragEnter(point);
			Answer(sender, e, point);
		}

		private static void Over(object sender, DragEventArgs e)
		{
			Answer(sender, e, new DropPoint(sender, e, _running));
		}

		/// <summary>Asks the drop handler what it would do here and shows that.</summary>
		private static void Answer(object sender, DragEventArgs e, DropPoint point)
		{
			TargetHandlerOf(sender).DragOver(point);
			e.Effects = point.Effects;
			e.Handled = true;
			ShowLine((UIElement)sender, point);
		}

		private static void Left(object sender, DragEventArgs e)
		{
			HideLine();
			TargetHandlerOf(sender).DragLeave(new DropPoint(sender, e, _running));
			e.Handled = true;
		}

		private static void Dropped(object sender, DragEventArgs e)
		{
			HideLine();
			var point = new DropPoint(sender, e, _running);
			var handler = TargetHandlerOf(sender);
			handler.DragOver(point);
			handler.Drop(point);
			if (_running != null)
				SourceHandlerOf(_running.VisualSource).Dropped(point);
			e.Effects = point.Effects;
			e.Handled = true;
		}

		private static void ShowLine(UIElement target, DropPoint point)
		{
			// Only Insert is drawn in this stub; any other adorner, such as the library's
			// DropTargetAdorners.Highlight, shows nothing here.
			if (point.DropTargetAdorner != DropTargetAdorners.Insert)
			{
				HideLine();
				return;
			}
			if (_line != null && ReferenceEquals(_line.AdornedElement, target))
			{
				_line.At = point;
				_line.InvalidateVisual();
				return;
			}
			HideLine();
			var layer = AdornerLayer.GetAdornerLayer(target);
			if (layer == null)
				return;
			_line = new InsertLine(target, point);
			layer.Add(_line);
		}

		private static void HideLine()
		{
			if (_line == null)
				return;
			AdornerLayer.GetAdornerLayer(_line.AdornedElement)?.Remove(_line);
			_line = null;
		}

		/// <summary>The drag handler of a source that sets none: drags the item pressed, as it is.</summary>
		private sealed class AnyItemSource : IDragSource
		{
			/// <summary>
			/// This body is empty in this stub, so Data stays the single item that was pressed. The
			/// library's default drag handler instead sets Data to the selected items, as a list
			/// when more than one is selected.
			/// </summary>
			public void StartDrag(IDragInfo dragInfo)
			{
			}

			public bool CanStartDrag(IDragInfo dragInfo)
			{
				return true;
			}

			public void Dropped(IDropInfo dropInfo)
			{
			}

			public void DragDropOperationFinished(DragDropEffects operationResult, IDragInfo dragInfo)
			{
			}

			public void DragCancelled()
			{
			}

			public bool TryCatchOccurredException(Exception exception)
			{
				return false;
			}
		}
	}
}
