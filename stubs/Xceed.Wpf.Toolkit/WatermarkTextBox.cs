// Stand-in for Xceed.Wpf.Toolkit (WatermarkTextBox), written from the project's own calls and XAML.
using System.Windows;
using System.Windows.Controls;
using System.Windows.Documents;
using System.Windows.Input;
using System.Windows.Media;

namespace Xceed.Wpf.Toolkit
{
	/// <summary>A text box that shows Watermark while it is empty and not focused.</summary>
	public class WatermarkTextBox : TextBox
	{
		public static readonly DependencyProperty WatermarkProperty =
			DependencyProperty.Register("Watermark", typeof(object), typeof(WatermarkTextBox),
				new FrameworkPropertyMetadata(null, (d, e) => ((WatermarkTextBox)d).UpdateWatermark()));

		private WatermarkAdorner _adorner;

		public WatermarkTextBox()
		{
			Loaded += (s, e) => UpdateWatermark();
			Unloaded += (s, e) => RemoveWatermark();
			IsVisibleChanged += (s, e) => UpdateWatermark();
		}

		/// <summary>
		/// This stub has no WatermarkTemplate or KeepWatermarkOnGotFocus, unlike the toolkit's
		/// WatermarkTextBox. The watermark is drawn through a plain ContentPresenter and is always
		/// hidden while the box has keyboard focus.
		/// </summary>
		public object Watermark
		{
			get { return GetValue(WatermarkProperty); }
			set { SetValue(WatermarkProperty, value); }
		}

		protected override void OnTextChanged(TextChangedEventArgs e)
		{
			base.OnTextChanged(e);
			UpdateWatermark();
		}

		protected override void OnGotKeyboardFocus(KeyboardFocusChangedEventArgs e)
		{
			base.OnGotKeyboardFocus(e);
			UpdateWatermark();
		}

		protected override void OnLostKeyboardFocus(KeyboardFocusChangedEventArgs e)
		{
			base.OnLostKeyboardFocus(e);
			UpdateWatermark();
		}

		private void UpdateWatermark()
		{
			var show = IsLoaded && IsVisible && Watermark != null && string.IsNullOrEmpty(Text) && !IsKeyboardFocusWithin;
			if (!show)
			{
				RemoveWatermark();
				return;
			}
			if (_adorner == null)
			{
				var layer = AdornerLayer.GetAdornerLayer(this);
				if (layer == null)
					return;
				_adorner = new WatermarkAdorner(this);
				layer.Add(_adorner);
			}
			_adorner.Show(Watermark);
		}

		private void RemoveWatermark()
		{
			if (_adorner == null)
				return;
			AdornerLayer.GetAdornerLayer(this)?.Remove(_adorner);
			_adorner = null;
		}

		/// <summary>Draws the watermark over the empty text area of its text box.</summary>
		private sealed class WatermarkAdorner : Adorner
		{
			private readonly ContentPresenter _presenter = new ContentPresenter();

			public WatermarkAdorner(TextBox box) : base(box)
			{
				IsHitTestVisible = false;
				_presenter.Opacity = 0.5;
				_presenter.VerticalAlignment = VerticalAlignment.Center;
				_presenter.HorizontalAlignment = HorizontalAlignment.Left;
				_presenter.Margin = new Thickness(box.Padding.Left + box.BorderThickness.Left + 3, 0, 0, 0);
				TextElement.SetFontFamily(_presenter, box.FontFamily);
				TextElement.SetFontSize(_presenter, box.FontSize);
				TextElement.SetForeground(_presenter, box.Foreground);
				AddVisualChild(_presenter);
			}

			public void Show(object watermark)
			{
				_presenter.Content = watermark;
			}

			protected override int VisualChildrenCount
			{
				get { return 1; }
			}

			protected override Visual GetVisualChild(int index)
			{
				return _presenter;
			}

			protected override Size MeasureOverride(Size constraint)
			{
				_presenter.Measure(AdornedElement.RenderSize);
				return AdornedElement.RenderSize;
			}

			protected override Size ArrangeOverride(Size finalSize)
			{
				_presenter.Arrange(new Rect(finalSize));
				return finalSize;
			}
		}
	}
}
