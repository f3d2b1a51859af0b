/*
 * Lists what a data binding can set: value, label, surrounding texts, visibility or data list.
 */
using Newtonsoft.Json;
using Newtonsoft.Json.Converters;

namespace DalnoFen.Types
{
	[JsonConverter(typeof(StringEnumConverter))]
	public enum DataBindingTargetEnum
	{
		Value,
		Label,
		BeforeText,
		AfterText,
		Visibility,
		DataList
	}
}
