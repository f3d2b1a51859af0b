/*
 * Lists mapping kinds, written by name. DefaultValue names Result, which is also the zero value.
 */
using System.ComponentModel;
using Newtonsoft.Json;
using Newtonsoft.Json.Converters;

namespace DalnoFen.Types
{
	[DefaultValue(Result)]
	[JsonConverter(typeof(StringEnumConverter))]
	public enum MappingTypes
	{
		Result,
		Task,
		DataList,
		WorkflowAndCaseExport
	}
}
