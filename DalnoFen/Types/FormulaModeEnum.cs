/*
 * Selects whether a formula works on numbers, strings or date-times.
 */
using Newtonsoft.Json;
using Newtonsoft.Json.Converters;

namespace DalnoFen.Types
{
	[JsonConverter(typeof(StringEnumConverter))]
	public enum FormulaModeEnum
	{
		Numbers,
		String,
		DateTime
	}
}
