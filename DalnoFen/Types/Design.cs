/*
 * Lists display designs. DefaultValue names Standard, while default(Design) is Profi, value 0.
 */
using System.ComponentModel;
using Newtonsoft.Json;
using Newtonsoft.Json.Converters;

namespace DalnoFen.Types
{
	[DefaultValue(Standard)]
	[JsonConverter(typeof(StringEnumConverter))]
	public enum Design
	{
		Profi,
		Standard,
		Grouped,
		None
	}
}
