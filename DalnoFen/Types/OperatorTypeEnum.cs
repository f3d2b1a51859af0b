/*
 * Lists condition operators: equality and ordering, text matching, regex, length checks, TRUE,
 * FALSE and VISIBLE. All are serialized by name.
 */
using Newtonsoft.Json;
using Newtonsoft.Json.Converters;

namespace DalnoFen.Types
{
	[JsonConverter(typeof(StringEnumConverter))]
	public enum OperatorTypeEnum
	{
		EQUALS,
		NOTEQUALS,
		GREATER,
		LESS,
		GREATEROREQUAL,
		LESSOREQUAL,
		TRUE,
		FALSE,
		CONTAINS,
		NOTCONTAINS,
		STARTSWITH,
		ENDSWITH,
		NOTSTARTSWITH,
		NOTENDSWITH,
		REGEX,
		LENGTHEQUALS,
		LENGTHNOTEQUALS,
		LENGTHLESS,
		LENGTHGREATER,
		VISIBLE
	}
}
