// Stand-in for GongSolutions.Wpf.DragDrop (DefaultDropHandler), written from the project's own calls.
using System;
using System.Collections;
using System.Linq;
using System.Windows;
using GongSolutions.Wpf.DragDrop.Utilities;

namespace GongSolutions.Wpf.DragDrop
{
	/// <summary>
	/// Accepts data the target collection can hold and inserts it at InsertIndex. A move removes
	/// the data from the source collection first; a copy (the drag allows only Copy, or Ctrl is
	/// held) inserts a clone of cloneable items.
	/// </summary>
	public class DefaultDropHandler : IDropTarget
	{
		public virtual void DragEnter(IDropInfo dropInfo)
		{
		}

		public virtual void DragOver(IDropInfo dropInfo)
		{
			if (CanAcceptData(dropInfo))
			{
				dropInfo.Effects = ShouldCopyData(dropInfo) ? DragDropEffects.Copy : DragDropEffects.Move;
				dropInfo.DropTargetAdorner = DropTargetAdorners.Insert;
			}
		}

		public virtual void DragLeave(IDropInfo dropInfo)
		{
		}

		public virtual void Drop(IDropInfo dropInfo)
		{
			if (dropInfo?.DragInfo == null)
				return;
			var insertIndex = dropInfo.UnfilteredInsertIndex;
			var destination = dropInfo.TargetCollection.TryGetList();
			var data = ExtractData(dropInfo.Data).Cast<object>().ToList();
			var copy = ShouldCopyData(dropInfo);

			if (!copy)
			{
				var source = dropInfo.DragInfo.SourceCollection.TryGetList();
				if (source != null)
				{
					foreach (var item in data)
					{
						var index = source.IndexOf(item);
						if (index == -1)
							continue;
						source.RemoveAt(index);
						if (ReferenceEquals(source, destination) && index < insertIndex)
							insertIndex--;
					}
				}
			}

			if (destination == null)
				return;
			insertIndex = Math.Max(0, Math.Min(insertIndex, destination.Count));
			foreach (var item in data)
			{
				var inserted = copy && item is ICloneable cloneable ? cloneable.Clone() : item;
				destination.Insert(insertIndex++, inserted);
			}
		}

		public static bool CanAcceptData(IDropInfo dropInfo)
		{
			if (dropInfo?.DragInfo == null || dropInfo.TargetCollection == null)
				return false;
			var destination = dropInfo.TargetCollection.TryGetList();
			if (destination == null)
				return false;
			if (ReferenceEquals(dropInfo.DragInfo.SourceCollection, dropInfo.TargetCollection))
				return true;
			if (destination.IsReadOnly || destination.IsFixedSize)
				return false;
			var itemType = destination.GetType().GetInterfaces()
				.Where(i => i.IsGenericType && i.GetGenericTypeDefinition() == typeof(System.Collections.Generic.IList<>))
				.Select(i => i.GetGenericArguments()[0])
				.FirstOrDefault();
			return itemType == null || ExtractData(dropInfo.Data).Cast<object>().All(itemType.IsInstanceOfType);
		}

		public static bool ShouldCopyData(IDropInfo dropInfo)
		{
			if (dropInfo?.DragInfo == null)
				return false;
			var allowed = dropInfo.DragInfo.Effects;
			if ((allowed & DragDropEffects.Copy) == 0)
				return false;
			return (allowed & DragDropEffects.Move) == 0 || (dropInfo.KeyStates & DragDropKeyStates.ControlKey) != 0;
		}

		public static IEnumerable ExtractData(object data)
		{
			if (data is IEnumerable enumerable && !(data is string))
				return enumerable;
			return Enumerable.Repeat(data, 1);
		}
	}
}
