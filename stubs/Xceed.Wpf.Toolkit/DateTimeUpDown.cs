// Stand-in for Xceed.Wpf.Toolkit (DateTimeUpDown), written from the project's own calls (003 preview code).
using System;
using System.Globalization;
using Xceed.Wpf.Toolkit.Primitives;

namespace Xceed.Wpf.Toolkit
{
	/// <summary>A box for a date and time, written with Format / FormatString in CultureInfo.</summary>
	public class DateTimeUpDown : UpDownBase<DateTime?>
	{
		/// <summary>
		/// Format and FormatString are plain properties here rather than dependency properties as
		/// in the toolkit, so neither can be the target of a binding.
		/// </summary>
		private DateTimeFormat _format = DateTimeFormat.FullDateTime;
		private string _formatString;

		public DateTimeFormat Format
		{
			get { return _format; }
			set
			{
				_format = value;
				SyncTextWithValue();
			}
		}

		public string FormatString
		{
			get { return _formatString; }
			set
			{
				_formatString = value;
				SyncTextWithValue();
			}
		}

		private string Pattern
		{
			get { return Format == DateTimeFormat.Custom && !string.IsNullOrEmpty(FormatString) ? FormatString : "F"; }
		}

		protected override string ConvertValueToText()
		{
			return Value.HasValue ? Value.Value.ToString(Pattern, CultureInfo) : string.Empty;
		}

		protected override bool TryConvertTextToValue(string text, out DateTime? value)
		{
			value = null;
			if (string.IsNullOrWhiteSpace(text))
				return true;
			if (DateTime.TryParseExact(text, Pattern, CultureInfo, DateTimeStyles.None, out DateTime exact)
				|| DateTime.TryParse(text, CultureInfo, DateTimeStyles.None, out exact))
			{
				value = exact;
				return true;
			}
			return false;
		}
	}
}
