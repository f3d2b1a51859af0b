/*
 * A logical link, AND or OR, written to JSON as that name.
 */
using Newtonsoft.Json;
using Newtonsoft.Json.Converters;

namespace DalnoFen.Types
{
	[JsonConverter(typeof(StringEnumConverter))]
	public enum LinkTypeEnum
	{
		AND,
		OR

	}
}
