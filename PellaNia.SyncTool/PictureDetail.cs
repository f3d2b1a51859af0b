namespace PellaNia.SyncTool
{
	/// <summary>
	/// Marks a task data entry (TaskProperty.SqlDataType) that holds a picture given by its file path.
	/// </summary>
	public class PictureDetail
	{
	}
}
