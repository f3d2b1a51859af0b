// Stand-in for GongSolutions.Wpf.DragDrop (DropTargetAdorners.Insert), written from the project's own
// calls: 003's drop handlers ask for an insertion line through IDropInfo.DropTargetAdorner.
using System;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Documents;
using System.Windows.Media;

namespace GongSolutions.Wpf.DragDrop
{
	/// <summary>The marks a drop handler can ask for on its target.</summary>
	public static class DropTargetAdorners
	{
		/// <summary>A line where the data would be inserted.</summary>
		public static Type Insert
		{
			get { return typeof(InsertLine); }
		}
	}

	/// <summary>Draws a gray line on the target list between the items where the data would go.</summary>
	internal sealed class InsertLine : Adorner
	{
		private static readonly Pen Stroke = new Pen(Brushes.Gray, 2);

		public InsertLine(UIElement list, DropPoint at) : base(list)
		{
			At = at;
			IsHitTestVisible = false;
		}

		public DropPoint At { get; set; }

		protected override void OnRender(DrawingContext drawingContext)
		{
			var list = AdornedElement as ItemsControl;
			var count = list == null ? 0 : list.Items.Count;
			if (count == 0)
				return;
			var index = Math.Min(At.InsertIndex, count);
			var atEnd = index == count;
			var next = list.ItemContainerGenerator.ContainerFromIndex(atEnd ? count - 1 : index) as FrameworkElement;
			if (next == null || !next.IsVisible)
				return;
			var box = next.TransformToAncestor(list).TransformBounds(new Rect(next.RenderSize));
			if (ListGeometry.RunsAcross(next))
			{
				var x = atEnd ? box.Right : box.Left;
				drawingContext.DrawLine(Stroke, new Point(x, box.Top), new Point(x, box.Bottom));
			}
			else
			{
				var y = atEnd ? box.Bottom : box.Top;
				drawingContext.DrawLine(Stroke, new Point(box.Left, y), new Point(box.Right, y));
			}
		}
	}
}
