/*
 * Evaluates filter conditions against a set of input fields and reports how many of them hold.
 * TestExpression finds each condition's source field by name and passes the trimmed field text and
 * the trimmed condition value to Holds. Holds first computes one comparison result for the
 * ordering operators, then picks the test by the condition's operator.
 */
using System;
using System.Collections.Generic;
using System.Globalization;
using System.Linq;
using DalnoFen.Interfaces.BriteNex;
using DalnoFen.Interfaces.Results;
using DalnoFen.Types;

namespace PellaNia.SyncTool.CustomResources
{
	internal static class CustomResourceManager
	{
		/// <summary>
		/// Counts the filter expressions that hold for the result's input fields. An expression
		/// names an input field (Source) and compares the field's first value with its Value:
		/// as numbers when both parse as numbers, otherwise as text. A missing field has an empty
		/// value.
		/// </summary>
		public static int TestExpression(IList<ICondition> filterExpressions, IList<IInputControl> inputFields)
		{
			// Each condition is judged on its own, and the field lookup ignores case. A null
			// inputFields list or an unmatched Source leaves the content empty. Example: with two
			// conditions of which one holds, the result is 1.
			return filterExpressions.Count(expression =>
			{
				var field = inputFields?.FirstOrDefault(f => string.Equals(f.InputName, expression.Source, StringComparison.OrdinalIgnoreCase));
				var content = field?.Values?.FirstOrDefault()?.Content ?? string.Empty;
				return Holds(expression, content.Trim(), (expression.Value ?? string.Empty).Trim());
			});
		}

		private static bool Holds(ICondition expression, string content, string value)
		{
			var comparison = expression.CaseSensitive ? StringComparison.Ordinal : StringComparison.OrdinalIgnoreCase;
			// Commas become dots, so "3,5" reads as 3.5; against Value "10" both parse, compared
			// is -1, and LESS holds. Against "abc", the text comparison decides instead.
			int compared = double.TryParse(content.Replace(',', '.'), NumberStyles.Float, CultureInfo.InvariantCulture, out double contentNumber)
				&& double.TryParse(value.Replace(',', '.'), NumberStyles.Float, CultureInfo.InvariantCulture, out double valueNumber)
				? contentNumber.CompareTo(valueNumber)
				: string.Compare(content, value, comparison);
			// A Value that is not an integer leaves length at 0, so LENGTHGREATER then holds for
			// any non-empty content.
			int.TryParse(value, out int length);
			switch (expression.Operator)
			{
				case OperatorTypeEnum.EQUALS: return compared == 0;
				case OperatorTypeEnum.NOTEQUALS: return compared != 0;
				case OperatorTypeEnum.GREATER: return compared > 0;
				case OperatorTypeEnum.LESS: return compared < 0;
				case OperatorTypeEnum.GREATEROREQUAL: return compared >= 0;
				case OperatorTypeEnum.LESSOREQUAL: return compared <= 0;
				case OperatorTypeEnum.TRUE: return bool.TryParse(content, out bool isTrue) && isTrue;
				// Empty or non-boolean content counts as false, so a missing field satisfies FALSE
				// but never TRUE.
				case OperatorTypeEnum.FALSE: return !bool.TryParse(content, out bool isSet) || !isSet;
				case OperatorTypeEnum.CONTAINS: return content.IndexOf(value, comparison) >= 0;
				case OperatorTypeEnum.NOTCONTAINS: return content.IndexOf(value, comparison) < 0;
				case OperatorTypeEnum.STARTSWITH: return content.StartsWith(value, comparison);
				case OperatorTypeEnum.NOTSTARTSWITH: return !content.StartsWith(value, comparison);
				case OperatorTypeEnum.ENDSWITH: return content.EndsWith(value, comparison);
				case OperatorTypeEnum.NOTENDSWITH: return !content.EndsWith(value, comparison);
				// Value is used as the pattern as it stands; a pattern that does not parse makes
				// Regex.IsMatch throw ArgumentException out of TestExpression.
				case OperatorTypeEnum.REGEX: return System.Text.RegularExpressions.Regex.IsMatch(content, value, expression.CaseSensitive ? System.Text.RegularExpressions.RegexOptions.None : System.Text.RegularExpressions.RegexOptions.IgnoreCase);
				case OperatorTypeEnum.LENGTHEQUALS: return content.Length == length;
				case OperatorTypeEnum.LENGTHNOTEQUALS: return content.Length != length;
				case OperatorTypeEnum.LENGTHLESS: return content.Length < length;
				case OperatorTypeEnum.LENGTHGREATER: return content.Length > length;
				// Any other operator makes the condition fail.
				default: return false;
			}
		}
	}
}
