// Stand-in for Xceed.Wpf.Toolkit (MaskedTextBox), written from the project's own calls (003 preview code).
using System.ComponentModel;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;

namespace Xceed.Wpf.Toolkit
{
	/// <summary>
	/// A text box whose text follows Mask (the mask language of MaskedTextProvider): typed
	/// characters go into the free positions, literals stay, others are refused.
	/// </summary>
	public class MaskedTextBox : TextBox
	{
		public static readonly DependencyProperty MaskProperty =
			DependencyProperty.Register("Mask", typeof(string), typeof(MaskedTextBox),
				new FrameworkPropertyMetadata(string.Empty, (d, e) => ((MaskedTextBox)d).ApplyMask()));

		private bool _updating;

		/// <summary>
		/// Mask is the only mask setting in this stub. The toolkit's MaskedTextBox also has options
		/// such as PromptChar, which are absent here.
		/// </summary>
		public string Mask
		{
			get { return (string)GetValue(MaskProperty); }
			set { SetValue(MaskProperty, value); }
		}

		protected override void OnTextChanged(TextChangedEventArgs e)
		{
			base.OnTextChanged(e);
			ApplyMask();
		}

		protected override void OnPreviewTextInput(TextCompositionEventArgs e)
		{
			var provider = CreateProvider();
			if (provider == null || IsReadOnly)
			{
				base.OnPreviewTextInput(e);
				return;
			}
			e.Handled = true;
			var position = SelectionStart;
			if (SelectionLength > 0)
				provider.RemoveAt(position, position + SelectionLength - 1);
			if (provider.Replace(e.Text, position, out int end, out _))
				ShowText(provider.ToDisplayString(), end + 1);
		}

		protected override void OnPreviewKeyDown(KeyEventArgs e)
		{
			var provider = CreateProvider();
			if (provider == null || IsReadOnly || (e.Key != Key.Back && e.Key != Key.Delete))
			{
				base.OnPreviewKeyDown(e);
				return;
			}
			e.Handled = true;
			var start = SelectionStart;
			var last = start + SelectionLength - 1;
			if (SelectionLength == 0)
			{
				if (e.Key == Key.Back)
					start--;
				last = start;
			}
			if (start < 0 || start >= provider.Length)
				return;
			provider.RemoveAt(start, last);
			ShowText(provider.ToDisplayString(), start);
		}

		/// <summary>A provider holding the current text, or null while no valid mask is set.</summary>
		private MaskedTextProvider CreateProvider()
		{
			if (string.IsNullOrEmpty(Mask))
				return null;
			MaskedTextProvider provider;
			try
			{
				provider = new MaskedTextProvider(Mask);
			}
			catch (System.ArgumentException)
			{
				return null;
			}
			provider.Set(Text ?? string.Empty);
			return provider;
		}

		private void ApplyMask()
		{
			if (_updating)
				return;
			var provider = CreateProvider();
			if (provider == null)
				return;
			var display = provider.ToDisplayString();
			if (display != Text && provider.VerifyString(Text ?? string.Empty))
				ShowText(display, CaretIndex);
		}

		private void ShowText(string text, int caret)
		{
			_updating = true;
			SetCurrentValue(TextProperty, text);
			CaretIndex = System.Math.Min(System.Math.Max(caret, 0), text.Length);
			_updating = false;
		}
	}
}
