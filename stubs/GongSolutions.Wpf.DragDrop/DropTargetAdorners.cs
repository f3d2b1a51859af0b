// Stand-in for GongSolutions.Wpf.DragDrop (DropTargetAdorners, DropTargetInsertionAdorner), written from the project's own calls.
using System;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Documents;
using System.Windows.Media;
using GongSolutions.Wpf.DragDrop.Utilities;

namespace GongSolutions.Wpf.DragDrop
{
	/// <summary>The adorners a drop handler can ask for through IDropInfo.DropTargetAdorner.</summary>
	public static class DropTargetAdorners
	{
		/// <summary>A line at the insert position.</summary>
		public static Type Insert
		{
			get { return typeof(DropTargetInsertionAdorner); }
		}
	}

	/// <summary>Draws a line on the target list where the dragged data would be inserted.</summary>
	public class DropTargetInsertionAdorner : Adorner
	{
		private static readonly Pen LinePen = new Pen(Brushes.Gray, 2);

		public DropTargetInsertionAdorner(UIElement adornedElement, IDropInfo dropInfo) : base(adornedElement)
		{
			DropInfo = dropInfo;
			IsHitTestVisible = false;
		}

		public IDropInfo DropInfo { get; set; }

		protected override void OnRender(DrawingContext drawingContext)
		{
			var itemsControl = AdornedElement as ItemsControl;
			if (itemsControl == null || itemsControl.Items.Count == 0)
				return;
			var index = Math.Min(DropInfo.InsertIndex, itemsControl.Items.Count);
			var after = index == itemsControl.Items.Count;
			var container = itemsControl.ItemContainerGenerator.ContainerFromIndex(after ? index - 1 : index) as FrameworkElement;
			if (container == null || !container.IsVisible)
				return;
			var bounds = container.TransformToAncestor(itemsControl).TransformBounds(new Rect(container.RenderSize));
			if (itemsControl.IsHorizontal(container))
			{
				var x = after ? bounds.Right : bounds.Left;
				drawingContext.DrawLine(LinePen, new Point(x, bounds.Top), new Point(x, bounds.Bottom));
			}
			else
			{
				var y = after ? bounds.Bottom : bounds.Top;
				drawingContext.DrawLine(LinePen, new Point(bounds.Left, y), new Point(bounds.Right, y));
			}
		}
	}
}
