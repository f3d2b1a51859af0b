/*
 * Lists six comparison operators, written to JSON by name.
 */
using System;
using Newtonsoft.Json;
using Newtonsoft.Json.Converters;

namespace DalnoFen.Types
{
	[JsonConverter(typeof(StringEnumConverter))]
	public enum Comparison
	{
		GreaterThan,
		LowerThan,
		EqualTo,
		GreaterOrEqual,
		LowerOrEqual,
		NotEqualTo
	}
}
