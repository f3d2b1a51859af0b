/*
 * Says how something was created. DefaultValue names Manually, which is also the zero value.
 */
using System.ComponentModel;
using Newtonsoft.Json;
using Newtonsoft.Json.Converters;

namespace DalnoFen.Types
{
	[DefaultValue(Manually)]
	[JsonConverter(typeof(StringEnumConverter))]
	public enum CreationTypes
	{
		Manually,
		StandardTemplate
	}
}
