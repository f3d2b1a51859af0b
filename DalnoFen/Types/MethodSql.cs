/*
 * Lists three SQL methods, UserName, GetDate and NewId, written by name.
 */
using Newtonsoft.Json;
using Newtonsoft.Json.Converters;

namespace DalnoFen.Types
{
	[JsonConverter(typeof(StringEnumConverter))]
	public enum MethodSql
	{
		UserName,

		GetDate,

		NewId
	}
}
