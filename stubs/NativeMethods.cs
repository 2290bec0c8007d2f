// Stand-in for the Windows registry and token functions of advapi32.dll and kernel32.dll that
// RegistryKey calls through NativeMethods. Windows is not here, so this class keeps a registry of
// its own: seven hives of keys (names compare without case) and values (type plus raw bytes),
// a last-write time per key, change signalling for RegNotifyChangeKeyValue, and the whole store
// saved to a file between runs ($RENRONOR_REGISTRY, or ~/.renronor/registry.dat).
using System;
using System.Collections.Generic;
using System.IO;
using System.Runtime.InteropServices;
using System.Text;
using System.Threading;
using Microsoft.Win32.SafeHandles;
using RenroNor.Registry;

namespace RenroNor.Runtime.InteropServices
{
	internal static class NativeMethods
	{
		internal const int ERROR_SUCCESS = 0;
		internal const int ERROR_FILE_NOT_FOUND = 2;
		internal const int ERROR_ACCESS_DENIED = 5;
		internal const int ERROR_INVALID_HANDLE = 6;
		internal const int ERROR_BAD_NETPATH = 53;
		internal const int ERROR_MORE_DATA = 234;
		internal const int ERROR_NO_MORE_ITEMS = 259;
		internal const int ERROR_KEY_DELETED = 1018;
		internal const int REG_SZ = 1;
		internal const int REG_EXPAND_SZ = 2;
		internal const int REG_BINARY = 3;
		internal const int REG_DWORD = 4;
		internal const int REG_MULTI_SZ = 7;
		internal const int SE_PRIVILEGE_ENABLED = 2;

		private sealed class Value
		{
			public string Name;
			public int Type;
			public byte[] Data;
		}

		private sealed class Key
		{
			public string Name;
			public Key Parent;
			public long LastWrite = DateTime.UtcNow.ToFileTimeUtc();
			public bool Deleted;
			public readonly List<Key> Children = new List<Key>();
			public readonly List<Value> Values = new List<Value>();

			public Key Child(string name)
			{
				return Children.Find(k => string.Equals(k.Name, name, StringComparison.OrdinalIgnoreCase));
			}

			public Value Find(string name)
			{
				name = name ?? string.Empty;
				return Values.Find(v => string.Equals(v.Name, name, StringComparison.OrdinalIgnoreCase));
			}
		}

		private sealed class Watch
		{
			public Key Key;
			public bool SubTree;
			public int Filter;
			public SafeWaitHandle Event;
		}

		private static readonly object sync = new object();
		private static readonly Key[] hives = new Key[7];
		private static readonly Dictionary<long, Key> handles = new Dictionary<long, Key>();
		private static readonly List<Watch> watches = new List<Watch>();
		private static long nextHandle = 0x1000;
		private static readonly string storePath = Environment.GetEnvironmentVariable("RENRONOR_REGISTRY")
			?? Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.UserProfile), ".renronor", "registry.dat");
		[ThreadStatic] private static GCHandle pinned;

		static NativeMethods()
		{
			for (int i = 0; i < hives.Length; i++)
			{
				hives[i] = new Key { Name = string.Empty };
			}
			if (!File.Exists(storePath))
			{
				// A new store starts with the keys that every Windows registry has.
				hives[1].Children.Add(new Key { Name = "Software", Parent = hives[1] });
				hives[2].Children.Add(new Key { Name = "SOFTWARE", Parent = hives[2] });
				hives[2].Children.Add(new Key { Name = "SYSTEM", Parent = hives[2] });
			}
			else
			{
				using (BinaryReader reader = new BinaryReader(File.OpenRead(storePath), Encoding.UTF8))
				{
					foreach (Key hive in hives)
					{
						Read(reader, hive);
					}
				}
			}
		}

		private static void Read(BinaryReader reader, Key key)
		{
			key.LastWrite = reader.ReadInt64();
			for (int i = reader.ReadInt32(); i > 0; i--)
			{
				key.Values.Add(new Value { Name = reader.ReadString(), Type = reader.ReadInt32(), Data = reader.ReadBytes(reader.ReadInt32()) });
			}
			for (int i = reader.ReadInt32(); i > 0; i--)
			{
				Key child = new Key { Name = reader.ReadString(), Parent = key };
				Read(reader, child);
				key.Children.Add(child);
			}
		}

		private static void Write(BinaryWriter writer, Key key)
		{
			writer.Write(key.LastWrite);
			writer.Write(key.Values.Count);
			foreach (Value value in key.Values)
			{
				writer.Write(value.Name);
				writer.Write(value.Type);
				writer.Write(value.Data.Length);
				writer.Write(value.Data);
			}
			writer.Write(key.Children.Count);
			foreach (Key child in key.Children)
			{
				writer.Write(child.Name);
				Write(writer, child);
			}
		}

		/// <summary>Saves the store and signals the watches on the key and, for subtree
		/// watches, on its ancestors. Called with the lock held.</summary>
		private static void Changed(Key key, int filter)
		{
			key.LastWrite = DateTime.UtcNow.ToFileTimeUtc();
			Directory.CreateDirectory(Path.GetDirectoryName(storePath));
			string temp = storePath + ".tmp";
			using (BinaryWriter writer = new BinaryWriter(File.Create(temp), Encoding.UTF8))
			{
				foreach (Key hive in hives)
				{
					Write(writer, hive);
				}
			}
			File.Copy(temp, storePath, true);
			File.Delete(temp);
			foreach (Watch watch in watches.ToArray())
			{
				bool inside = false;
				for (Key k = key; k != null && !inside; k = watch.SubTree ? k.Parent : null)
				{
					inside = k == watch.Key;
				}
				if (inside && (watch.Filter & filter) != 0)
				{
					watches.Remove(watch);
					new AutoResetEvent(false) { SafeWaitHandle = watch.Event }.Set();
				}
			}
		}

		private static Key Resolve(nint hKey)
		{
			long value = (long)hKey;
			if (value >= unchecked((int)0x80000000) && value <= unchecked((int)0x80000006))
			{
				return hives[value - unchecked((int)0x80000000)];
			}
			Key key;
			return handles.TryGetValue(value, out key) ? key : null;
		}

		private static int Walk(nint hKey, string subKey, bool create, out Key found, out bool created)
		{
			created = false;
			found = Resolve(hKey);
			if (found == null)
			{
				return ERROR_INVALID_HANDLE;
			}
			if (found.Deleted)
			{
				return ERROR_KEY_DELETED;
			}
			foreach (string part in (subKey ?? string.Empty).Split(new char[] { '\\' }, StringSplitOptions.RemoveEmptyEntries))
			{
				Key child = found.Child(part);
				if (child == null)
				{
					if (!create)
					{
						found = null;
						return ERROR_FILE_NOT_FOUND;
					}
					child = new Key { Name = part, Parent = found };
					found.Children.Add(child);
					Changed(found, 1);
					created = true;
				}
				found = child;
			}
			return ERROR_SUCCESS;
		}

		private static int Open(nint hKey, out Key key)
		{
			bool created;
			return Walk(hKey, null, false, out key, out created);
		}

		private static nint NewHandle(Key key)
		{
			long handle = nextHandle += 4;
			handles[handle] = key;
			return (nint)handle;
		}

		/// <summary>
		/// Unlike Windows, no connection is made: only an empty name, "." or this machine's name
		/// succeeds, anything else gives ERROR_BAD_NETPATH, and the predefined hive value itself
		/// comes back instead of a new handle.
		/// </summary>
		internal static int RegConnectRegistry(string machineName, nint hKey, out nint result)
		{
			result = IntPtr.Zero;
			string name = (machineName ?? string.Empty).TrimStart('\\');
			if (name.Length != 0 && name != "." && !string.Equals(name, Environment.MachineName, StringComparison.OrdinalIgnoreCase))
			{
				return ERROR_BAD_NETPATH;
			}
			result = hKey;
			return ERROR_SUCCESS;
		}

		/// <summary>
		/// options and samDesired are ignored, so no access check is made, unlike Windows.
		/// </summary>
		internal static int RegOpenKeyEx(nint hKey, string subKey, int options, int samDesired, out nint result)
		{
			lock (sync)
			{
				Key key;
				bool created;
				int error = Walk(hKey, subKey, false, out key, out created);
				result = error == ERROR_SUCCESS ? NewHandle(key) : IntPtr.Zero;
				return error;
			}
		}

		/// <summary>
		/// The class, options and security attributes are ignored, whereas Windows stores or
		/// applies them.
		/// </summary>
		internal static int RegCreateKeyEx(nint hKey, string subKey, int reserved, string lpClass, int options, int samDesired, IntPtr securityAttributes, out nint result, out int disposition)
		{
			lock (sync)
			{
				Key key;
				bool created;
				int error = Walk(hKey, subKey, true, out key, out created);
				result = error == ERROR_SUCCESS ? NewHandle(key) : IntPtr.Zero;
				disposition = created ? 1 : 2;
				return error;
			}
		}

		internal static int RegCloseKey(nint hKey)
		{
			lock (sync)
			{
				return handles.Remove((long)hKey) || Resolve(hKey) != null ? ERROR_SUCCESS : ERROR_INVALID_HANDLE;
			}
		}

		internal static int RegFlushKey(nint hKey)
		{
			lock (sync)
			{
				return Resolve(hKey) != null ? ERROR_SUCCESS : ERROR_INVALID_HANDLE;
			}
		}

		internal static int RegDeleteKey(nint hKey, string subKey)
		{
			lock (sync)
			{
				Key key;
				bool created;
				int error = Walk(hKey, subKey, false, out key, out created);
				if (error != ERROR_SUCCESS)
				{
					return error;
				}
				if (key.Parent == null || key.Children.Count > 0)
				{
					return ERROR_ACCESS_DENIED;
				}
				key.Deleted = true;
				key.Parent.Children.Remove(key);
				Changed(key, 1);
				Changed(key.Parent, 1);
				return ERROR_SUCCESS;
			}
		}

		internal static int RegDeleteValue(nint hKey, string valueName)
		{
			lock (sync)
			{
				Key key;
				int error = Open(hKey, out key);
				Value value = error == ERROR_SUCCESS ? key.Find(valueName) : null;
				if (value == null)
				{
					return error == ERROR_SUCCESS ? ERROR_FILE_NOT_FOUND : error;
				}
				key.Values.Remove(value);
				Changed(key, 4);
				return ERROR_SUCCESS;
			}
		}

		/// <summary>
		/// Only the name is returned; unlike Windows, the class and last-write time are never
		/// filled in.
		/// </summary>
		internal static int RegEnumKeyEx(nint hKey, int index, StringBuilder name, ref int cchName, int[] reserved, StringBuilder lpClass, int[] cchClass, int[] lastWriteTime)
		{
			return EnumName(hKey, index, false, name, ref cchName);
		}

		/// <summary>
		/// Only the value name comes back; unlike Windows, which fills type, data and cbData when
		/// they are given, this leaves them untouched.
		/// </summary>
		internal static int RegEnumValue(nint hKey, int index, StringBuilder name, ref int cchName, IntPtr reserved, int[] type, byte[] data, int[] cbData)
		{
			return EnumName(hKey, index, true, name, ref cchName);
		}

		/// <summary>The name of the subkey or value at index, into name.</summary>
		private static int EnumName(nint hKey, int index, bool values, StringBuilder name, ref int cchName)
		{
			lock (sync)
			{
				Key key;
				int error = Open(hKey, out key);
				if (error != ERROR_SUCCESS)
				{
					return error;
				}
				if (index >= (values ? key.Values.Count : key.Children.Count))
				{
					return ERROR_NO_MORE_ITEMS;
				}
				string source = values ? key.Values[index].Name : key.Children[index].Name;
				if (source.Length >= cchName)
				{
					cchName = source.Length;
					return ERROR_MORE_DATA;
				}
				name.Length = 0;
				name.Append(source);
				cchName = source.Length;
				return ERROR_SUCCESS;
			}
		}

		/// <summary>The stored type and bytes of a value, and their count (0 when it is missing).</summary>
		private static int QueryValue(nint hKey, string valueName, out int type, out byte[] data, out int cbData)
		{
			lock (sync)
			{
				type = cbData = 0;
				data = null;
				Key key;
				int error = Open(hKey, out key);
				Value value = error == ERROR_SUCCESS ? key.Find(valueName) : null;
				if (value == null)
				{
					return error == ERROR_SUCCESS ? ERROR_FILE_NOT_FOUND : error;
				}
				type = value.Type;
				data = value.Data;
				cbData = data.Length;
				return ERROR_SUCCESS;
			}
		}

		internal static int RegQueryValueEx(nint hKey, string valueName, int[] reserved, out int type, byte[] data, out int cbData)
		{
			byte[] stored;
			int error = QueryValue(hKey, valueName, out type, out stored, out cbData);
			if (error != ERROR_SUCCESS || data == null)
			{
				return error;
			}
			if (data.Length < stored.Length)
			{
				return ERROR_MORE_DATA;
			}
			Buffer.BlockCopy(stored, 0, data, 0, stored.Length);
			return ERROR_SUCCESS;
		}

		internal static int RegQueryValueEx(nint hKey, string valueName, int[] reserved, out int type, StringBuilder data, out int cbData)
		{
			byte[] stored;
			int error = QueryValue(hKey, valueName, out type, out stored, out cbData);
			if (error != ERROR_SUCCESS || data == null)
			{
				return error;
			}
			string text = Encoding.Unicode.GetString(stored);
			int end = text.IndexOf('\0');
			data.Length = 0;
			data.Append(end < 0 ? text : text.Substring(0, end));
			return ERROR_SUCCESS;
		}

		private static int SetValue(nint hKey, string valueName, int type, byte[] data)
		{
			lock (sync)
			{
				Key key;
				int error = Open(hKey, out key);
				if (error != ERROR_SUCCESS)
				{
					return error;
				}
				Value value = key.Find(valueName);
				if (value == null)
				{
					value = new Value { Name = valueName ?? string.Empty };
					key.Values.Add(value);
				}
				value.Type = type;
				value.Data = data;
				Changed(key, 4);
				return ERROR_SUCCESS;
			}
		}

		internal static int RegSetValueEx(nint hKey, string valueName, int reserved, int type, string data, int cbData)
		{
			byte[] bytes = Encoding.Unicode.GetBytes(data);
			Array.Resize(ref bytes, Math.Min(cbData, bytes.Length));
			return SetValue(hKey, valueName, type, bytes);
		}

		internal static int RegSetValueEx(nint hKey, string valueName, int reserved, int type, int[] data, int cbData)
		{
			byte[] bytes = new byte[cbData];
			Buffer.BlockCopy(data, 0, bytes, 0, cbData);
			return SetValue(hKey, valueName, type, bytes);
		}

		internal static int RegSetValueEx(nint hKey, string valueName, int reserved, int type, byte[] data, int cbData)
		{
			byte[] bytes = new byte[cbData];
			Buffer.BlockCopy(data, 0, bytes, 0, cbData);
			return SetValue(hKey, valueName, type, bytes);
		}

		private static int QueryInfo(nint hKey, out int subKeys, out int values, out FILETIME lastWrite)
		{
			lock (sync)
			{
				Key key;
				int error = Open(hKey, out key);
				subKeys = error == ERROR_SUCCESS ? key.Children.Count : 0;
				values = error == ERROR_SUCCESS ? key.Values.Count : 0;
				long time = error == ERROR_SUCCESS ? key.LastWrite : 0;
				lastWrite = new FILETIME { dwLowDateTime = (int)time, dwHighDateTime = (int)(time >> 32) };
				return error;
			}
		}

		/// <summary>
		/// None of the class, maximum-length or security-descriptor outputs is filled in by these
		/// overloads, unlike Windows.
		/// </summary>
		internal static int RegQueryInfoKey(nint hKey, StringBuilder lpClass, int[] cchClass, IntPtr reserved, int subKeys, int[] maxSubKeyLen, int[] maxClassLen, int values, int[] maxValueNameLen, int[] maxValueLen, int[] cbSecurityDescriptor, out FILETIME lastWriteTime)
		{
			return QueryInfo(hKey, out subKeys, out values, out lastWriteTime);
		}

		internal static int RegQueryInfoKey(nint hKey, StringBuilder lpClass, int[] cchClass, IntPtr reserved, out int subKeys, int[] maxSubKeyLen, int[] maxClassLen, out int values, int[] maxValueNameLen, int[] maxValueLen, int[] cbSecurityDescriptor, out FILETIME lastWriteTime)
		{
			return QueryInfo(hKey, out subKeys, out values, out lastWriteTime);
		}

		internal static int RegQueryInfoKey(nint hKey, StringBuilder lpClass, int[] cchClass, IntPtr reserved, out int subKeys, int[] maxSubKeyLen, int[] maxClassLen, out int values, int[] maxValueNameLen, int[] maxValueLen, int[] cbSecurityDescriptor, int[] lastWriteTime)
		{
			FILETIME unused;
			return QueryInfo(hKey, out subKeys, out values, out unused);
		}

		/// <summary>Fills each entry's length, type and pointer into lpValueBuf, which stays
		/// pinned until this thread's next call, as the caller reads through the pointers.</summary>
		internal static int RegQueryMultipleValues(nint hKey, [In, Out] NativeValent[] valueList, int count, byte[] valueBuffer, ref int totalSize)
		{
			lock (sync)
			{
				byte[][] data = new byte[count][];
				int size = 0;
				for (int i = 0; i < count; i++)
				{
					int error = QueryValue(hKey, valueList[i].ve_valuename, out valueList[i].ve_type, out data[i], out valueList[i].ve_valuelen);
					if (error != ERROR_SUCCESS)
					{
						return error;
					}
					size += data[i].Length;
				}
				if (valueBuffer == null || valueBuffer.Length < size)
				{
					totalSize = size;
					return ERROR_MORE_DATA;
				}
				if (pinned.IsAllocated)
				{
					pinned.Free();
				}
				pinned = GCHandle.Alloc(valueBuffer, GCHandleType.Pinned);
				int offset = 0;
				for (int i = 0; i < count; i++)
				{
					Buffer.BlockCopy(data[i], 0, valueBuffer, offset, data[i].Length);
					valueList[i].ve_valueptr = pinned.AddrOfPinnedObject() + offset;
					offset += data[i].Length;
				}
				totalSize = size;
				return ERROR_SUCCESS;
			}
		}

		/// <summary>Signals hEvent once, at the next change of the key (or of a key below it
		/// with watchSubtree) that the filter covers: 1 names, 4 values.</summary>
		internal static int RegNotifyChangeKeyValue(nint hKey, bool watchSubtree, int notifyFilter, SafeWaitHandle hEvent, bool asynchronous)
		{
			// asynchronous is ignored and the call never blocks, unlike Windows when it is false.
			// Filter bits other than 1 and 4 never fire here, because Changed is raised only for
			// name and value changes.
			lock (sync)
			{
				Key key;
				int error = Open(hKey, out key);
				if (error == ERROR_SUCCESS)
				{
					watches.Add(new Watch { Key = key, SubTree = watchSubtree, Filter = notifyFilter, Event = hEvent });
				}
				return error;
			}
		}

		internal static bool OpenProcessToken(IntPtr processHandle, int desiredAccess, ref nint tokenHandle)
		{
			// No token is opened: the process handle itself is handed back as the token, whereas
			// Windows opens the process's access token.
			tokenHandle = processHandle;
			return true;
		}

		internal static bool LookupPrivilegeValue(string systemName, string name, NativeLuid luid)
		{
			// Any name succeeds, with LowPart taken from the name's hash code, which can differ
			// between runs, and HighPart left unchanged. Windows looks up the system's LUID and
			// fails for an unknown privilege.
			luid.LowPart = name.GetHashCode();
			return true;
		}

		internal static bool AdjustTokenPrivileges(nint tokenHandle, bool disableAll, nint newState, int bufferLength, IntPtr previousState, out int returnLength)
		{
			// Changes nothing and always reports success, while Windows changes the token's
			// privileges.
			returnLength = 0;
			return true;
		}

		internal static bool CloseHandle(nint handle)
		{
			// Closes nothing and always succeeds, unlike Windows.
			return true;
		}

		internal static int GetACP()
		{
			// Returns a fixed code page, whereas Windows returns the system's ANSI code page.
			return 1252;
		}

		internal static bool FileTimeToSystemTime(ref FILETIME fileTime, NativeSystemTime systemTime)
		{
			long ticks = ((long)fileTime.dwHighDateTime << 32) | (uint)fileTime.dwLowDateTime;
			return ToSystemTime(DateTime.FromFileTimeUtc(ticks), systemTime);
		}

		internal static bool SystemTimeToTzSpecificLocalTime(IntPtr timeZone, NativeSystemTime universalTime, NativeSystemTime localTime)
		{
			// The timeZone argument is ignored and the current local zone always used, unlike
			// Windows, which converts to the given zone when it is not null.
			DateTime utc = new DateTime(universalTime.wYear, universalTime.wMonth, universalTime.wDay, universalTime.wHour, universalTime.wMinute, universalTime.wSecond, universalTime.wMilliseconds, DateTimeKind.Utc);
			return ToSystemTime(utc.ToLocalTime(), localTime);
		}

		private static bool ToSystemTime(DateTime time, NativeSystemTime systemTime)
		{
			systemTime.wYear = (short)time.Year;
			systemTime.wMonth = (short)time.Month;
			systemTime.wDayOfWeek = (short)time.DayOfWeek;
			systemTime.wDay = (short)time.Day;
			systemTime.wHour = (short)time.Hour;
			systemTime.wMinute = (short)time.Minute;
			systemTime.wSecond = (short)time.Second;
			systemTime.wMilliseconds = (short)time.Millisecond;
			return true;
		}
	}
}
