using System;
using System.Collections;

namespace RenroNor.Collections
{
	/// <summary>A position in a list, through which values are read, inserted and removed.</summary>
	public interface ICursor
	{
		object Item { get; }
		void InsertAfter(object value);
		void InsertBefore(object value);
		void Remove();
	}

	/// <summary>A link of a <see cref="DoubleLinkList"/>, holding one value.</summary>
	[Serializable]
	public class DoubleLink
	{
		internal DoubleLinkList list;
		private readonly object value;
		internal DoubleLink previous;
		internal DoubleLink next;
		internal bool linked;

		public DoubleLink(DoubleLinkList list, object value)
		{
			if (list == null)
			{
				throw new ArgumentNullException("list");
			}
			this.list = list;
			this.value = value;
		}

		public object Value
		{
			get { return value; }
		}

		/// <summary>Links a new link into the list right after this one.</summary>
		public void InsertAfter(DoubleLink link)
		{
			list.Insert(link, this, next);
		}

		/// <summary>Links a new link into the list right before this one.</summary>
		public void InsertBefore(DoubleLink link)
		{
			list.Insert(link, previous, this);
		}

		/// <summary>Takes this link out of its list.</summary>
		public void Remove()
		{
			list.Unlink(this);
		}
	}

	/// <summary>A doubly linked list of values.</summary>
	[Serializable]
	public class DoubleLinkList : IEnumerable
	{
		private DoubleLink head;
		private DoubleLink tail;
		private int count;

		public int Count
		{
			get { return count; }
		}

		public void Clear()
		{
			while (head != null)
			{
				Unlink(head);
			}
		}

		public void InsertTail(DoubleLink link)
		{
			Insert(link, tail, null);
		}

		public void RemoveHead()
		{
			if (head != null)
			{
				Unlink(head);
			}
		}

		public void RemoveTail()
		{
			if (tail != null)
			{
				Unlink(tail);
			}
		}

		/// <summary>Copies the values, from the head on, into the array from index on.</summary>
		public void CopyTo(Array array, int index)
		{
			for (DoubleLink link = head; link != null; link = link.next)
			{
				array.SetValue(link.Value, index++);
			}
		}

		public DoubleLinkListEnumerator GetEnumerator()
		{
			return new DoubleLinkListEnumerator(this);
		}

		IEnumerator IEnumerable.GetEnumerator()
		{
			return GetEnumerator();
		}

		internal DoubleLink Head
		{
			get { return head; }
		}

		internal void Insert(DoubleLink link, DoubleLink previous, DoubleLink next)
		{
			if (link == null)
			{
				throw new ArgumentNullException("link");
			}
			if (link.linked)
			{
				throw new InvalidOperationException("The link is already in a list.");
			}
			link.previous = previous;
			link.next = next;
			if (previous == null) { head = link; } else { previous.next = link; }
			if (next == null) { tail = link; } else { next.previous = link; }
			// A link belongs to the list it is linked into, whichever list it was made with.
			link.list = this;
			link.linked = true;
			count++;
		}

		internal void Unlink(DoubleLink link)
		{
			if (!link.linked)
			{
				return;
			}
			if (link.previous == null) { head = link.next; } else { link.previous.next = link.next; }
			if (link.next == null) { tail = link.previous; } else { link.next.previous = link.previous; }
			link.linked = false;
			count--;
		}
	}

	/// <summary>Enumerates the values of a <see cref="DoubleLinkList"/>; the current link may be
	/// removed without ending the enumeration.</summary>
	public class DoubleLinkListEnumerator : IEnumerator
	{
		private readonly DoubleLinkList list;
		private DoubleLink current;
		private DoubleLink next;
		private bool started;

		internal DoubleLinkListEnumerator(DoubleLinkList list)
		{
			this.list = list;
		}

		public object Current
		{
			get
			{
				if (current == null)
				{
					throw new InvalidOperationException("The enumerator is not positioned on a link.");
				}
				return current.Value;
			}
		}

		public bool MoveNext()
		{
			current = started ? next : list.Head;
			started = true;
			next = current == null ? null : current.next;
			return current != null;
		}

		public void Reset()
		{
			current = next = null;
			started = false;
		}

		/// <summary>The link the enumerator is positioned on.</summary>
		public DoubleLink GetDoubleLink()
		{
			return current;
		}

		/// <summary>Removes the current link from the list.</summary>
		public void Remove()
		{
			if (current == null)
			{
				throw new InvalidOperationException("The enumerator is not positioned on a link.");
			}
			current.Remove();
		}
	}
}
