// Part of the GongSolutions.Wpf.DragDrop stand-in: the drop handler behind DragDrop.DefaultDropHandler,
// which 003's drop handlers call for plain moves within and between lists.
using System;
using System.Collections;
using System.Collections.Generic;
using System.Linq;
using System.Windows;

namespace GongSolutions.Wpf.DragDrop
{
	/// <summary>
	/// Takes what the target list can hold and inserts it at the insert position. A move first takes
	/// the items out of the source list; a copy (the drag allows only Copy, or Ctrl is held) inserts
	/// clones of items that can be cloned.
	/// </summary>
	internal sealed class ListDropHandler : IDropTarget
	{
		public void DragEnter(IDropInfo dropInfo)
		{
		}

		public void DragOver(IDropInfo dropInfo)
		{
			if (!Takes(dropInfo))
				return;
			dropInfo.Effects = Copies(dropInfo) ? DragDropEffects.Copy : DragDropEffects.Move;
			dropInfo.DropTargetAdorner = DropTargetAdorners.Insert;
		}

		public void DragLeave(IDropInfo dropInfo)
		{
		}

		public void Drop(IDropInfo dropInfo)
		{
			if (dropInfo?.DragInfo == null)
				return;
			var items = ItemsIn(dropInfo.Data);
			var target = ListGeometry.AsList(dropInfo.TargetCollection);
			var at = dropInfo.UnfilteredInsertIndex;
			var copy = Copies(dropInfo);
			var source = copy ? null : ListGeometry.AsList((dropInfo.DragInfo as DragStart)?.List);
			if (source != null)
			{
				foreach (var item in items)
				{
					var was = source.IndexOf(item);
					if (was < 0)
						continue;
					source.RemoveAt(was);
					// Taking an item out above the insert position within one list moves that position up.
					if (ReferenceEquals(source, target) && was < at)
						at--;
				}
			}
			if (target == null)
				return;
			at = Math.Max(0, Math.Min(at, target.Count));
			foreach (var item in items)
				target.Insert(at++, copy && item is ICloneable original ? original.Clone() : item);
		}

		/// <summary>Whether the target list can take the dragged items.</summary>
		private static bool Takes(IDropInfo dropInfo)
		{
			if (dropInfo?.DragInfo == null || dropInfo.TargetCollection == null)
				return false;
			var target = ListGeometry.AsList(dropInfo.TargetCollection);
			if (target == null)
				return false;
			// Reordering within the list it came from is always allowed.
			if (ReferenceEquals((dropInfo.DragInfo as DragStart)?.List, dropInfo.TargetCollection))
				return true;
			if (target.IsReadOnly || target.IsFixedSize)
				return false;
			var itemType = target.GetType().GetInterfaces()
				.FirstOrDefault(face => face.IsGenericType && face.GetGenericTypeDefinition() == typeof(IList<>))
				?.GetGenericArguments()[0];
			return itemType == null || ItemsIn(dropInfo.Data).All(itemType.IsInstanceOfType);
		}

		/// <summary>Whether the drop copies rather than moves.</summary>
		private static bool Copies(IDropInfo dropInfo)
		{
			var allowed = dropInfo?.DragInfo?.Effects ?? DragDropEffects.None;
			if (!allowed.HasFlag(DragDropEffects.Copy))
				return false;
			var ctrl = ((dropInfo as DropPoint)?.Keys ?? DragDropKeyStates.None).HasFlag(DragDropKeyStates.ControlKey);
			return !allowed.HasFlag(DragDropEffects.Move) || ctrl;
		}

		/// <summary>The dragged data as items: a collection (not a string) item by item, else the one object.</summary>
		private static List<object> ItemsIn(object data)
		{
			return data is IEnumerable many && !(data is string) ? many.Cast<object>().ToList() : new List<object> { data };
		}
	}
}
