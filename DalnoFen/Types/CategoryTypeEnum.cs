/*
 * Lists eight categories. The type carries no converter, so Json.NET writes these as numbers
 * unless a property adds one.
 */
namespace DalnoFen.Types
{
	public enum CategoryTypeEnum
	{
		Display,
		Input,
		DateTime,
		Selector,
		System,
		UpComing,
		Structur,
		Formula
	}
}
