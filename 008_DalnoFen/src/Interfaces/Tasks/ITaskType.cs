namespace DalnoFen.Interfaces.Tasks
{
	public interface ITaskType
	{
		string Name
		{
			get;
			set;
		}
	}
}
