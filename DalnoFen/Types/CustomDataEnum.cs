/*
 * Lists kinds of custom data, such as file name, format and size, written by name.
 */
using Newtonsoft.Json;
using Newtonsoft.Json.Converters;

namespace DalnoFen.Types
{
	[JsonConverter(typeof(StringEnumConverter))]
	public enum CustomDataEnum
	{
		DefaultDateToday,
		AlbumPath,
		Description,
		FileName,
		FileFormat,
		FileSize,
		Custom,
		SourceIndex,
		PersistedIndex,
		Readonly
	}
}
