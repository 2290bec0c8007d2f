/*
 * Keeps strings in an ArrayList and forwards nearly every member to it, adding typed access, a
 * search for every index of a string, and ordinal sorting. The class is its own IComparer, so the
 * Sort overloads that take no comparer order items by string.CompareOrdinal. Enumeration runs over
 * a string array copied when GetEnumerator is called, so the list can change during a foreach
 * without affecting it. Synchronized wraps the given instance in a SyncStringList.
 */
using System;
using System.Collections;

namespace RenroNor.Collections
{
	/// <summary>A growable list of strings, sortable, with a synchronized wrapper.</summary>
	public class StringList : ICollection, IComparer
	{
		private ArrayList list;

		public StringList(int capacity)
		{
			list = new ArrayList(capacity);
		}

		/// <summary>A wrapper whose every call locks the list's SyncRoot.</summary>
		public static StringList Synchronized(StringList list)
		{
			if (list == null)
			{
				throw new ArgumentNullException("list");
			}
			return new SyncStringList(list);
		}

		public virtual int Add(string element) { return list.Add(element); }
		public virtual bool Contains(object element) { return list.Contains(element); }
		public virtual bool Contains(string element) { return list.Contains(element); }
		public virtual int IndexOf(string element) { return list.IndexOf(element); }
		public virtual int[] IndexOfAll(string element) { return IndexOfAll(element, 0); }

		public virtual int[] IndexOfAll(string element, int startIndex)
		{
			ArrayList found = new ArrayList();
			// Each search starts one past the last hit and stops when IndexOf gives -1. For
			// ["a","b","a"] and "a", the searches from 0, 1 and 3 give 0, 2 and -1, so the result
			// is {0, 2}. A start equal to Count is accepted and gives -1, but a startIndex above
			// Count makes ArrayList throw ArgumentOutOfRangeException. No match gives an empty
			// array.
			for (int index = list.IndexOf(element, startIndex); index >= 0; index = list.IndexOf(element, index + 1))
			{
				found.Add(index);
			}
			return (int[])found.ToArray(typeof(int));
		}

		public virtual StringList Clone()
		{
			// Copies the capacity as well as the elements; both lists then refer to the same
			// string instances.
			StringList clone = new StringList(list.Capacity);
			clone.list.AddRange(list);
			return clone;
		}

		public virtual bool IsReadOnly { get { return false; } }
		public virtual bool IsFixedSize { get { return false; } }
		public virtual bool IsSynchronized { get { return false; } }
		public virtual object SyncRoot { get { return list.SyncRoot; } }
		public virtual int Count { get { return list.Count; } }
		public virtual int Capacity { get { return list.Capacity; } set { list.Capacity = value; } }
		public virtual string this[int index] { get { return (string)list[index]; } set { list[index] = value; } }

		public virtual void Clear() { list.Clear(); }
		public virtual void Insert(int index, string element) { list.Insert(index, element); }
		public virtual void Remove(string element) { list.Remove(element); }
		public virtual void RemoveAt(int index) { list.RemoveAt(index); }
		public virtual void RemoveAll() { list.Clear(); }
		public virtual void CopyTo(Array dest, int index) { list.CopyTo(dest, index); }
		public virtual string[] ToArray() { return (string[])list.ToArray(typeof(string)); }
		public virtual void TrimToSize() { list.TrimToSize(); }
		/// <summary>
		/// Passing this makes ArrayList call IComparer.Compare below, which casts both items to
		/// string and orders them ordinally.
		/// </summary>
		public virtual void Sort() { list.Sort(this); }
		public virtual void Sort(IComparer comparer) { list.Sort(comparer); }
		public virtual void Sort(int index, int length) { list.Sort(index, length, this); }
		public virtual void Sort(int index, int length, IComparer comparer) { list.Sort(index, length, comparer); }
		/// <summary>
		/// The enumerator reads a snapshot taken by ToArray, so a later Add or Remove neither shows
		/// up in it nor invalidates it.
		/// </summary>
		public virtual StringListEnumerator GetEnumerator() { return new StringListEnumerator(ToArray()); }
		/// <summary>
		/// CompareOrdinal compares UTF-16 code units and puts null before any string, so "B" (66)
		/// sorts before "a" (97).
		/// </summary>
		public virtual int Compare(string key1, string key2) { return string.CompareOrdinal(key1, key2); }

		/// <summary>
		/// Throws InvalidCastException when either item is neither a string nor null.
		/// </summary>
		int IComparer.Compare(object x, object y) { return Compare((string)x, (string)y); }
		IEnumerator IEnumerable.GetEnumerator() { return GetEnumerator(); }
	}

	/// <summary>Enumerates a copy of a <see cref="StringList"/>.</summary>
	public class StringListEnumerator : IStringListEnumerator, IEnumerator
	{
		private string[] items;
		/// <summary>
		/// Starts before the first item, so Current is valid only after a MoveNext that returned
		/// true; items[-1] or items[Length] throw IndexOutOfRangeException.
		/// </summary>
		private int index = -1;

		internal StringListEnumerator(string[] items)
		{
			this.items = items;
		}

		public string Current { get { return items[index]; } }
		object IEnumerator.Current { get { return Current; } }
		/// <summary>
		/// Keeps counting past the end, so every later call also returns false until Reset.
		/// </summary>
		public bool MoveNext() { return ++index < items.Length; }
		public void Reset() { index = -1; }
	}
}
