// Stand-in for Xceed.Wpf.Toolkit (Primitives.UpDownBase), written from the project's own calls (003 preview code).
using System.Globalization;
using System.Windows;
using System.Windows.Controls;

namespace Xceed.Wpf.Toolkit.Primitives
{
	/// <summary>
	/// A text box for a typed Value: the text shows the value, and text typed by the user is read
	/// back into the value when the box loses focus.
	/// </summary>
	public abstract class UpDownBase<T> : WatermarkTextBox
	{
		public static readonly DependencyProperty ValueProperty =
			DependencyProperty.Register("Value", typeof(T), typeof(UpDownBase<T>),
				new FrameworkPropertyMetadata(default(T), FrameworkPropertyMetadataOptions.BindsTwoWayByDefault, (d, e) => ((UpDownBase<T>)d).SyncTextWithValue()));

		private CultureInfo _cultureInfo = CultureInfo.CurrentCulture;
		private bool _syncing;

		public T Value
		{
			get { return (T)GetValue(ValueProperty); }
			set { SetValue(ValueProperty, value); }
		}

		public CultureInfo CultureInfo
		{
			get { return _cultureInfo; }
			set
			{
				_cultureInfo = value ?? CultureInfo.CurrentCulture;
				SyncTextWithValue();
			}
		}

		protected abstract string ConvertValueToText();

		/// <summary>Reads text into a value; false when the text is not a valid value.</summary>
		protected abstract bool TryConvertTextToValue(string text, out T value);

		protected void SyncTextWithValue()
		{
			_syncing = true;
			SetCurrentValue(TextProperty, ConvertValueToText());
			_syncing = false;
		}

		protected override void OnLostFocus(RoutedEventArgs e)
		{
			base.OnLostFocus(e);
			if (_syncing || IsReadOnly)
				return;
			if (TryConvertTextToValue(Text, out T value))
				SetCurrentValue(ValueProperty, value);
			SyncTextWithValue();
		}
	}
}
