// Stand-in for Xceed.Wpf.Toolkit (ColorPicker), written from the project's own XAML (003 ColorSchemes).
using System.Linq;
using System.Reflection;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Media;
using System.Windows.Shapes;

namespace Xceed.Wpf.Toolkit
{
	/// <summary>A drop-down list of the named colours; the chosen one is SelectedColor.</summary>
	public class ColorPicker : ComboBox
	{
		public static readonly DependencyProperty SelectedColorProperty =
			DependencyProperty.Register("SelectedColor", typeof(Color?), typeof(ColorPicker),
				new FrameworkPropertyMetadata(null, FrameworkPropertyMetadataOptions.BindsTwoWayByDefault, OnSelectedColorChanged));

		public static readonly RoutedEvent SelectedColorChangedEvent =
			EventManager.RegisterRoutedEvent("SelectedColorChanged", RoutingStrategy.Bubble, typeof(RoutedPropertyChangedEventHandler<Color?>), typeof(ColorPicker));

		/// <summary>
		/// This stub derives from ComboBox and lists every public static Colors property. It has no
		/// AvailableColors, StandardColors or RecentColors lists and no advanced colour canvas,
		/// unlike the toolkit's ColorPicker.
		/// </summary>
		public ColorPicker()
		{
			foreach (var property in typeof(Colors).GetProperties(BindingFlags.Public | BindingFlags.Static))
			{
				var color = (Color)property.GetValue(null);
				var swatch = new StackPanel { Orientation = Orientation.Horizontal };
				swatch.Children.Add(new Rectangle { Width = 14, Height = 14, Margin = new Thickness(0, 0, 6, 0), Fill = new SolidColorBrush(color), Stroke = Brushes.Gray });
				swatch.Children.Add(new TextBlock { Text = property.Name });
				Items.Add(new ComboBoxItem { Content = swatch, Tag = color });
			}
		}

		public Color? SelectedColor
		{
			get { return (Color?)GetValue(SelectedColorProperty); }
			set { SetValue(SelectedColorProperty, value); }
		}

		public event RoutedPropertyChangedEventHandler<Color?> SelectedColorChanged
		{
			add { AddHandler(SelectedColorChangedEvent, value); }
			remove { RemoveHandler(SelectedColorChangedEvent, value); }
		}

		protected override void OnSelectionChanged(SelectionChangedEventArgs e)
		{
			base.OnSelectionChanged(e);
			if (SelectedItem is ComboBoxItem item)
				SetCurrentValue(SelectedColorProperty, (Color)item.Tag);
		}

		private static void OnSelectedColorChanged(DependencyObject d, DependencyPropertyChangedEventArgs e)
		{
			var picker = (ColorPicker)d;
			var color = (Color?)e.NewValue;
			var match = picker.Items.OfType<ComboBoxItem>().FirstOrDefault(i => color.HasValue && (Color)i.Tag == color.Value);
			if (!ReferenceEquals(picker.SelectedItem, match))
				picker.SetCurrentValue(SelectedItemProperty, match);
			picker.RaiseEvent(new RoutedPropertyChangedEventArgs<Color?>((Color?)e.OldValue, color, SelectedColorChangedEvent));
		}
	}
}
