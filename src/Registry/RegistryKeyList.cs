using System;
using System.Collections;
using System.Text;
using RenroNor.Runtime.InteropServices;

namespace RenroNor.Registry
{
	/// <summary>The names of a key and of all the keys below it, relative to the root key they
	/// were enumerated from.</summary>
	public class RegistryKeyList : IKeyEnumerable
	{
		private ArrayList names = new ArrayList();

		public RegistryKeyList(RegistryKey root, string shortName)
		{
			RegistryKeyList list = this;
			int index = 0;
			root.EnumerateKey(shortName, ref list, ref index);
		}

		public void Add(string name)
		{
			names.Add(name);
		}

		public RegistryKeyEnumeratorEx GetEnumerator()
		{
			return new RegistryKeyEnumeratorEx(names);
		}

		IEnumerator IEnumerable.GetEnumerator()
		{
			return GetEnumerator();
		}
	}

	/// <summary>Enumerates the key names of a <see cref="RegistryKeyList"/>.</summary>
	public class RegistryKeyEnumeratorEx : IEnumerator
	{
		private IEnumerator inner;

		internal RegistryKeyEnumeratorEx(ArrayList names)
		{
			inner = names.GetEnumerator();
		}

		public string Current
		{
			get { return (string)inner.Current; }
		}

		object IEnumerator.Current
		{
			get { return inner.Current; }
		}

		public bool MoveNext()
		{
			return inner.MoveNext();
		}

		public void Reset()
		{
			inner.Reset();
		}
	}

	/// <summary>Enumerates the names of the immediate subkeys of a key.</summary>
	internal sealed class RegistryKeyEnumerator : IDisposable
	{
		private RegistryKey key;
		private int index = -1;
		private StringBuilder name = new StringBuilder(256);

		internal RegistryKeyEnumerator(RegistryKey key, int access)
		{
			key.ValidateHandle(false);
			this.key = key;
		}

		public string Current
		{
			get { return name.ToString(); }
		}

		public bool MoveNext()
		{
			int size = name.Capacity;
			int error = NativeMethods.RegEnumKeyEx(key.Handle, ++index, name, ref size, null, null, null, null);
			if (error != NativeMethods.ERROR_SUCCESS && error != NativeMethods.ERROR_NO_MORE_ITEMS)
			{
				RegistryKey.EvaluateWin32Error(error, null);
			}
			return error == NativeMethods.ERROR_SUCCESS;
		}

		public void Dispose()
		{
			key = null;
		}
	}
}
