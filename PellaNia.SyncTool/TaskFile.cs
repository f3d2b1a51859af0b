namespace PellaNia.SyncTool
{
	/// <summary>
	/// Marks a task data entry (TaskProperty.SqlDataType) that holds a file with name and description.
	/// </summary>
	public class TaskFile
	{
	}
}
