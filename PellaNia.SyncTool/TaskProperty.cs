using System;

namespace PellaNia.SyncTool
{
	/// <summary>
	/// One column value of a task record read from the database: task properties carry Name and
	/// Value, task data entries also the mapped index name, value property, file name and the
	/// column's .NET type.
	/// </summary>
	public class TaskProperty
	{
		public string Name { get; set; }

		public string Field { get; set; }

		public string Value { get; set; }

		public string IndexName { get; set; }

		public string ValueProperty { get; set; }

		public string FileName { get; set; }

		public string FileExtension { get; set; }

		public string ReferenceId { get; set; }

		public Type SqlDataType { get; set; }

		public int ItemIndex { get; set; }
	}
}
