/*
 * Flags of data kinds to exchange. Result|Task is 10 and serializes as "Result, Task".
 */
using System;
using Newtonsoft.Json;
using Newtonsoft.Json.Converters;

namespace DalnoFen.Types
{
	[Flags]
	[JsonConverter(typeof(StringEnumConverter))]
	public enum ExchangeDataTypes
	{
		IxtaTo = 1,
		Result = 2,
		Task = 8,
        Mapping = 32
	}
}
