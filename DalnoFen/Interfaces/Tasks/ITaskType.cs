/*
 * A task type contract: a settable Name plus change notification.
 */
using System.ComponentModel;

namespace DalnoFen.Interfaces.Tasks
{
	public interface ITaskType : INotifyPropertyChanged
	{
		string Name
		{
			get;
			set;
		}
	}
}
