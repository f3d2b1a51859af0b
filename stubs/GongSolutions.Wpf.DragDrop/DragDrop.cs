// Stand-in for GongSolutions.Wpf.DragDrop (DragDrop attached properties), written from the project's own calls.
using System;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Documents;
using System.Windows.Input;
using GongSolutions.Wpf.DragDrop.Utilities;

namespace GongSolutions.Wpf.DragDrop
{
	/// <summary>
	/// Attached properties that make an element (usually an ItemsControl) a drag source or a drop
	/// target. They hook the WPF mouse and drag events and call the DragHandler / DropHandler, or
	/// the default handlers, with an IDragInfo / IDropInfo.
	/// </summary>
	public static class DragDrop
	{
		public static readonly DependencyProperty IsDragSourceProperty =
			DependencyProperty.RegisterAttached("IsDragSource", typeof(bool), typeof(DragDrop), new UIPropertyMetadata(false, OnIsDragSourceChanged));

		public static readonly DependencyProperty IsDropTargetProperty =
			DependencyProperty.RegisterAttached("IsDropTarget", typeof(bool), typeof(DragDrop), new UIPropertyMetadata(false, OnIsDropTargetChanged));

		public static readonly DependencyProperty DragHandlerProperty =
			DependencyProperty.RegisterAttached("DragHandler", typeof(IDragSource), typeof(DragDrop), new UIPropertyMetadata(null));

		public static readonly DependencyProperty DropHandlerProperty =
			DependencyProperty.RegisterAttached("DropHandler", typeof(IDropTarget), typeof(DragDrop), new UIPropertyMetadata(null));

		/// <summary>The data format under which the dragged data travels.</summary>
		public static readonly DataFormat DataFormat = DataFormats.GetDataFormat("GongSolutions.Wpf.DragDrop");

		private static readonly IDragSource DefaultDragSource = new DefaultDragHandler();
		private static DragInfo _pendingDrag;
		private static Point _dragStart;
		private static IDragInfo _currentDrag;
		private static DropTargetInsertionAdorner _adorner;

		public static IDropTarget DefaultDropHandler { get; } = new global::GongSolutions.Wpf.DragDrop.DefaultDropHandler();

		public static bool GetIsDragSource(UIElement target) { return (bool)target.GetValue(IsDragSourceProperty); }

		public static void SetIsDragSource(UIElement target, bool value) { target.SetValue(IsDragSourceProperty, value); }

		public static bool GetIsDropTarget(UIElement target) { return (bool)target.GetValue(IsDropTargetProperty); }

		public static void SetIsDropTarget(UIElement target, bool value) { target.SetValue(IsDropTargetProperty, value); }

		public static IDragSource GetDragHandler(UIElement target) { return (IDragSource)target.GetValue(DragHandlerProperty); }

		public static void SetDragHandler(UIElement target, IDragSource value) { target.SetValue(DragHandlerProperty, value); }

		public static IDropTarget GetDropHandler(UIElement target) { return (IDropTarget)target.GetValue(DropHandlerProperty); }

		public static void SetDropHandler(UIElement target, IDropTarget value) { target.SetValue(DropHandlerProperty, value); }

		private static void OnIsDragSourceChanged(DependencyObject d, DependencyPropertyChangedEventArgs e)
		{
			var element = (UIElement)d;
			element.PreviewMouseLeftButtonDown -= DragSource_PreviewMouseLeftButtonDown;
			element.PreviewMouseLeftButtonUp -= DragSource_PreviewMouseLeftButtonUp;
			element.PreviewMouseMove -= DragSource_PreviewMouseMove;
			if ((bool)e.NewValue)
			{
				element.PreviewMouseLeftButtonDown += DragSource_PreviewMouseLeftButtonDown;
				element.PreviewMouseLeftButtonUp += DragSource_PreviewMouseLeftButtonUp;
				element.PreviewMouseMove += DragSource_PreviewMouseMove;
			}
		}

		private static void OnIsDropTargetChanged(DependencyObject d, DependencyPropertyChangedEventArgs e)
		{
			var element = (UIElement)d;
			element.DragEnter -= DropTarget_DragEnter;
			element.DragOver -= DropTarget_DragOver;
			element.DragLeave -= DropTarget_DragLeave;
			element.Drop -= DropTarget_Drop;
			element.AllowDrop = (bool)e.NewValue;
			if ((bool)e.NewValue)
			{
				element.DragEnter += DropTarget_DragEnter;
				element.DragOver += DropTarget_DragOver;
				element.DragLeave += DropTarget_DragLeave;
				element.Drop += DropTarget_Drop;
			}
		}

		private static void DragSource_PreviewMouseLeftButtonDown(object sender, MouseButtonEventArgs e)
		{
			// Tunnelling reaches outer sources first, so a nested source replaces the pending drag.
			var source = (UIElement)sender;
			var hit = e.OriginalSource as DependencyObject;
			if (e.ClickCount != 1 || source.IsInputElementBelow(hit))
			{
				_pendingDrag = null;
				return;
			}
			if (sender is ItemsControl itemsControl)
			{
				var container = itemsControl.GetItemContainer(hit);
				if (container == null)
				{
					_pendingDrag = null;
					return;
				}
				_pendingDrag = new DragInfo(source, itemsControl.ItemContainerGenerator.ItemFromContainer(container),
					itemsControl.ItemContainerGenerator.IndexFromContainer(container), itemsControl.ItemsSource ?? itemsControl.Items);
			}
			else
			{
				_pendingDrag = new DragInfo(source, (source as FrameworkElement)?.DataContext, -1, null);
			}
			_dragStart = e.GetPosition(source);
		}

		private static void DragSource_PreviewMouseLeftButtonUp(object sender, MouseButtonEventArgs e)
		{
			_pendingDrag = null;
		}

		private static void DragSource_PreviewMouseMove(object sender, MouseEventArgs e)
		{
			var dragInfo = _pendingDrag;
			if (dragInfo == null || !ReferenceEquals(dragInfo.VisualSource, sender) || e.LeftButton != MouseButtonState.Pressed)
				return;
			var position = e.GetPosition(dragInfo.VisualSource);
			if (Math.Abs(position.X - _dragStart.X) < SystemParameters.MinimumHorizontalDragDistance
				&& Math.Abs(position.Y - _dragStart.Y) < SystemParameters.MinimumVerticalDragDistance)
				return;
			_pendingDrag = null;

			var handler = GetDragHandler(dragInfo.VisualSource) ?? DefaultDragSource;
			try
			{
				if (!handler.CanStartDrag(dragInfo))
					return;
				dragInfo.Effects = dragInfo.Data != null ? DragDropEffects.Copy | DragDropEffects.Move : DragDropEffects.None;
				handler.StartDrag(dragInfo);
				if (dragInfo.Effects == DragDropEffects.None || dragInfo.Data == null)
					return;
				_currentDrag = dragInfo;
				var result = System.Windows.DragDrop.DoDragDrop(dragInfo.VisualSource, new DataObject(DataFormat.Name, dragInfo.Data), dragInfo.Effects);
				if (result == DragDropEffects.None)
					handler.DragCancelled();
				handler.DragDropOperationFinished(result, dragInfo);
			}
			catch (Exception ex)
			{
				if (!handler.TryCatchOccurredException(ex))
					throw;
			}
			finally
			{
				_currentDrag = null;
				RemoveAdorner();
			}
		}

		private static IDropTarget DropHandlerOf(object sender)
		{
			return GetDropHandler((UIElement)sender) ?? DefaultDropHandler;
		}

		private static void DropTarget_DragEnter(object sender, DragEventArgs e)
		{
			var dropInfo = new DropInfo(sender, e, _currentDrag);
			DropHandlerOf(sender).DragEnter(dropInfo);
			DragOverCore(sender, e, dropInfo);
		}

		private static void DropTarget_DragOver(object sender, DragEventArgs e)
		{
			DragOverCore(sender, e, new DropInfo(sender, e, _currentDrag));
		}

		private static void DragOverCore(object sender, DragEventArgs e, DropInfo dropInfo)
		{
			DropHandlerOf(sender).DragOver(dropInfo);
			e.Effects = dropInfo.Effects;
			e.Handled = true;
			ShowAdorner((UIElement)sender, dropInfo);
		}

		private static void DropTarget_DragLeave(object sender, DragEventArgs e)
		{
			RemoveAdorner();
			DropHandlerOf(sender).DragLeave(new DropInfo(sender, e, _currentDrag));
			e.Handled = true;
		}

		private static void DropTarget_Drop(object sender, DragEventArgs e)
		{
			RemoveAdorner();
			var dropInfo = new DropInfo(sender, e, _currentDrag);
			var dropHandler = DropHandlerOf(sender);
			dropHandler.DragOver(dropInfo);
			dropHandler.Drop(dropInfo);
			if (_currentDrag != null)
				(GetDragHandler(_currentDrag.VisualSource) ?? DefaultDragSource).Dropped(dropInfo);
			e.Effects = dropInfo.Effects;
			e.Handled = true;
		}

		private static void ShowAdorner(UIElement target, DropInfo dropInfo)
		{
			if (dropInfo.DropTargetAdorner != typeof(DropTargetInsertionAdorner))
			{
				RemoveAdorner();
				return;
			}
			if (_adorner != null && ReferenceEquals(_adorner.AdornedElement, target))
			{
				_adorner.DropInfo = dropInfo;
				_adorner.InvalidateVisual();
				return;
			}
			RemoveAdorner();
			var layer = AdornerLayer.GetAdornerLayer(target);
			if (layer == null)
				return;
			_adorner = new DropTargetInsertionAdorner(target, dropInfo);
			layer.Add(_adorner);
		}

		private static void RemoveAdorner()
		{
			if (_adorner == null)
				return;
			AdornerLayer.GetAdornerLayer(_adorner.AdornedElement)?.Remove(_adorner);
			_adorner = null;
		}

		/// <summary>Drags the item under the mouse, allowing copy and move.</summary>
		private sealed class DefaultDragHandler : IDragSource
		{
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
