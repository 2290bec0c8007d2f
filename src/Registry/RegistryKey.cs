/*
 * Wraps one native registry key handle and provides open, create, delete, query, set, copy, rename
 * and export operations on it through the Win32 registry functions in NativeMethods. Each instance
 * carries the handle and three names: keyName, the full path; subKeyName, the path relative to the
 * root; and rootKeyName. Every method that produces a child copies these from the parent and
 * extends them with a backslash and the adjusted child name. Operations first call ValidateHandle,
 * then demand a permission built from keyName (UnmanagedCode for remote keys), then make the
 * native call, and route nonzero codes through EvaluateWin32Error. Reads go through
 * QueryValueInternal, which asks for the size first and then allocates a buffer by value type.
 * Tree operations (CopyTo, RenameKey, ToBinary, ToXml) reopen the root by name and walk the
 * subtree by root-relative paths from RegistryKeyList; SubKeyEnumerator provides a separate
 * stack-driven walk.
 */
using System;
using System.Text;
using System.Xml;
using System.IO;
using System.Collections;
using System.Security;
using System.Security.Permissions;
using System.Diagnostics;
using System.ComponentModel;
using System.Globalization;
using System.Runtime.CompilerServices;
using System.Runtime.InteropServices;
using RenroNor.Runtime.InteropServices;

namespace RenroNor.Registry
{
	/// <summary>
	/// Owns a single handle. Close or Dispose releases it with RegCloseKey and replaces it with
	/// INVALID_HANDLE_VALUE, after which ValidateHandle throws ObjectDisposedException for every
	/// guarded operation.
	/// </summary>
	public sealed class RegistryKey : MarshalByRefObject, IDisposable
	{
		/// <summary>
		/// Bit flags the constructor ORs into state. Because they are distinct bits, both can be
		/// set: a writeable root key has state 2 | 4 = 6, which matters for the exact comparison
		/// with STATUS_ROOTKEY in OpenSubKey.
		/// </summary>
		private const int STATUS_WRITEACCESS = 4;
		private const int STATUS_ROOTKEY = 2;

		/// <summary>
		/// Root-relative path built by joining the parent's path and the child name with a
		/// backslash. It is null for root keys made by OpenBaseKey, which ShortName reports as an
		/// empty string, and DeleteSubKey compares it with the requested name.
		/// </summary>
		private string subKeyName;
		// STATUS_WRITEACCESS or STATUS_ROOTKEY
		private int state;
		/// <summary>
		/// Native handle; INVALID_HANDLE_VALUE marks a closed key and is tested by ValidateHandle,
		/// Flush, Dispose and ShortName before use.
		/// </summary>
		private nint hKey;

		/// <summary>
		/// Stored by the constructor, but ValidateHandle decides write access from the
		/// STATUS_WRITEACCESS bit of state, not from this field.
		/// </summary>
		private bool writeable;
		/// <summary>
		/// When non-null, Disposition, Deleted and CopyFailed handlers are queued through
		/// BeginInvoke on this object and the raising method does not wait for them; when null they
		/// run inline on the calling thread.
		/// </summary>
		private ISynchronizeInvoke synchronizingObject;
		/// <summary>
		/// Backing delegates for the three events: dispositionHandler is raised by CreateSubKey,
		/// errorHandler by CopyTo, and removal by DeleteSubKeyTree.
		/// </summary>
		private RegistryDispositionEventHandler dispositionHandler;
		private RegistryCopyExceptionEventHandler errorHandler;
		private RegistryDeleteEventHandler removal;
		// Return true if key was open as sub key.
		internal bool openedSubkey;
		// name of the key
		internal string keyName;
		// true if key on the another machine
		internal bool remotekey = false;
		// name of the root key
		internal string rootKeyName;
		// meaningful only if the remotekey field is true
		internal string machinename;
		// up to 2 bytes per character
		internal static int defaultSysCharSize;
		/// <summary>
		/// Zero means no override, so MaxBufferLength falls back to MAX_BUFF; the MaxBufferLength
		/// setter stores only values above MAX_BUFF.
		/// </summary>
		internal static long maxbuffer = 0;

		/// <summary>
		/// Default ceiling on the byte length of a value read; a reported size above
		/// MaxBufferLength makes the readers throw SecurityException before they allocate.
		/// </summary>
		internal static long MAX_BUFF = 155667944L;

		/// <summary>
		/// Predefined root handles compared with hKey by IsRootKey; HKEY_PERFORMANCE_DATA also
		/// selects the grow-and-retry read path in QueryValueInternal and QueryRawValue.
		/// </summary>
		internal static nint HKEY_CLASSES_ROOT;
		internal static nint HKEY_CURRENT_USER;
		internal static nint HKEY_LOCAL_MACHINE;
		internal static nint HKEY_USERS;
		internal static nint HKEY_PERFORMANCE_DATA;
		internal static nint HKEY_CURRENT_CONFIG;
		internal static nint HKEY_DYN_DATA;
		/// <summary>
		/// Sentinel stored in hKey after Close and compared with handles returned by RegOpenKeyEx
		/// and RegCreateKeyEx.
		/// </summary>
		internal static nint INVALID_HANDLE_VALUE;
		/// <summary>
		/// Indexed 0 to 6 by OpenBaseKey, in the order of the predefined handle values, to give a
		/// root key its keyName.
		/// </summary>
		internal static string[] hKeyNames;

		/// <summary>
		/// Only events raised after it is set are affected; setting null returns to direct
		/// invocation.
		/// </summary>
		public System.ComponentModel.ISynchronizeInvoke SynchronizingObject
		{
			get
			{
				return synchronizingObject;
			}
			set
			{
				synchronizingObject = value;
			}
		}

		/// <summary>
		/// Raised by CreateSubKey with CreationDisposition.Existing when the subkey was already
		/// there and New when it was created. The Synchronized accessors lock the instance while
		/// the delegate is combined or removed.
		/// </summary>
		public event RegistryDispositionEventHandler Disposition
		{
			[MethodImplAttribute(MethodImplOptions.Synchronized)]
			add
			{
				this.dispositionHandler += value;
			}
			[MethodImplAttribute(MethodImplOptions.Synchronized)]
			remove
			{
				this.dispositionHandler -= value;
			}
		}

		/// <summary>
		/// Raised by CopyTo once for each descendant whose copy throws; the exception is handed to
		/// the handler and the copy moves on to the next path. With no handler attached the
		/// exception is dropped.
		/// </summary>
		public event RegistryCopyExceptionEventHandler CopyFailed
		{
			[MethodImplAttribute(MethodImplOptions.Synchronized)]
			add
			{
				this.errorHandler += value;
			}
			[MethodImplAttribute(MethodImplOptions.Synchronized)]
			remove
			{
				this.errorHandler -= value;
			}
		}

		/// <summary>
		/// Raised by DeleteSubKeyTree after each successful RegDeleteKey, so a tree delete fires it
		/// once for each descendant removed by the recursion as well as for the target.
		/// </summary>
		public event RegistryDeleteEventHandler Deleted
		{
			[MethodImplAttribute(MethodImplOptions.Synchronized)]
			add
			{
				this.removal += value;
			}
			[MethodImplAttribute(MethodImplOptions.Synchronized)]
			remove
			{
				this.removal -= value;
			}
		}

		/// <summary>
		/// Shortcut for a local key that is not marked as a root.
		/// </summary>
		internal RegistryKey(nint hKey, bool writeable) : this(hKey, writeable, false, false)
		{			
		}

		/// <summary>
		/// Builds state from the flags. For example, systemkey true and writeable true give 2 | 4 =
		/// 6, and both false give 0. keyName starts empty; every caller fills the names in after
		/// construction.
		/// </summary>
		internal RegistryKey(nint hKey, bool writeable, bool systemkey, bool remotekey)
		{
			this.state = 0;
			this.remotekey = false;
			this.hKey = hKey;
			this.keyName = string.Empty;
			this.writeable = writeable;
			this.remotekey = remotekey;
			if (systemkey)
			{
				this.state |= STATUS_ROOTKEY;
			}
			if (writeable)
			{
				this.state |= STATUS_WRITEACCESS;
			}
		}

		/// <summary>
		/// Writes pending changes for this key to storage via RegFlushKey. On a closed key it
		/// returns without doing anything, and the native return code is not examined.
		/// </summary>
		public void Flush()
		{
			if (this.hKey != INVALID_HANDLE_VALUE)
			{
				NativeMethods.RegFlushKey(this.hKey);
			}
		}

		/// <devdoc>
		///     Retrieves a subkey with read-only access.
		/// </devdoc>
		public RegistryKey OpenSubKey(string subKeyName)
		{
			return this.OpenSubKey(subKeyName, false);
		}

		/// <devdoc>
		///     Retrieves a subkey.  If needWrite is <b>false</b>, the subkey is opened with
		///     read-only access.
		/// </devdoc>
		public RegistryKey OpenSubKey(string subKeyName, bool needWrite)
		{
			if (subKeyName == null)
			{
				throw new ArgumentNullException("subKeyName");
			}
			// The length limit is applied before AdjustName strips separators, so the raw argument
			// counts; a name of 255 characters or more is refused.
			if (subKeyName.Length >= 255)
			{
				throw new ArgumentException(string.Format("The parameter {0} exceeds allowed length of 255 characters", subKeyName), "subKeyName");
			}
			nint result;
			// Only an open handle is required: a writeable child can be opened from a read-only
			// parent, because write access is requested from the OS through the mask, not checked
			// on this instance.
			this.ValidateHandle(false);
			// The name is normalized before the permission path is built, so the demand and the
			// native open use the same string.
			subKeyName	= this.AdjustName(subKeyName);
			// 0x2001F: KEY_READ | KEY_SET_VALUE | KEY_CREATE_SUB_KEY, 0x20019: KEY_READ
			int permission	= needWrite ? 0x2001F : 0x20019;
			
			// Local keys demand Read on the child path ending in \. even when needWrite is true;
			// remote keys demand UnmanagedCode permission instead.
			if (this.remotekey == false)
			{
				System.Security.Permissions.RegistryPermission regPerms =
					new System.Security.Permissions.RegistryPermission(
						System.Security.Permissions.RegistryPermissionAccess.Read,
						this.keyName + "\\" + subKeyName + "\\."
					);

				regPerms.Demand();
			}
			else
			{
				System.Security.Permissions.SecurityPermission regPerms =
					new System.Security.Permissions.SecurityPermission(
						System.Security.Permissions.SecurityPermissionFlag.UnmanagedCode
					);
				regPerms.Demand();
			}
			// The handle returned in result is owned by the new RegistryKey and released by its
			// Close or Dispose.
			int Win32ErrorCode = NativeMethods.RegOpenKeyEx(this.hKey, subKeyName, 0, permission, out result);
			RegistryKey registryKey;
			// Access denied throws UnauthorizedAccessException; any other failure, such as a
			// missing key, returns null, so callers must test the result.
			if (Win32ErrorCode != 0 || result == INVALID_HANDLE_VALUE)
			{
				if (Win32ErrorCode == NativeMethods.ERROR_ACCESS_DENIED)
				{
					throw new UnauthorizedAccessException("Access denied.");
				}
				else
				{
					registryKey = null;
				}
			}
			else
			{
				// The child is marked as a root only when this.state equals STATUS_ROOTKEY
				// exactly, that is a root without write access; a writeable root has state 6 and
				// gives false.
				registryKey = new RegistryKey(result, needWrite, (this.state == STATUS_ROOTKEY), this.remotekey);
				// Example: parent keyName HKEY_CURRENT_USER with adjusted name Software\Foo gives
				// child keyName HKEY_CURRENT_USER\Software\Foo. An empty name adds nothing, so the
				// child names the same key as its parent.
				string str = subKeyName != string.Empty ? "\\" + subKeyName : subKeyName;
				registryKey.keyName = this.keyName != null ? this.keyName + str : subKeyName;
				// For a root parent this.subKeyName is null, so the child's root-relative path is
				// just the adjusted name.
				registryKey.subKeyName = this.subKeyName != null ? this.subKeyName + str : subKeyName;
				registryKey.rootKeyName = this.rootKeyName;
				registryKey.openedSubkey = true;
			}
			return registryKey;
		}

		/// <summary>
		/// Same checks, demands and naming as the two-argument overload, but the caller supplies
		/// the native access mask. needWrite only sets the child's STATUS_WRITEACCESS bit, so a
		/// mask without write rights combined with needWrite true passes ValidateHandle(true) and
		/// then fails at the OS call.
		/// </summary>
		public RegistryKey OpenSubKey(string subKeyName, bool needWrite, int permission)
		{
			if (subKeyName == null)
			{
				throw new ArgumentNullException("subKeyName");
			}
			if (subKeyName.Length >= 255)
			{
				throw new ArgumentException(string.Format("The parameter {0} exceeds allowed length of 255 characters", subKeyName), "subKeyName");
			}
			this.ValidateHandle(false);
			subKeyName = this.AdjustName(subKeyName);
			if (this.remotekey == false)
			{
				System.Security.Permissions.RegistryPermission regPerms =
					new System.Security.Permissions.RegistryPermission(
						System.Security.Permissions.RegistryPermissionAccess.Read,
						this.keyName + "\\" + subKeyName + "\\."
					);
				
				regPerms.Demand();
			}
			else
			{
				System.Security.Permissions.SecurityPermission regPerms =
					new System.Security.Permissions.SecurityPermission(
						System.Security.Permissions.SecurityPermissionFlag.UnmanagedCode
					);
				regPerms.Demand();
			}

			nint result;
			int Win32ErrorCode = NativeMethods.RegOpenKeyEx(this.hKey, subKeyName, 0, permission, out result);

			RegistryKey registryKey = null;
			// The success path returns here; everything after it handles a failed open.
			if (Win32ErrorCode == NativeMethods.ERROR_SUCCESS && (result != INVALID_HANDLE_VALUE))
			{
				registryKey = new RegistryKey(result, needWrite, state == STATUS_ROOTKEY, this.remotekey);
				string str = subKeyName != string.Empty ? "\\" + subKeyName : subKeyName;
				registryKey.keyName = this.keyName != null ? this.keyName + str : subKeyName;
				registryKey.subKeyName = this.subKeyName != null ? this.subKeyName + str : subKeyName;
				registryKey.rootKeyName = this.rootKeyName;
				registryKey.openedSubkey = true;
				return registryKey;
			}
			//
			// Access denied?
			//
			if (Win32ErrorCode == NativeMethods.ERROR_ACCESS_DENIED)
			{
				throw new UnauthorizedAccessException("Access denied.");
			}
			else
			{
				registryKey = null;
			}
			return registryKey;
		}
		
		/// <summary>
		/// Guard called at the start of the operations below. A closed handle throws
		/// ObjectDisposedException. When needWrite is true, a key whose state lacks
		/// STATUS_WRITEACCESS throws UnauthorizedAccessException before any native call.
		/// </summary>
		internal void ValidateHandle(bool needWrite)
		{
			if (this.hKey == INVALID_HANDLE_VALUE)
			{
				throw new ObjectDisposedException("RegistryKey", "Operation is performed on a disposed key handle.");
			}
			else if ( needWrite && ((this.state & STATUS_WRITEACCESS) == 0) )
			{
				throw new UnauthorizedAccessException("There is no permission for the performing operation.");
			}
		}

		/// <summary>
		/// Returns true when the handle equals one of the seven predefined root handles; RenameKey
		/// uses it to refuse renaming a root.
		/// </summary>
		internal bool IsRootKey()
		{
			if (hKey == HKEY_CLASSES_ROOT)
			{
				return true;
			}
			else if (hKey == HKEY_CURRENT_CONFIG)
			{
				return true;
			}
			else if (hKey == HKEY_CURRENT_USER)
			{
				return true;
			}
			else if (hKey == HKEY_DYN_DATA )
			{
				return true;
			}
			else if (hKey == HKEY_LOCAL_MACHINE)
			{
				return true;
			}
			else if (hKey == HKEY_PERFORMANCE_DATA)
			{
				return true;
			}
			else if (hKey == HKEY_USERS)
			{
				return true;
			}
			return false;
		}

		/// <summary>
		/// 	<para>Closes this key.</para>
		/// </summary>
		public void Close()
		{
			// Same path as IDisposable.Dispose. Finalization can be suppressed because the handle
			// has already been released.
			this.Dispose(true);
			GC.SuppressFinalize(this);
		}

		/// <summary>
		/// 	<para>Releases all resources used by this <see cref="RegistryKey"/>.</para>
		/// </summary>
		void IDisposable.Dispose()
		{
			Dispose(true);
			GC.SuppressFinalize(this);
		}

		/// <summary>
		/// 	<para>Releases resources prior to garbage collection of this <see cref="RegistryKey"/>.</para>
		/// </summary>
		/// <param name="disposing"> flag indicates nonmanaged disposion should be performed</param>
		private void Dispose(bool disposing)
		{
			// Only the disposing path closes the handle; the finalizer passes false, so
			// RegCloseKey runs only from Close or Dispose. Setting hKey to INVALID_HANDLE_VALUE
			// makes a second Close do nothing.
			if (disposing && this.hKey != INVALID_HANDLE_VALUE)
			{
				NativeMethods.RegCloseKey(hKey);
				this.hKey = INVALID_HANDLE_VALUE;
			}
		}

		/// <summary>
		/// 	<para>Releases resources prior to garbage collection of this <see cref="RegistryKey"/>.</para>
		/// </summary>
		~RegistryKey()
		{
			this.Dispose(false);
		}

		/// <summary>
		/// Maps a predefined root handle, compared as a signed 64-bit value, to its index in
		/// hKeyNames and its root name, and wraps it as a writeable local root. Example: handle
		/// 0x80000001, read as -2147483647, selects index 1, HKEY_CURRENT_USER. Any other handle
		/// throws ArgumentException.
		/// </summary>
		internal static RegistryKey OpenBaseKey(nint hKey)
		{
			long hKeyIntegerValue = (long)hKey;
			int index = 0;
			string rootKeyName = null;

			switch (hKeyIntegerValue)
			{
				case -2147483648L: // 0x80000000
					index = 0;
					rootKeyName = "HKEY_CLASSES_ROOT";
					break;
				case -2147483647L: // 0x80000001
					index = 1;
					rootKeyName = "HKEY_CURRENT_USER";
					break;
				case -2147483646L: // 0x80000002
					index = 2;
					rootKeyName = "HKEY_LOCAL_MACHINE";
					break;
				case -2147483645L: // 0x80000003
					index = 3;
					rootKeyName = "HKEY_USERS";
					break;
				case -2147483644L: // 0x80000004
					index = 4;
					rootKeyName = "HKEY_PERFORMANCE_DATA";
					break;
				case -2147483643L: // 0x80000005
					index = 5;
					rootKeyName = "HKEY_CURRENT_CONFIG";
					break;
				case -2147483642L: // 0x80000006
					index = 6;
					rootKeyName = "HKEY_DYN_DATA";
					break;
				default:
					throw new System.ArgumentException("Invalid handle of the registry root key.");
					
			}
			// The root is created writeable and marked as a root, so its state is 6. Its
			// subKeyName stays null, which ShortName reports as an empty string.
			RegistryKey result = new RegistryKey(hKey, true, true, false);
			result.keyName = hKeyNames[index];
			result.rootKeyName = rootKeyName;
			return result;
		}

		/// <summary>
		/// Returns a SubKeyEnumerator that yields descendant paths relative to this key; see
		/// SubKeyEnumerator for the visiting order.
		/// </summary>
		public System.Collections.IEnumerator GetEnumerator()
		{
			return new RegistryKey.SubKeyEnumerator(this);
		}

		/// <summary>
		/// Declares kernel32 CreateFile under the name Create. CharSet.Auto selects the ANSI or
		/// wide entry point, and the System.IO enum values are passed as the raw integers of their
		/// parameters.
		/// </summary>
		internal class ExportFile
		{
			private const string KERNEL32 = "kernel32.dll";
			[DllImport(KERNEL32, EntryPoint = "CreateFile", CharSet = CharSet.Auto)]
			[System.Security.SuppressUnmanagedCodeSecurityAttribute()]
			public static extern nint Create(
				[In, MarshalAs(UnmanagedType.LPTStr)] string FileName,
				[In] int DesiredAccess,
				[In] FileAccess ShareMode,
				[In, Out] nint SecurityAttributes,
				[In] FileMode CreationDisposition,
				[In] int FlagsAndAttributes,
				[In] int hTemplateFile
			);
		}

		/// <summary>
		/// Clears the high four bits of the enum value and maps the remaining index 1 to 7 onto the
		/// RegistryDatabase root properties; any other index returns null. This order (2 is
		/// CurrentConfig, 3 is CurrentUser) differs from the handle order used by OpenBaseKey.
		/// </summary>
		internal static RegistryKey GetBaseKey(RegistryRootKey rootKey)
		{
			int hKeyType	= (int)rootKey;
			int index		= hKeyType & 0x0FFFFFFF;
			
			RegistryKey result = null;
			switch (index)
			{
			case 1:
				result = RegistryDatabase.ClassesRoot;
				break;
			case 2:
				result = RegistryDatabase.CurrentConfig;
				break;
			case 3:
				result = RegistryDatabase.CurrentUser;
				break;
			case 4:
				result = RegistryDatabase.LocalMachine;
				break;
			case 5:
				result = RegistryDatabase.Users;
				break;
			case 6:
				result = RegistryDatabase.DynData;
				break;
			case 7:
				result = RegistryDatabase.PerformanceData;
				break;
			}
			return result;
		}

		/// <summary>
		/// Same masking and index order as GetBaseKey, but returns the root name string; indexes
		/// outside 1 to 7 return null.
		/// </summary>
		internal static string GetRootKeyName(RegistryRootKey rootKey)
		{
			int hKeyType	= (int)rootKey;
			int index		= hKeyType & 0x0FFFFFFF;
			
			string result = null;
			switch (index)
			{
			case 1:
				result = "HKEY_CLASSES_ROOT";
				break;
			case 2:
				result = "HKEY_CURRENT_CONFIG";
				break;
			case 3:
				result = "HKEY_CURRENT_USER";
				break;
			case 4:
				result = "HKEY_LOCAL_MACHINE";
				break;
			case 5:
				result = "HKEY_USERS";
				break;
			case 6:
				result = "HKEY_DYN_DATA";
				break;
			case 7:
				result = "HKEY_PERFORMANCE_DATA";
				break;
			}
			return result;
		}

		/// <summary>
		/// Reverse lookup by name, case-insensitive with the invariant culture, so
		/// hkey_local_machine matches LocalMachine. It also recognizes HKEY_PERFORMANCE_NLSTEXT and
		/// HKEY_PERFORMANCE_TEXT. A null name throws ArgumentNullException and an unknown name
		/// throws ArgumentException.
		/// </summary>
		internal static RegistryRootKey GetRootKeyName(string baseKey)
		{
			if (baseKey == null)
			{
				throw new ArgumentNullException("baseKey");
			}
			else if (string.Compare(baseKey, "HKEY_LOCAL_MACHINE", true, CultureInfo.InvariantCulture) == 0)
			{
				return RegistryRootKey.LocalMachine;
			}
			else if (string.Compare(baseKey, "HKEY_USERS", true, CultureInfo.InvariantCulture) == 0)
			{
				return RegistryRootKey.Users;
			}
			else if (string.Compare(baseKey, "HKEY_PERFORMANCE_DATA", true, CultureInfo.InvariantCulture) == 0)
			{
				return RegistryRootKey.PerformanceData;
			}
			else if (string.Compare(baseKey, "HKEY_DYN_DATA", true, CultureInfo.InvariantCulture) == 0)
			{
				return RegistryRootKey.DynData;
			}
			else if (string.Compare(baseKey, "HKEY_CURRENT_CONFIG", true, CultureInfo.InvariantCulture) == 0)
			{
				return RegistryRootKey.CurrentConfig;
			}
			else if (string.Compare(baseKey, "HKEY_CLASSES_ROOT", true, CultureInfo.InvariantCulture) == 0)
			{
				return RegistryRootKey.ClassesRoot;
			}
			else if (string.Compare(baseKey, "HKEY_CURRENT_USER", true, CultureInfo.InvariantCulture) == 0)
			{
				return RegistryRootKey.CurrentUser;
			}
			else if (string.Compare(baseKey, "HKEY_PERFORMANCE_NLSTEXT", true, CultureInfo.InvariantCulture) == 0)
			{
				return RegistryRootKey.PerformanceNlsText;
			}
			else if (string.Compare(baseKey, "HKEY_PERFORMANCE_TEXT", true, CultureInfo.InvariantCulture) == 0)
			{
				return RegistryRootKey.PerformanceText;
			}
			else
			{
				throw new ArgumentException("Unspecified registry root key name.", "baseKey");
			}
		}

		/// <summary>
		/// Normalizes a subkey path: it strips leading backslashes, then drops empty segments left
		/// by doubled or trailing backslashes. Example: \Software\\Foo\ becomes Software\Foo. A
		/// name that contains only forward slashes is split on backslashes alone, so it comes back
		/// unchanged.
		/// </summary>
		internal string AdjustName(string subKeyName)
		{
			int index;
			System.CharEnumerator enumerator;

			// ignore leading backslashes
			if (subKeyName.IndexOf(@"\") >= 0)
			{
				index = 0;
				enumerator = subKeyName.GetEnumerator();

				// Counts the run of leading backslashes and stops at the first other character; a
				// name made only of backslashes becomes empty.
				for (; enumerator.MoveNext();)
				{
					if (enumerator.Current != '\\')
					{
						break;
					}
					checked { index++; }
				}
				subKeyName = subKeyName.Remove(0, index);
			}

			// A name with neither separator is returned as it is. The non-short-circuit &
			// evaluates both searches, but the result is the same as with &&.
			if ( (subKeyName.IndexOf('\\') == -1) & (subKeyName.IndexOf('/') == -1) )
			{
				return subKeyName;
			}
			string[]					values;
			System.Text.StringBuilder	stringb;
			int							item, lastIndex;

			values = subKeyName.Split(new char[] { '\\' });

			if (values.Length == 0)
			{
				return subKeyName;
			}

			stringb = new System.Text.StringBuilder();

			// Remove all the slashes which are not used in the path.
			for (item = 0; item < values.Length; item++)
			{
				if (values[item] != string.Empty)
				{
					stringb.Append(values[item] + @"\");
				}
			}
			// Remove the trailing "\\".
			lastIndex = stringb.Length - 1;
			if (stringb[lastIndex] == '\\')
			{
				stringb.Length = lastIndex;
			}
			return stringb.ToString();
		}

		/// <summary>
		/// 	<para>Gets the <see cref="RegistryKey"/>'s last write time.</para>
		/// </summary>
		/// <value>
		///    <para>A <see cref="System.DateTime"/>.</para>
		/// </value>
		public System.DateTime LastWriteTime
		{
			// Requests only the last-write FILETIME from RegQueryInfoKey and converts it to local
			// time through ConvertToDateTime; a nonzero code throws through EvaluateWin32Error.
			get
			{
				this.ValidateHandle(false);
				System.Runtime.InteropServices.FILETIME filetime;
				int Win32ErrorCode = NativeMethods.RegQueryInfoKey(this.hKey, null, null, IntPtr.Zero, 0, null, null, 0, null, null, null, out filetime);
				if (Win32ErrorCode != 0)
				{
					EvaluateWin32Error(Win32ErrorCode, null);
				}
				return ConvertToDateTime(ref filetime);
			}
		}

		/// <summary>
		/// Two native conversions: FILETIME to UTC SYSTEMTIME, then to local time using the current
		/// time zone, which is selected by passing a zero zone handle. The resulting DateTime has
		/// Kind Unspecified. If either step fails, Win32Exception is thrown with the last Win32
		/// error and its message.
		/// </summary>
		internal static DateTime ConvertToDateTime(ref System.Runtime.InteropServices.FILETIME fileTime)
		{
			NativeSystemTime sysTime = new NativeSystemTime();
			if (!NativeMethods.FileTimeToSystemTime(ref fileTime, sysTime))
			{
				int Win32ErrorCode	= System.Runtime.InteropServices.Marshal.GetLastWin32Error();
				string errMessage	= NativeErrorHelper.GetErrorMessage(Win32ErrorCode);
				throw new System.ComponentModel.Win32Exception(Win32ErrorCode, errMessage);
			}

			NativeSystemTime ntSysTime = new NativeSystemTime();
			if (!NativeMethods.SystemTimeToTzSpecificLocalTime(IntPtr.Zero, sysTime, ntSysTime))
			{
				int Win32ErrorCode	= System.Runtime.InteropServices.Marshal.GetLastWin32Error();
				string errMessage	= NativeErrorHelper.GetErrorMessage(Win32ErrorCode);
				throw new System.ComponentModel.Win32Exception(Win32ErrorCode, errMessage);
			}
			System.DateTime dateTime = new DateTime(ntSysTime.wYear, ntSysTime.wMonth, ntSysTime.wDay, ntSysTime.wHour, ntSysTime.wMinute, ntSysTime.wSecond, ntSysTime.wMilliseconds);

			return dateTime;
		}

		/// <summary>
		/// Fetches the subkey count, the value count and the local last-write time in one
		/// RegQueryInfoKey call.
		/// </summary>
		internal void QueryKeyInfoEx(out int subKeyCount, out int valueCount, out System.DateTime dateTime)
		{
			subKeyCount	= 0;
			valueCount	= 0;
			System.Runtime.InteropServices.FILETIME filetime;
			this.ValidateHandle(false);
			int Win32ErrorCode = NativeMethods.RegQueryInfoKey(this.hKey, null, null, IntPtr.Zero, out subKeyCount, null, null, out valueCount, null, null, null, out filetime);
			if (Win32ErrorCode != 0)
			{
				EvaluateWin32Error(Win32ErrorCode, null);
			}
			dateTime = ConvertToDateTime(ref filetime);
		}

		/// <summary>
		/// Same query as the overload above, but hands back the raw FILETIME without converting it
		/// to local time.
		/// </summary>
		internal void QueryKeyInfoEx(out int subKeyCount, out int valueCount, out FILETIME lpftLastWrite)
		{
			subKeyCount	= 0;
			valueCount	= 0;
			lpftLastWrite = new FILETIME();
			this.ValidateHandle(false);
			int Win32ErrorCode = NativeMethods.RegQueryInfoKey(this.hKey, null, null, IntPtr.Zero, out subKeyCount, null, null, out valueCount, null, null, null, out lpftLastWrite);
			if (Win32ErrorCode != 0)
			{
				EvaluateWin32Error(Win32ErrorCode, null);
			}
		}

		/// <summary>
		/// 	<para>Gets the count of subkeys.</para>
		/// </summary>
		/// <value>
		///     <para>An <see cref="int"/>.</para>
		/// </value>
		public int SubKeyCount
		{
			get
			{
				// Demands Read on keyName\. before validating the handle. QuerySubKeyNames sizes
				// its array from this count, and EnumerateKey and DeleteSubKey test it.
				System.Security.Permissions.RegistryPermission regPerms =
					new System.Security.Permissions.RegistryPermission(
						System.Security.Permissions.RegistryPermissionAccess.Read,
						keyName + "\\."
					);
				regPerms.Demand();
				this.ValidateHandle(false);
				int Win32ErrorCode;
				int subKeyCount = 0;
				int valueCount;
				Win32ErrorCode = NativeMethods.RegQueryInfoKey(this.hKey, null, null, IntPtr.Zero, out subKeyCount, null, null, out valueCount, null, null, null, null);
				if (Win32ErrorCode != 0)
				{
					EvaluateWin32Error(Win32ErrorCode, null);
				}
				return subKeyCount;
			}
		}

		/// <summary>
		/// 	<para>Gets the count of values.</para>
		/// </summary>
		/// <value>
		///    <para>A <see cref="int"/>.</para>
		/// </value>
		public int ValueCount
		{
			get
			{
				// Same query and checks as SubKeyCount, keeping the value count instead;
				// QueryValueNames sizes its array from it.
				System.Security.Permissions.RegistryPermission regPerms =
					new System.Security.Permissions.RegistryPermission(
						System.Security.Permissions.RegistryPermissionAccess.Read,
						keyName + "\\."
					);
				regPerms.Demand();
				this.ValidateHandle(false);
				int subKeyCount, valueCount;
				int Win32ErrorCode = NativeMethods.RegQueryInfoKey(this.hKey, null, null, IntPtr.Zero, out subKeyCount, null, null, out valueCount, null, null, null, null);
				if (Win32ErrorCode != 0)
				{
					EvaluateWin32Error(Win32ErrorCode, null);
				}
				return valueCount;
			}			
		}
		
		/// <summary>
		/// 	<para>Gets the all value names within the current key.</para>
		/// </summary>
		/// <value>
		///    <para>A <see cref="string"/> array.</para>
		/// </value>
		public string[] QueryValueNames()
		{
			System.Security.Permissions.RegistryPermission regPerms =
				new System.Security.Permissions.RegistryPermission(
					System.Security.Permissions.RegistryPermissionAccess.Read,
					keyName + "\\."
				);
			regPerms.Demand();
			this.ValidateHandle(false);
			// The result array is sized from ValueCount and then filled by index with
			// RegEnumValue. A count of zero returns an empty array without any enumeration call.
			int valueCountMax = this.ValueCount;
			string[] result = new string[valueCountMax];
			int index,
				size,
				err;
			StringBuilder stringb;
			if (valueCountMax > 0)
			{
				stringb = new StringBuilder(256);
				index	= 0;
				size	= 0;
				err		= 0;
				for (; index < valueCountMax; index++)
				{
					// size must be reset on each pass because RegEnumValue overwrites it with the
					// length of the name it returned. A name that does not fit the 256-character
					// buffer makes the call fail, and the method throws.
					size = stringb.Capacity;
					err = NativeMethods.RegEnumValue(this.hKey, index, stringb, ref size, IntPtr.Zero, null, null, null);
					if (err != 0)
					{
						EvaluateWin32Error(err, null);
					}
					result[index] = stringb.ToString();
				}
			}
			return result;
		}
		
		/// <summary>
		/// 	<para>Gets an array of the names of the sub keys.</para>
		/// </summary>
		/// <value>
		///    <para>A <see cref="string"/> array. </para>
		/// </value>
		public string[] QuerySubKeyNames()
		{
			System.Security.Permissions.RegistryPermission regPerms =
				new System.Security.Permissions.RegistryPermission(
					System.Security.Permissions.RegistryPermissionAccess.Read,
					keyName + "\\."
				);
			regPerms.Demand();
			this.ValidateHandle(false);
			// The array is sized from SubKeyCount and filled by index with RegEnumKeyEx; a key
			// with no children returns an empty array.
			int subKeyCountMax	= this.SubKeyCount;
			string[] result		= new string[subKeyCountMax];
			int index,
				size,
				err;
			StringBuilder stringb;
			if (subKeyCountMax > 0)
			{
				stringb = new StringBuilder(256);
				index	= 0;
				size	= 0;
				err		= 0;
				for (; index < subKeyCountMax; index++)
				{
					// Reset on each pass for the same reason as in QueryValueNames: the call
					// overwrites size with the returned name length.
					size = stringb.Capacity;
					err = NativeMethods.RegEnumKeyEx(this.hKey, index, stringb, ref size, null, null, null, null);
					if (err != 0)
					{
						EvaluateWin32Error(err, null);
					}
					result[index] = stringb.ToString();
				}
			}
			return result;
		}
		
		/// <summary>
		/// 	<para>Sets the specified value.</para>
		/// </summary>
		/// <param name="valueName"> a <see cref="string"/> that specified a value for storing subkey or value.</param>
		/// <param name="data"> a specified subkey or value to store.</param>
		/// <param name="dataType"> a specified <see cref="RegistryValueType"/>.</param>
		/// <exception cref="ArgumentException"> : <paramref name="data"/> does not match <paramref name="dataType"/>.</exception>
		public void SetValue(string valueName, object data, RegistryValueType dataType)
		{
			int cbData;
			int lpType;
			int err;
			int DWORD				= 0;
			string sz				= string.Empty;
			byte[] buffer	= null;

			// data must be non-null. valueName may be null, and the length check applies only to a
			// non-null name.
			if (data == null)
			{
				throw new ArgumentNullException("data");
			}
			else if (valueName != null && valueName.Length >= 255)
			{
				throw new ArgumentException("Too long value name.", "valueName");
			}
			// Write access on this instance is required before any native call is made.
			this.ValidateHandle(true);
			// For local keys, a probe with a null buffer decides which demand applies: an existing
			// value demands Read on keyName\valueName, and a new one demands Write on the same
			// path.
			if (remotekey == false)
			{
				err = NativeMethods.RegQueryValueEx(this.hKey, valueName, null, out lpType, buffer, out cbData);
				if (err == 0)
				{
					System.Security.Permissions.RegistryPermission p = new System.Security.Permissions.RegistryPermission(System.Security.Permissions.RegistryPermissionAccess.Read, keyName + @"\" + valueName);
					p.Demand();
				}
				else
				{
					System.Security.Permissions.RegistryPermission p = new System.Security.Permissions.RegistryPermission(System.Security.Permissions.RegistryPermissionAccess.Write, keyName + @"\" + valueName);
					p.Demand();
				}
			}
			else
			{
				System.Security.Permissions.SecurityPermission p = new System.Security.Permissions.SecurityPermission(System.Security.Permissions.SecurityPermissionFlag.UnmanagedCode);
				p.Demand();
			}
			int Win32ErrorCode = 0;
			// The enum's numeric value is compared with the native REG_ type constants, so the
			// RegistryValueType members must keep their native numbers.
			int type = (int)dataType;
			// Types up to REG_DWORD but REG_EXPAND_SZ, and REG_MULTI_SZ, are delegated to the
			// two-argument overload, which picks the stored type from the runtime type of data.
			if ((type <= NativeMethods.REG_DWORD && type != NativeMethods.REG_EXPAND_SZ) || type == NativeMethods.REG_MULTI_SZ)
			{
				this.SetValue(valueName, data);
				return;
			}
			else
			{
				Win32ErrorCode = 0;
				// A byte[] takes precedence over the requested type: it is written unchanged, with
				// the given type number.
				if (data is byte[])
				{
					buffer = (byte[])data;
				}
				else
				{
					// A byte[] is taken as is. Otherwise only an int, or a string with REG_LINK
					// or REG_EXPAND_SZ, is accepted.
					if (data.GetType() == typeof(int))
					{
						DWORD = (int)data;
					}
					else if ((data.GetType() == typeof(string)) && (type == 6 || type == NativeMethods.REG_EXPAND_SZ))
					{
						sz = (string)data;
					}
					else
					{
						throw new ArgumentException("Bad data type.", "data");
					}
				}

				// A byte[] is written as it is under every type.
				if (buffer != null)
				{
					// The private overload returns the native code instead of throwing, so the
					// check after the switch reports it.
					Win32ErrorCode = SetValue(valueName, buffer, type);
				}
				else switch (type)
				{
					case 6: // REG_LINK
					case NativeMethods.REG_EXPAND_SZ:
					{
						// REG_LINK and REG_EXPAND_SZ are written as UTF-16 with a byte count of
						// length times 2, so no terminator is included.
						Win32ErrorCode = NativeMethods.RegSetValueEx(hKey, valueName, 0, type, sz, (sz.Length * 2));
						break;
					}
					case 5: // REG_DWORD_BIG_ENDIAN
					{
						// Type 5 stores the most significant byte first.
						int[] Words = new int[] { System.Net.IPAddress.HostToNetworkOrder(DWORD) };
						Win32ErrorCode = NativeMethods.RegSetValueEx(hKey, valueName, 0, 5, Words, 4);
						break;
					}
					// These types take raw bytes only, so an int reaching here is refused.
					case 8: // REG_RESOURCE_LIST
					case 9: // REG_FULL_RESOURCE_DESCRIPTOR
					case 10: // REG_RESOURCE_REQUIREMENTS_LIST
					case 11: // REG_QWORD
					{
						throw new ArgumentException("Bad data type.", "data");
					}
				}
			}
			// Only a nonzero native code reaches EvaluateWin32Error, which always throws.
			if (Win32ErrorCode != 0)
			{
				EvaluateWin32Error(Win32ErrorCode, null);
			}
		}

		/// <summary>
		/// Writes buffer.Length bytes with the given type and returns the native code without
		/// interpreting it.
		/// </summary>
		private int SetValue(string valueName, byte[] buffer, int type)
		{
			return NativeMethods.RegSetValueEx(hKey, valueName, 0, type, buffer, buffer.Length);
		}

		/// <summary>
		/// Picks the stored type from the runtime type of data: byte[] is stored as REG_BINARY,
		/// string[] as REG_MULTI_SZ, int as REG_DWORD and string as REG_SZ; any other type throws
		/// ArgumentException. The typed overload above delegates here for those type numbers.
		/// </summary>
		public void SetValue(string valueName, object data)
		{
			int cbData;
			int Win32ErrorCode;
			int lpType = 0;
			if (data == null)
			{
				throw new ArgumentNullException("data");
			}
			else if (valueName != null && valueName.Length >= 255)
			{
				throw new ArgumentException(string.Format("{0} exceeds allowed length of 255 characters.", valueName), "valueName");
			}
			this.ValidateHandle(true);
			// Same existing-or-new permission probe as the typed overload.
			if (remotekey == false)
			{
				byte[] buffer = null;
				Win32ErrorCode = NativeMethods.RegQueryValueEx(hKey, valueName, null, out lpType, buffer, out cbData);
				if (Win32ErrorCode == 0)
				{
					System.Security.Permissions.RegistryPermission p = new System.Security.Permissions.RegistryPermission(System.Security.Permissions.RegistryPermissionAccess.Read, keyName + @"\" + valueName);
					p.Demand();
				}
				else
				{
					System.Security.Permissions.RegistryPermission p = new System.Security.Permissions.RegistryPermission(System.Security.Permissions.RegistryPermissionAccess.Write, keyName + @"\" + valueName);
					p.Demand();
				}
			}
			else
			{
				System.Security.Permissions.SecurityPermission p = new System.Security.Permissions.SecurityPermission(System.Security.Permissions.SecurityPermissionFlag.UnmanagedCode);
				p.Demand();
			}
			Win32ErrorCode = 0;
			if (data is System.Array)
			{
				if (data is byte[])
				{
					byte[] buffer = (byte[])data;
					Win32ErrorCode = NativeMethods.RegSetValueEx(this.hKey, valueName, 0, NativeMethods.REG_BINARY, buffer, buffer.Length);
				}
				else if (data is string[])
				{
					string[] sa = (string[])data;
					int j = 0, szSize = 0;
					byte[] aTmp = null;
					// specialCase is the one-byte-per-character mode. The byte budget szSize is
					// computed differently in each mode and is passed to RegSetValueEx below.
					bool specialCase	= defaultSysCharSize == 1;
					int cp				= NativeMethods.GetACP();
					Encoding code		= Encoding.GetEncoding(cp);
					if (specialCase)
					{
						for (; j < sa.Length; j++)
						{
							if (sa[j] == null)
							{
								throw new ArgumentException("Array contains null array field.", "data");
							}
							szSize += sa[j].Length + 2; // +2 since we escape each character by 0, and requires an additional terminating \0
						}
						// Example in this mode: {"ab","c"} gives (2+2) + (1+2) + 2 = 9.
						szSize += 2;
					}
					else
					{
						for (; j < sa.Length; j++)
						{
							if (sa[j] == null)
							{
								throw new ArgumentException("Array contains null array field.", "data");
							}
							szSize += code.GetByteCount(sa[j]) + 1; // each entry ends by \0, with an additional terminating \0
						}
						// Example: {"ab","c"} in a single-byte code page gives (2+1) + (1+1) + 1 =
						// 6. The call below passes 6 * 2 = 12 bytes, which is the UTF-16 size of
						// ab NUL c NUL NUL.
						szSize += 1;
					}
					j = 0;
					System.Text.StringBuilder strb = new StringBuilder(szSize);
					for (; j < sa.Length; j++)
					{
						if (specialCase)
						{
							char[] chArray = sa[j].ToCharArray();
							int lg = chArray.GetLength(0);
							// The buffer holds the characters at even offsets with zeros between
							// them, plus two trailing zero bytes. Example: "ab" becomes 61 00 62
							// 00 00 00, which a single-byte code page decodes into six characters:
							// a, NUL, b, NUL, NUL, NUL.
							aTmp = new byte[lg * 2 + 2];
							for (int i = 0; i < lg; i++)
							{
								// checked makes a character above 255 throw OverflowException
								// instead of being truncated.
								aTmp[i * 2] = checked((byte)chArray[i]);
							}
							aTmp[aTmp.GetUpperBound(0)] = 0;
							strb.Append(code.GetString(aTmp));
						}
						else
						{
							strb.Append(sa[j] + "\0");
						}
					}
					if (specialCase)
					{
						strb.Append("\0");
						string sz = strb.ToString();
						Win32ErrorCode = NativeMethods.RegSetValueEx(hKey, valueName, 0, NativeMethods.REG_MULTI_SZ, sz, szSize);
					}
					else
					{
						strb.Append("\0"); // terminating \0
						string sz = strb.ToString();
						Win32ErrorCode = NativeMethods.RegSetValueEx(hKey, valueName, 0, NativeMethods.REG_MULTI_SZ, sz, szSize * 2);
					}
				}
				else
				{
					throw new ArgumentException("Bad array type.", "data");
				}
			}
			else if (data.GetType() == typeof(int))
			{
				// Stored as four bytes in native byte order through a one-element int array.
				Win32ErrorCode = NativeMethods.RegSetValueEx(this.hKey, valueName, 0, NativeMethods.REG_DWORD, new int[] { (int)data }, 4);
			}
			else if (data is string)
			{
				string text = (string)data;
				if (defaultSysCharSize == 1) // on win9x
				{
					int cp				= NativeMethods.GetACP();
					Encoding code		= Encoding.GetEncoding(cp);
					// The copy adds one zero byte after the encoded text, but the length passed to
					// the call is buffer.Length, so that byte is not counted.
					byte[] buffer = code.GetBytes(text);
					byte[] aTmp			= new byte[buffer.Length + 1];
					System.Array.Copy(buffer, 0, aTmp, 0, buffer.Length);
					Win32ErrorCode = NativeMethods.RegSetValueEx(hKey, valueName, 0, NativeMethods.REG_SZ, aTmp, buffer.Length);
				}
				else
				{
					// UTF-16 text with a byte count of Length * 2, so no terminator is included;
					// for example "abc" writes 6 bytes.
					Win32ErrorCode = NativeMethods.RegSetValueEx(hKey, valueName, 0, NativeMethods.REG_SZ, text, (text.Length * 2));
				}
			}
			else
			{
				throw new ArgumentException("Bad data type.", "data");
			}
			if (Win32ErrorCode != 0)
			{
				EvaluateWin32Error(Win32ErrorCode, null);
			}
		}

		/// <summary>
		/// Probes the value with a null buffer to learn its type and byte size without reading the
		/// data; a missing value throws IOException through EvaluateWin32Error.
		/// </summary>
		internal int QueryTypeEx(string valueName, out int lpcbData)
		{
			int err;
			int lpType;
			byte[] buffer = null;
			this.ValidateHandle(false);
			err = NativeMethods.RegQueryValueEx(this.hKey, valueName, null, out lpType, buffer, out lpcbData);
			if (err != 0)
			{
				EvaluateWin32Error(err, null);
			}
			return lpType;
		}
		
		/// <summary>
		/// Never returns. Access denied becomes UnauthorizedAccessException and not found becomes
		/// IOException, both with message wrapped as the inner exception; any other code becomes
		/// Win32Exception with message appended to the system text. Callers place it at the end of
		/// error branches and rely on it throwing.
		/// </summary>
		internal static void EvaluateWin32Error(int hResult, string message)
		{
			string err = NativeErrorHelper.GetErrorMessage(hResult);
			if (hResult == NativeMethods.ERROR_ACCESS_DENIED)
			{
				throw new UnauthorizedAccessException(err, new Exception(message));
			}
			else if (hResult == NativeMethods.ERROR_FILE_NOT_FOUND)
			{
				throw new IOException(err, new Exception(message));
			}
			throw new Win32Exception(hResult, err + message);
		}

		/// <summary>
		/// Opens the subkey if it exists, otherwise creates it, and raises Disposition in both
		/// cases. When the key already exists, the handle from the existence probe is returned and
		/// no creation takes place.
		/// </summary>
		public RegistryKey CreateSubKey(string subKeyName)
		{
			RegistryKey registryKey		= null;
			nint result					= IntPtr.Zero;

			if (subKeyName == null)
			{
				throw new ArgumentNullException("subKeyName");
			}
			else if (subKeyName.Length >= 255)
			{
				throw new ArgumentException(string.Format("The specified subkey {0} exceeds allowed length of 255 characters.", subKeyName), "subKeyName");
			}
			// Write access on this instance is required even when the subkey already exists.
			this.ValidateHandle(true);
			subKeyName	= this.AdjustName(subKeyName);
			int Win32ErrorCode;
			int lpdwDisposition;
			if (!remotekey)
			{
				// This overload of QueryOnKeyExist opens with read, set-value and create-subkey
				// rights and returns false for any failure, including access denied, so such a key
				// is treated as missing and the code goes on to create it.
				if (!this.QueryOnKeyExist(subKeyName, true, out registryKey))
				{
					System.Security.Permissions.RegistryPermission permission =
						new System.Security.Permissions.RegistryPermission(
							RegistryPermissionAccess.Create,
							this.keyName + "\\" + subKeyName + "\\."
						);
					permission.Demand();
				}
				else
				{
					RegistryPermission permission = new System.Security.Permissions.RegistryPermission(
						RegistryPermissionAccess.Read, this.keyName + "\\" + subKeyName + "\\.");
					permission.Demand();
					// With a synchronizing object the handler is queued through BeginInvoke, and
					// the method returns without waiting for it.
					if (this.dispositionHandler != null)
					{
						RegistryCreationDispositionEventArgs args = new RegistryCreationDispositionEventArgs(CreationDisposition.Existing, this.keyName + @"\" + subKeyName);

						if (this.synchronizingObject != null)
						{
							object[] invokeArgs = new object[] { this, args };
							this.synchronizingObject.BeginInvoke(this.dispositionHandler, invokeArgs);
							return registryKey;
						}
						this.dispositionHandler(this, args);
					}
					return registryKey;
				}
			}
			else
			{
				SecurityPermission permission = new SecurityPermission(SecurityPermissionFlag.UnmanagedCode);
				permission.Demand();
			}
			// 0x20006: READ_CONTROL | KEY_CREATE_SUB_KEY | KEY_SET_VALUE
			Win32ErrorCode = NativeMethods.RegCreateKeyEx(hKey, subKeyName, 0, null,
					0,
					0x20006,
					IntPtr.Zero,
					out result,
					out lpdwDisposition
			);
			if (Win32ErrorCode == 0 && (result != INVALID_HANDLE_VALUE))
			{
				// The new key is writeable but never marked as root or remote, whatever this key
				// is.
				registryKey = new RegistryKey(result, true);
				if (this.dispositionHandler != null)
				{
					RegistryCreationDispositionEventArgs args;
					object[] invokeArgs;

					// The event is raised before the child's names are filled in; handlers get the
					// path from the event arguments.
					args = new RegistryCreationDispositionEventArgs(CreationDisposition.New, this.keyName + @"\" + subKeyName);
					if (this.synchronizingObject != null)
					{
						invokeArgs = new object[] { this, args };
						this.synchronizingObject.BeginInvoke(this.dispositionHandler, invokeArgs);
					}
					else
					{
						this.dispositionHandler(this, args);
					}
				}
				// Path composition is the same as in OpenSubKey.
				string sz		= subKeyName != string.Empty ? @"\" + subKeyName : subKeyName;
				registryKey.keyName		= this.keyName != null ? this.keyName + sz : subKeyName;
				registryKey.subKeyName	= this.subKeyName != null ? this.subKeyName + sz : subKeyName;
				registryKey.rootKeyName = this.rootKeyName;
				registryKey.openedSubkey = true;
				return registryKey;
			}
			// Reached only when creation failed. A zero code with an invalid handle skips the
			// throw and returns null.
			if (Win32ErrorCode != 0)
			{
				EvaluateWin32Error(Win32ErrorCode, null);
			}
			return registryKey;
		}

		/// <summary>
		/// 	<para>Deletes a specified key under this instance of the <see cref="RegistryKey"/>.</para>
		/// </summary>
		/// <param name="subKeyName">key name to delete</param>
		/// <exception cref="ArgumentNullException">subKeyName is a null reference.</exception>
		/// <exception cref="ArgumentException">Your attempt to delete a root key.</exception>
		/// <exception cref="ArgumentException">Your attempt to delete opened key name.</exception>
		/// <exception cref="InvalidOperationException">Cannot delete the specified subkey because has one or more descendant subkey.</exception>
		/// <exception cref="ObjectDisposedException">Not opened handle prior attempted call.</exception>
		public void DeleteSubKey(string subKeyName)
		{
			this.DeleteSubKey(subKeyName, true);
		}
		
		/// <summary>
		/// 	<para>Deletes a specified key under this instance of the <see cref="RegistryKey"/>.</para>
		/// </summary>
		/// <param name="subKeyName">key name to delete</param>
		/// <param name="throwOnMissingKey">if <b>true</b> raise the exception.</param>
		/// <exception cref="ArgumentNullException">subKeyName is a null reference.</exception>
		/// <exception cref="ArgumentException">Your attempt to delete a root key.</exception>
		/// <exception cref="ArgumentException">Your attempt to delete opened key name.</exception>
		/// <exception cref="InvalidOperationException">Cannot delete the specified subkey because has one or more descendant subkey.</exception>
		/// <exception cref="ObjectDisposedException">Not opened handle prior attempted call.</exception>
		public void DeleteSubKey(string subKeyName, bool throwOnMissingKey)
		{
			RegistryKey registryKey	= null;
			if (subKeyName == null)
			{
				throw new ArgumentNullException("subKeyName");
			}
			else if (subKeyName == string.Empty && ((this.state & STATUS_ROOTKEY) != 0))
			{
				throw new ArgumentException("Attempt to delete a root key.", "subKeyName");
			}
			subKeyName = this.AdjustName(subKeyName);
			// Refuses when this key's root-relative path equals the requested name, which is
			// relative to this key. The comparison is ordinal and case-sensitive.
			if (openedSubkey == true && this.subKeyName == subKeyName)
			{
				throw new ArgumentException(string.Format("Attempt to delete opened registry key {0}.", this.keyName), "subKeyName");
			}
			// ValidateHandle(true) runs after the argument checks, so argument errors are reported
			// even on a closed key.
			this.ValidateHandle(true);
			if (this.remotekey == false)
			{
				System.Security.Permissions.RegistryPermission regPerms = new System.Security.Permissions.RegistryPermission(System.Security.Permissions.RegistryPermissionAccess.Write, this.keyName + "\\" + subKeyName + "\\.");
				
				regPerms.Demand();
			}
			else
			{
				System.Security.Permissions.SecurityPermission regPerms = new System.Security.Permissions.SecurityPermission(System.Security.Permissions.SecurityPermissionFlag.UnmanagedCode);
				regPerms.Demand();
			}		
			// The probe opens the target with write rights, so a key that exists but cannot be
			// opened that way is treated as missing.
			if (!QueryOnKeyExist(subKeyName, true, out registryKey))
			{
				if (throwOnMissingKey)
				{
					throw new System.IO.IOException(string.Format("The specified key {0} is not a valid reference in the registry database.", this.keyName + @"\" + subKeyName));
				}
				return;
			}
			try
			{
				// Only a key without children is deleted here; DeleteSubKeyTree handles a key that
				// has subkeys.
				if (registryKey.SubKeyCount > 0)
				{
					throw new System.InvalidOperationException(string.Format("Cannot delete the specified subkey {0} because has one or more descendant subkey.", subKeyName));
				}
			}
			finally
			{
				// The probe handle is closed on both paths; the delete itself goes through
				// this.hKey by name.
				registryKey.Close();
				registryKey = null;
			}
			int Win32ErrorCode = NativeMethods.RegDeleteKey(this.hKey, subKeyName);
			// ERROR_FILE_NOT_FOUND at this point means the key disappeared after the existence
			// check.
			if (Win32ErrorCode == NativeMethods.ERROR_FILE_NOT_FOUND)
			{
				if (throwOnMissingKey)
				{
					throw new IOException(string.Format("The specified subkey {0} is not a valid reference in the registry database.", this.keyName + @"\" + subKeyName), Win32ErrorCode);
				}
			}
			if (Win32ErrorCode != 0)
			{
				EvaluateWin32Error(Win32ErrorCode, null);
			}
		}

		/// <summary>
		/// 	<para>Delete a subkey and any child subkeys recursively on sub key specified. </para>
		/// </summary>
		/// <param name="subKeyName"> the subkey name to delete.</param>
		/// <exception cref="ArgumentNullException">subKeyName is a null reference.</exception>
		/// <exception cref="ArgumentException">Your attempt to delete a root key.</exception>
		/// <exception cref="ArgumentException">Your attempt to delete opened key name.</exception>
		/// <exception cref="ObjectDisposedException">Not opened handle prior attempted call.</exception>
		public void DeleteSubKeyTree(string subKeyName)
		{
			if (subKeyName == null)
			{
				throw new ArgumentNullException("subKeyName");
			}
			else if (subKeyName == string.Empty && ((this.state & STATUS_ROOTKEY) != 0))
			{
				throw new ArgumentException("Attempt to delete a root key.", "subKeyName");
			}
			subKeyName = this.AdjustName(subKeyName);
			if (openedSubkey == true && this.subKeyName == subKeyName)
			{
				throw new ArgumentException(string.Format("Attempt to delete open registry key {0}.", this.keyName), "subKeyName");
			}
			this.ValidateHandle(true);
			if (this.remotekey == false)
			{
				System.Security.Permissions.RegistryPermission regPerms =
					new System.Security.Permissions.RegistryPermission(
						System.Security.Permissions.RegistryPermissionAccess.Write,
						this.keyName + "\\" + subKeyName + "\\."
					);
				regPerms.Demand();
			}
			else
			{
				System.Security.Permissions.SecurityPermission regPerms =
					new System.Security.Permissions.SecurityPermission(
							System.Security.Permissions.SecurityPermissionFlag.UnmanagedCode
				);
				regPerms.Demand();
			}
			// Opens the target with a mask that includes DELETE so that it can be enumerated; its
			// children are deleted before the target itself.
			nint hkResult		= IntPtr.Zero;
			// 0x30019: KEY_READ | DELETE
			int Win32ErrorCode	= NativeMethods.RegOpenKeyEx(this.hKey, subKeyName, 0, 0x30019, out hkResult);
			if (Win32ErrorCode == 0 && hkResult != INVALID_HANDLE_VALUE)
			{
				StringBuilder subName = new StringBuilder(256);
				// The loop always enumerates index 0: each recursive call removes that child, so
				// the next pass sees the next remaining child at index 0. When ERROR_NO_MORE_ITEMS
				// arrives, the now-empty target is deleted.
				while (Win32ErrorCode == 0)
				{
					int responseSize = subName.Capacity;
					// responseSize is reset on each pass because RegEnumKeyEx overwrites it with
					// the length of the returned name.
					Win32ErrorCode = NativeMethods.RegEnumKeyEx(hkResult, 0, subName, ref responseSize, null, null, null, null);
					//
					// ERROR_NO_MORE_ITEMS
					//
					if (Win32ErrorCode == NativeMethods.ERROR_NO_MORE_ITEMS) // 259 (0x103)
					{
						// The key is deleted only after enumeration reports no children left. A
						// failed delete throws, and the Deleted event fires only on success.
						Win32ErrorCode = NativeMethods.RegDeleteKey(hKey, subKeyName);
						if (Win32ErrorCode != 0)
						{
							// The enumeration handle is closed before the call that throws,
							// because EvaluateWin32Error does not return.
							NativeMethods.RegCloseKey(hkResult);
							EvaluateWin32Error(Win32ErrorCode, null);
						}
						if (this.removal != null)
						{
							RegistryEventArgs removalArgs = new RegistryEventArgs(subKeyName);
							if (this.synchronizingObject != null)
							{
								object[] objArray = new object[] { this, removalArgs };
								this.synchronizingObject.BeginInvoke(this.removal, objArray);
								break;
							}
							this.removal(this, removalArgs);
						}
						break;
					}
					// Any code other than 0 or ERROR_NO_MORE_ITEMS ends the loop without deleting
					// the target; the handle is still closed below.
					if (Win32ErrorCode == 0)
					{
						//
						// delete next child key, pass full path
						//
						DeleteSubKeyTree(subKeyName + @"\" + subName.ToString());
					}
				}
				NativeMethods.RegCloseKey(hkResult);
			}
			else
			{
				// A target that cannot be opened, including one that does not exist, throws here;
				// there is no option to ignore a missing tree.
				EvaluateWin32Error(Win32ErrorCode, null);
			}
		}

		/// <summary>
		/// 	<para>Deletes a specified value value name from the current key.</para>
		/// </summary>
		/// <param name="valueName"> a string identifying the value name to delete.</param>
		/// <exception cref="ArgumentNullException"> the name of Value is a null reference.</exception>
		public void DeleteValue(string valueName)
		{
			this.DeleteValue(valueName, true);
		}
		
		/// <summary>
		/// 	<para>Deletes a specified value value name from the current key.</para>
		/// </summary>
		/// <param name="valueName"> a string identifying the value name to delete.</param>
		/// <param name="throwOnMissingValue"> if <b>true</b> raise an exception.</param>
		/// <exception cref="ArgumentNullException"> the name of Value is a null reference.</exception>
		public void DeleteValue(string valueName, bool throwOnMissingValue)
		{
			// null is refused, but an empty string passes and names the unnamed default value of
			// the key.
			if (valueName == null)
			{
				throw new ArgumentNullException("valueName");
			}
			this.ValidateHandle(true);
			if (this.remotekey == false)
			{
				// The permission path names the value itself, so it has no trailing \. as the key
				// demands do.
				System.Security.Permissions.RegistryPermission regPerms = new System.Security.Permissions.RegistryPermission(System.Security.Permissions.RegistryPermissionAccess.Write, this.keyName + @"\" + valueName);
				regPerms.Demand();
			}
			else
			{
				System.Security.Permissions.SecurityPermission regPerms = new System.Security.Permissions.SecurityPermission(System.Security.Permissions.SecurityPermissionFlag.UnmanagedCode);
				regPerms.Demand();
			}
			int Win32ErrorCode = NativeMethods.RegDeleteValue(this.hKey, valueName);
			// A missing value throws only with throwOnMissingValue; any other error always throws.
			if (Win32ErrorCode == NativeMethods.ERROR_FILE_NOT_FOUND)
			{
				if (throwOnMissingValue)
				{
					throw new ArgumentException(string.Format("The specified value {0} is not a valid reference to a value in the registry database.", valueName), "valueName");
				}
			}
			else if (Win32ErrorCode != 0)
			{
				EvaluateWin32Error(Win32ErrorCode, null);
			}
		}
		
		/// <summary>
		/// Central reader. A first RegQueryValueEx with a null buffer returns the type and size,
		/// and a second call fills a buffer allocated according to that type. If the probe fails,
		/// it returns null, except for HKEY_PERFORMANCE_DATA. QueryValue, QueryOnValueExist and the
		/// typed Query methods build on it and treat null as a missing value.
		/// </summary>
		internal object QueryValueInternal(string valueName, out int lpType)
		{
			int Win32ErrorCode;
			int lpcbData;
			byte[] buffer = null;
			object result			= null;

			System.Security.Permissions.RegistryPermission regPerms =
				new System.Security.Permissions.RegistryPermission(
					System.Security.Permissions.RegistryPermissionAccess.Read,
					keyName + "\\" + valueName
				);
			regPerms.Demand();
			this.ValidateHandle(false);
			Win32ErrorCode = NativeMethods.RegQueryValueEx(this.hKey, valueName, null, out lpType, buffer, out lpcbData);
			// The size limit is checked before the error code, so an oversized report throws
			// SecurityException even when the probe also returned an error.
			if (lpcbData > MaxBufferLength)
			{
				throw new System.Security.SecurityException("The length of buffer necessary to allocate memory exceeds allowed value.");
			}
			if (Win32ErrorCode != 0)
			{
				Win32ErrorCode = 0;
				// Performance data gives no size in advance, so it is read into a buffer that
				// grows until the call stops returning ERROR_MORE_DATA.
				if (this.hKey == HKEY_PERFORMANCE_DATA)
				{
					// The first buffer is 32 bytes when the probe reported no size.
					int cbkData = lpcbData == 0 ? 32 : lpcbData;
					buffer = new byte[cbkData];
					while ((Win32ErrorCode = NativeMethods.RegQueryValueEx(this.hKey, valueName, null, out lpType, buffer, out lpcbData)) == NativeMethods.ERROR_MORE_DATA)
					{
						// Each step adds the gap between the reported size and the current buffer
						// size. Example: cbkData 32 and lpcbData 100 give 32 + 68 = 100. A
						// reported size of 20 with a 32-byte buffer still grows it to 44.
						cbkData += System.Math.Abs(lpcbData - cbkData);
						if (cbkData > MaxBufferLength)
						{
							throw new System.Security.SecurityException("The length of buffer necessary to allocate memory exceeds allowed value.");
						}
						buffer = new byte[cbkData];
					}
					if (Win32ErrorCode != 0)
					{
						string err = NativeErrorHelper.GetErrorMessage(Win32ErrorCode);
						throw new System.ComponentModel.Win32Exception(Win32ErrorCode, err);
					}
					// Performance data is returned as raw bytes, without any handling by type.
					result = buffer;
				}
				// For any other key a failed probe returns null, which callers read as a missing
				// value.
				return result;
			}
			// The ANSI code page decoder is used by the one-byte-per-character branches and by the
			// REG_MULTI_SZ splitting.
			int cp					= NativeMethods.GetACP();
			Encoding code			= Encoding.GetEncoding(cp);
			System.Text.StringBuilder strb;
			string expStr;
			StringBuilder expStrb;
			switch (lpType)
			{
				case NativeMethods.REG_SZ:
				{
					// In single-byte mode the last byte is dropped as the terminator before the
					// bytes are decoded.
					if (defaultSysCharSize == 1)
					{
						buffer = new byte[lpcbData];
						Win32ErrorCode = NativeMethods.RegQueryValueEx(this.hKey, valueName, null, out lpType, buffer, out lpcbData);
						result = code.GetString(buffer, 0, buffer.Length - 1);
					}
					else
					{
						// The builder is sized in characters from a byte count, so it has at least
						// twice the capacity the string needs.
						strb = new System.Text.StringBuilder(lpcbData);
						Win32ErrorCode = NativeMethods.RegQueryValueEx(this.hKey, valueName, null, out lpType, strb, out lpcbData);
						result = strb.ToString();
					}
					break;
				}
				case NativeMethods.REG_EXPAND_SZ:
				{
					if (defaultSysCharSize == 1)
					{
						buffer = new byte[lpcbData];
						Win32ErrorCode = NativeMethods.RegQueryValueEx(this.hKey, valueName, null, out lpType, buffer, out lpcbData);
						expStr = code.GetString(buffer, 0, buffer.Length - 1);
						// REG_EXPAND_SZ data is returned already expanded against the current
						// process's environment variables.
						result = System.Environment.ExpandEnvironmentVariables(expStr);
					}
					else
					{
						expStrb = new System.Text.StringBuilder(lpcbData);
						Win32ErrorCode = NativeMethods.RegQueryValueEx(this.hKey, valueName, null, out lpType, expStrb, out lpcbData);
						result = System.Environment.ExpandEnvironmentVariables(expStrb.ToString());
					}
					break;
				}
				case NativeMethods.REG_BINARY:
				{
					buffer = new byte[lpcbData];
					Win32ErrorCode = NativeMethods.RegQueryValueEx(this.hKey, valueName, null, out lpType, buffer, out lpcbData);
					result = buffer;
					break;
				}
				case NativeMethods.REG_DWORD:
				{
					// Four spare bytes keep ToInt32 within bounds even when the stored data is
					// shorter than four bytes.
					buffer = new byte[lpcbData + 4];
					Win32ErrorCode = NativeMethods.RegQueryValueEx(this.hKey, valueName, null, out lpType, buffer, out lpcbData);
					result = BitConverter.ToInt32(buffer, 0);
					break;
				}
				case 5: // REG_DWORD_BIG_ENDIAN
				{
					// Type 5 is returned as raw bytes; QueryDwordValue converts them to an int.
					buffer = new byte[lpcbData];
					Win32ErrorCode = NativeMethods.RegQueryValueEx(this.hKey, valueName, null, out lpType, buffer, out lpcbData);
					result = buffer;
					break;
				}
				case NativeMethods.REG_MULTI_SZ:
				{
					System.Collections.ArrayList list	= new ArrayList(10);
					if (defaultSysCharSize == 1) // On win98/ME
					{
						buffer = new byte[lpcbData];
						strb = new System.Text.StringBuilder(20);
						Win32ErrorCode = NativeMethods.RegQueryValueEx(this.hKey, valueName, null, out lpType, buffer, out lpcbData);
						int index = 0;
						int currentIndex;
						int totalLength = buffer.Length;
						// Each run of non-zero bytes that ends at a zero byte is decoded with the
						// ANSI code page and added to the list as one string.
						for (; index < totalLength; index = currentIndex + 1)
						{
							currentIndex = index;
							while ((currentIndex < totalLength) && (buffer[currentIndex] != 0))
							{
								currentIndex++;
							}
							if (currentIndex < totalLength)
							{
								if (strb.Length > 0)
								{
									char[] theChar = code.GetChars(new byte[] { buffer[index] });
									if (theChar[0] != '\0' || ((totalLength - index) <= 0))
									{
										list.Add(strb.ToString());
										strb = new System.Text.StringBuilder(20);
										continue;
									}
								}
								strb.Append(code.GetString(buffer, index, currentIndex - index));
								list.Add(strb.ToString());
								strb = new System.Text.StringBuilder(20);
							}
						}
					}
					else// 2 bytes per character
					{
						buffer = new byte[lpcbData];
						strb = new System.Text.StringBuilder(20);
						Win32ErrorCode = NativeMethods.RegQueryValueEx(this.hKey, valueName, null, out lpType, buffer, out lpcbData);
						int index = 0;
						int currentIndex;
						int totalLength = buffer.Length;
						byte[] charBytes = new byte[2];
						// Runs between zero bytes are decoded with the ANSI code page and appended
						// to the current string, and a zero byte pair ends it. Example: UTF-16 a
						// NUL b NUL NUL, stored as 61 00 62 00 00 00 00 00, appends a and b, the
						// pair at offset 4 adds "ab", and the remaining zero bytes add nothing, so
						// the result is {"ab"}.
						for (; index < totalLength; index = currentIndex + 1)
						{
							currentIndex = index;
							while ((currentIndex < totalLength) && (buffer[currentIndex] != 0))
							{
								currentIndex++;
							}
							if (currentIndex < totalLength)
							{
								if (strb.Length > 0)
								{
									// At the final byte there is no following byte to pair with,
									// so that byte is used for both halves.
									if (index < totalLength - 1)
									{
										charBytes[0]	= buffer[index];
										charBytes[1]	= buffer[index+1];
									}
									else
									{
										charBytes[0]	= buffer[index];
										charBytes[1]	= buffer[index];
									}
									if (BitConverter.ToChar(charBytes, 0) <= '\0' || ((totalLength - index) <= 0))
									{
										list.Add(strb.ToString());
										strb = new System.Text.StringBuilder(20);
										continue;
									}
								}
								strb.Append(code.GetString(buffer, index, currentIndex - index));
							}
						}
					}
					// The list is copied into a string[], so callers can cast the result directly.
					string[] array = new string [list.Count];
					list.CopyTo(array);
					result = array;
					break;
				}
				// These types, and any unknown type handled by default, are returned as the raw
				// byte array.
				case 0: // REG_NONE
				case 6: // REG_LINK
				case 8: // REG_RESOURCE_LIST
				case 9: // REG_FULL_RESOURCE_DESCRIPTOR
				case 10: // REG_RESOURCE_REQUIREMENTS_LIST
				case 11: // REG_QWORD
				{
					buffer = new byte[lpcbData];
					Win32ErrorCode = NativeMethods.RegQueryValueEx(this.hKey, valueName, null, out lpType, buffer, out lpcbData);
					result = buffer;
					break;
				}
				default:
				{
					buffer = new byte[lpcbData];
					Win32ErrorCode = NativeMethods.RegQueryValueEx(this.hKey, valueName, null, out lpType, buffer, out lpcbData);
					result = buffer;
					break;
				}
			}
			return result;
		}

		/// <summary>
		/// Same two-call pattern as QueryValueInternal, but it always returns bytes together with
		/// the stored type. In two-byte mode strings are re-encoded as UTF-16 without a terminator,
		/// and REG_EXPAND_SZ is expanded before being turned back into bytes, so the result can
		/// differ from the stored bytes.
		/// </summary>
		public byte[] QueryRawValue(string valueName, out RegistryValueType valueType)
		{
			int Win32ErrorCode;
			int valueLength;
			int lpType;
			byte[] buffer = null;

			System.Security.Permissions.RegistryPermission regPerms =
				new System.Security.Permissions.RegistryPermission(
					System.Security.Permissions.RegistryPermissionAccess.Read,
					keyName + "\\" + valueName
				);
			regPerms.Demand();
			this.ValidateHandle(false);
			Win32ErrorCode = NativeMethods.RegQueryValueEx(this.hKey, valueName, null, out lpType, buffer, out valueLength);
			if (valueLength > MaxBufferLength)
			{
				throw new System.Security.SecurityException("The length of buffer necessary to allocate in memory exceeds allowed value.");
			}
			// For keys other than performance data, a failed probe returns a null buffer.
			if (Win32ErrorCode != 0)
			{
				Win32ErrorCode = 0;
				if (this.hKey == HKEY_PERFORMANCE_DATA)
				{
					int cbkData = valueLength == 0 ? 32 : valueLength;
					buffer = new byte[cbkData];
					while ((Win32ErrorCode = NativeMethods.RegQueryValueEx(this.hKey, valueName, null, out lpType, buffer, out valueLength)) == NativeMethods.ERROR_MORE_DATA)
					{
						cbkData += System.Math.Abs(valueLength - cbkData);
						if (cbkData > MaxBufferLength)
						{
							throw new System.Security.SecurityException("The length of buffer necessary to allocate in memory exceeds allowed value.");
						}
						buffer = new byte[cbkData];
					}
					if (Win32ErrorCode != 0)
					{
						string err = NativeErrorHelper.GetErrorMessage(Win32ErrorCode);
						throw new System.ComponentModel.Win32Exception(Win32ErrorCode, err);
					}
				}
				valueType = (RegistryValueType)lpType;
				return buffer;
			}
			int cp					= NativeMethods.GetACP();
			Encoding code			= Encoding.GetEncoding(cp);
			System.Text.StringBuilder strb;
			string expStr;
			StringBuilder expStrb;
			switch (lpType)
			{
				case NativeMethods.REG_SZ:
				{
					if (defaultSysCharSize == 1)
					{
						buffer = new byte[valueLength];
						Win32ErrorCode = NativeMethods.RegQueryValueEx(this.hKey, valueName, null, out lpType, buffer, out valueLength);
					}
					else
					{
						strb = new System.Text.StringBuilder(valueLength);
						Win32ErrorCode = NativeMethods.RegQueryValueEx(this.hKey, valueName, null, out lpType, strb, out valueLength);
						// Encoding.Unicode yields two bytes per character with no terminator, so
						// "abc" returns 6 bytes.
						buffer = Encoding.Unicode.GetBytes(strb.ToString());
					}
					break;
				}
				case NativeMethods.REG_EXPAND_SZ:
				{
					if (defaultSysCharSize == 1)
					{
						buffer = new byte[valueLength];
						Win32ErrorCode = NativeMethods.RegQueryValueEx(this.hKey, valueName, null, out lpType, buffer, out valueLength);
						expStr = code.GetString(buffer, 0, buffer.Length - 1);
						expStr = System.Environment.ExpandEnvironmentVariables(expStr);
						buffer = code.GetBytes(expStr);
					}
					else
					{
						expStrb = new System.Text.StringBuilder(valueLength);
						Win32ErrorCode = NativeMethods.RegQueryValueEx(this.hKey, valueName, null, out lpType, expStrb, out valueLength);
						expStr = expStrb.ToString();
						expStr = System.Environment.ExpandEnvironmentVariables(expStr);
						buffer = Encoding.Unicode.GetBytes(expStr);
					}
					break;
				}
				case NativeMethods.REG_BINARY:
				{
					buffer = new byte[valueLength];
					Win32ErrorCode = NativeMethods.RegQueryValueEx(this.hKey, valueName, null, out lpType, buffer, out valueLength);
					break;
				}
				case NativeMethods.REG_DWORD:
				{
					// The array keeps its four spare bytes, so a 4-byte DWORD is returned as an
					// 8-byte array whose last four bytes are zero.
					buffer = new byte[valueLength + 4];
					Win32ErrorCode = NativeMethods.RegQueryValueEx(this.hKey, valueName, null, out lpType, buffer, out valueLength);
					break;
				}
				case 5: // REG_DWORD_BIG_ENDIAN
				{
					buffer = new byte[valueLength];
					Win32ErrorCode = NativeMethods.RegQueryValueEx(this.hKey, valueName, null, out lpType, buffer, out valueLength);
					break;
				}
				case NativeMethods.REG_MULTI_SZ:
				{
					if (defaultSysCharSize == 1) // On win98/ME
					{
						buffer = new byte[valueLength];
						Win32ErrorCode = NativeMethods.RegQueryValueEx(this.hKey, valueName, null, out lpType, buffer, out valueLength);
					}
					else
					{
						buffer = new byte[valueLength];
						Win32ErrorCode = NativeMethods.RegQueryValueEx(this.hKey, valueName, null, out lpType, buffer, out valueLength);
					}
					break;
				}
				case 0: // REG_NONE
				case 6: // REG_LINK
				case 8: // REG_RESOURCE_LIST
				case 9: // REG_FULL_RESOURCE_DESCRIPTOR
				case 10: // REG_RESOURCE_REQUIREMENTS_LIST
				case 11: // REG_QWORD
				{
					buffer = new byte[valueLength];
					Win32ErrorCode = NativeMethods.RegQueryValueEx(this.hKey, valueName, null, out lpType, buffer, out valueLength);
					break;
				}
				default:
				{
					buffer = new byte[valueLength];
					Win32ErrorCode = NativeMethods.RegQueryValueEx(this.hKey, valueName, null, out lpType, buffer, out valueLength);
					break;
				}
			}
			valueType = (RegistryValueType)lpType;
			return buffer;
		}

		/// <summary>
		/// 	<para>Gets the value name with specified data.</para>
		/// </summary>
		/// <param name="valueName"> a <see cref="string"/> that specified a value for storing subkey or value.</param>
		/// <returns>
		///		on success, returns the data on specified value; otherwise <b>null</b>.
		/// </returns>
		public object QueryValue(string valueName)
		{
			int valueType;
			return QueryValueInternal(valueName, out valueType);
		}
		
		/// <summary>
		/// 	<para>Queries for multiple valid entry names from value-retrieved data.</para>
		/// </summary>
		/// <returns>
		///		a <see cref="ValueEntry"/> array, each element consisted of a value name and data array of specified value name.
		/// </returns>
		public ValueEntry[] QueryMultipleValues()
		{
			// Reads every value of this key in one RegQueryMultipleValues call. Names come from
			// QueryValueNames, the shared buffer grows while the call returns ERROR_MORE_DATA, and
			// each entry's data is copied into its own array. A key with no values returns an
			// empty array, not null.
			ValueEntry[] result		= new ValueEntry[0];
			this.ValidateHandle(false);
			if (remotekey == false)
			{
				System.Security.Permissions.RegistryPermission regPerms = new System.Security.Permissions.RegistryPermission(System.Security.Permissions.RegistryPermissionAccess.Read, this.keyName + @"\" + this.subKeyName + @"\.");
				regPerms.Demand();
			}
			else
			{
				System.Security.Permissions.SecurityPermission regPerms = new System.Security.Permissions.SecurityPermission(System.Security.Permissions.SecurityPermissionFlag.UnmanagedCode);
				regPerms.Demand();
			}
			string[] valueNamesArray	= null;				
			if ((valueNamesArray = this.QueryValueNames()).Length == 0)
			{
				return result;
			}
			int valueCount	= valueNamesArray.Length;
			result			= new ValueEntry[valueCount];
			byte[] lpValueBuf	= null;
			int err				= 0;
			int size			= 0;
			// The NativeValent entries carry the names into the call, which fills in each entry's
			// length, pointer and type.
			NativeValent[] valents	= new NativeValent[valueCount];
			for (int i = 0; i < valueCount; i++)
			{
				valents[i].ve_valuename = valueNamesArray[i];
			}
			// The first call passes a null buffer with size 0 to learn the total size. size is
			// updated by each call, so the next buffer matches the reported total.
			while ((err = NativeMethods.RegQueryMultipleValues(this.hKey, valents, valueCount, lpValueBuf, ref size)) == NativeMethods.ERROR_MORE_DATA)
			{
				// limit the buffer to the allowed length per value
				if (size <= (MaxBufferLength * valueCount))
				{
					lpValueBuf = new byte[size];
				}
				else
				{
					throw new System.Security.SecurityException("The length of buffer necessary to allocate memory exceeds allowed value.");
				}
			}
			if (err != 0)
			{
				EvaluateWin32Error(err, null);
			}
			else
			{
				for (int i = 0; i < valueCount; i++)
				{
					byte[] data = new byte[valents[i].ve_valuelen];
					if (valents[i].ve_valuelen > 0)
					{
						// Each value's data is copied whole out of lpValueBuf through its pointer
						// (MemoryMarshaler's copies stop at MaxBufferSize). Zero-length values keep
						// an empty array.
						Marshal.Copy(valents[i].ve_valueptr, data, 0, valents[i].ve_valuelen);
					}
					// The native type number is cast directly to RegistryValueType.
					result[i] = new ValueEntry(valents[i].ve_valuename, data, (RegistryValueType)valents[i].ve_type);
				}
			}
			return result;
		}
		
		public bool QueryOnValueExist(string valueName)
		{
			int type;
			// Existence is judged by QueryValueInternal returning non-null, so this reads the
			// value data. An oversized value throws SecurityException instead of returning.
			return this.QueryValueInternal(valueName, out type) != null;
		}

		/// <summary>
		/// Opens the subkey and hands the open key back to the caller, who must close it. It
		/// returns false for any failure, including access denied, unlike the overloads below.
		/// </summary>
		internal bool QueryOnKeyExist(string subKeyName, bool needWrite, out RegistryKey registryKey)
		{			
			this.ValidateHandle(false);
			if (this.remotekey == false)
			{
				System.Security.Permissions.RegistryPermission regPerms =
					new System.Security.Permissions.RegistryPermission(System.Security.Permissions.RegistryPermissionAccess.Read,
						this.keyName + @"\" + subKeyName + @"\.");
				regPerms.Demand();
			}
			else
			{
				System.Security.Permissions.SecurityPermission regPerms = new System.Security.Permissions.SecurityPermission(System.Security.Permissions.SecurityPermissionFlag.UnmanagedCode);
				regPerms.Demand();
			}
			registryKey = null;
			// 0x2001F: KEY_READ | KEY_SET_VALUE | KEY_CREATE_SUB_KEY, 0x20019: KEY_READ
			int permissionGrant	= needWrite ? 0x2001F : 0x20019;
			nint result			= IntPtr.Zero;
			int Win32ErrorCode	= NativeMethods.RegOpenKeyEx(hKey, subKeyName, 0, permissionGrant, out result);
			bool isExist;
			string concatenatedName;
			if ( (Win32ErrorCode == NativeMethods.ERROR_SUCCESS) && (result != INVALID_HANDLE_VALUE) )
			{
				// The opened key gets STATUS_WRITEACCESS only from needWrite and is never marked
				// as root or remote.
				registryKey = new RegistryKey(result, needWrite);
				concatenatedName =  (subKeyName != string.Empty) ? (@"\" + subKeyName) : subKeyName;
				registryKey.keyName = (this.keyName != null) ? (this.keyName + concatenatedName) : subKeyName;
				registryKey.subKeyName = (this.subKeyName != null) ? (this.subKeyName + concatenatedName) : subKeyName;
				registryKey.rootKeyName = this.rootKeyName;
				registryKey.openedSubkey = true;
				isExist	= true;
			}
			else
			{
				isExist = false;
			}
			return isExist;
		}

		/// <summary>
		/// Read-only probe. Access denied counts as existing but leaves registryKey null, so
		/// callers must check both the result and the key.
		/// </summary>
		internal bool QueryOnKeyExist(string subKeyName, out RegistryKey registryKey)
		{
			this.ValidateHandle(false);
			if (remotekey == false)
			{
				System.Security.Permissions.RegistryPermission regPerms =
					new System.Security.Permissions.RegistryPermission(
						System.Security.Permissions.RegistryPermissionAccess.Read,
						this.keyName + @"\" + subKeyName + @"\.");
				regPerms.Demand();
			}
			else
			{
				System.Security.Permissions.SecurityPermission regPerms =
					new System.Security.Permissions.SecurityPermission(System.Security.Permissions.SecurityPermissionFlag.UnmanagedCode);
				regPerms.Demand();
			}
			registryKey = null;
			int permissionGrant	= 0x20019; // KEY_READ
			nint result			= IntPtr.Zero;
			int Win32ErrorCode	= NativeMethods.RegOpenKeyEx(this.hKey, subKeyName, 0, permissionGrant, out result);
			bool isExist;
			string concatenatedName;
			if ( (Win32ErrorCode == NativeMethods.ERROR_SUCCESS) && (result != INVALID_HANDLE_VALUE) )
			{
				registryKey = new RegistryKey(result, false);
				concatenatedName = (subKeyName != string.Empty) ? (@"\" + subKeyName) : subKeyName;
				registryKey.keyName = (this.keyName != null) ? (this.keyName + concatenatedName) : subKeyName;
				registryKey.subKeyName = (this.subKeyName != null) ? (this.subKeyName + concatenatedName) : subKeyName;
				registryKey.rootKeyName = this.rootKeyName;
				registryKey.openedSubkey = true;
				isExist = true;
			}
			else if (Win32ErrorCode == NativeMethods.ERROR_ACCESS_DENIED)
			{
				isExist = true;
			}
			else
			{
				isExist = false;
			}
			return isExist;
		}

		/// <summary>
		/// Same as the read-only probe but with a caller-supplied access mask. The wrapper is
		/// created without STATUS_WRITEACCESS whatever the mask grants.
		/// </summary>
		internal bool QueryOnKeyExist(string subKeyName, out RegistryKey registryKey, int access)
		{
			this.ValidateHandle(false);
			if (remotekey == false)
			{
				System.Security.Permissions.RegistryPermission regPerms =
					new System.Security.Permissions.RegistryPermission(
						System.Security.Permissions.RegistryPermissionAccess.Read,
						this.keyName + @"\" + subKeyName + @"\.");
				regPerms.Demand();
			}
			else
			{
				System.Security.Permissions.SecurityPermission regPerms =
					new System.Security.Permissions.SecurityPermission(System.Security.Permissions.SecurityPermissionFlag.UnmanagedCode);
				regPerms.Demand();
			}
			registryKey = null;
			nint result			= IntPtr.Zero;
			int Win32ErrorCode	= NativeMethods.RegOpenKeyEx(this.hKey, subKeyName, 0, access, out result);
			bool isExist;
			string concatenatedName;
			if ( (Win32ErrorCode == NativeMethods.ERROR_SUCCESS) && (result != INVALID_HANDLE_VALUE) )
			{
				registryKey = new RegistryKey(result, false);
				concatenatedName = (subKeyName != string.Empty) ? (@"\" + subKeyName) : subKeyName;
				registryKey.keyName = (this.keyName != null) ? (this.keyName + concatenatedName) : subKeyName;
				registryKey.subKeyName = (this.subKeyName != null) ? (this.subKeyName + concatenatedName) : subKeyName;
				registryKey.rootKeyName = this.rootKeyName;
				registryKey.openedSubkey = true;
				isExist = true;
			}
			else if (Win32ErrorCode == NativeMethods.ERROR_ACCESS_DENIED)
			{
				isExist = true;
			}
			else
			{
				isExist = false;
			}
			return isExist;
		}

		/// <summary>
		/// Public yes-or-no check: it opens with read and write rights and closes the handle
		/// immediately. Access denied counts as existing.
		/// </summary>
		public bool QueryOnKeyExist(string subKeyName)
		{
			this.ValidateHandle(false);
			bool isExist		= false;
			if (this.remotekey == false)
			{
				System.Security.Permissions.RegistryPermission regPerms =
					new System.Security.Permissions.RegistryPermission(
						System.Security.Permissions.RegistryPermissionAccess.Read,
						this.keyName + @"\" + subKeyName + @"\.");
				regPerms.Demand();
			}
			else
			{
				System.Security.Permissions.SecurityPermission regPerms = new System.Security.Permissions.SecurityPermission(System.Security.Permissions.SecurityPermissionFlag.UnmanagedCode);
				regPerms.Demand();
			}
			// KEY_READ | KEY_SET_VALUE | KEY_CREATE_SUB_KEY
			int permissionGrant	= 0x2001F;
			nint result			= IntPtr.Zero;
			int Win32ErrorCode	= NativeMethods.RegOpenKeyEx(this.hKey, subKeyName, 0, permissionGrant, out result);
			if ( (Win32ErrorCode == NativeMethods.ERROR_SUCCESS) && (result != INVALID_HANDLE_VALUE) )
			{
				isExist = true;
			}
			else if (Win32ErrorCode == NativeMethods.ERROR_ACCESS_DENIED)
			{
				isExist = true;
			}
			// result starts as IntPtr.Zero, so a handle is closed only when the open produced one.
			if (result != IntPtr.Zero)
			{
				NativeMethods.RegCloseKey(result);
			}
			return isExist;
		}

		/// <summary>
		/// 	<para>Gets the string with the specified value name.</para>
		/// </summary>
		/// <param name="valueName"> a <see cref="string"/> that specified a value for storing subkey or value.</param>
		/// <returns> a string of the specified value.</returns>
		/// <exception cref="IOException"> Specified value has no valid reference to the current key.</exception>
		/// <exception cref="InvalidOperationException"> Cannot parse value that does not match method's return type.</exception>
		public string QueryStringValue(string valueName)
		{
			// Only REG_SZ is accepted. REG_EXPAND_SZ throws InvalidOperationException here;
			// QueryExpandedStringValue handles it.
			string result	= null;
			int type;
			object data		= QueryValueInternal(valueName, out type);
			if (data == null)
			{
				throw new System.IO.IOException("Specified value has no valid reference to the current key.");
			}
			else if (type != NativeMethods.REG_SZ)
			{
				throw new System.InvalidOperationException("Cannot parse value that does not match method's return type.");
			}
			else
			{
				result = data.ToString();
			}
			return result;
		}
		
		/// <summary>
		/// 	<para>Gets the string with the specified value name.</para>
		/// </summary>
		/// <param name="valueName"> a <see cref="string"/> that specified a value for storing subkey or value.</param>
		/// <returns> a string of the specified value.</returns>
		/// <exception cref="IOException"> Specified value has no valid reference to the current key.</exception>
		/// <exception cref="InvalidOperationException"> Cannot parse value that does not match method's return type.</exception>
		public string QueryExpandedStringValue(string valueName)
		{
			// Accepts REG_SZ and REG_EXPAND_SZ; expansion has already been done by
			// QueryValueInternal.
			string result	= null;
			int type;
			object data		= QueryValueInternal(valueName, out type);
			if (data == null)
			{
				throw new System.IO.IOException("Specified value has no valid reference to the current key.");
			}
			else if (type != NativeMethods.REG_SZ && type != NativeMethods.REG_EXPAND_SZ)
			{
				throw new System.InvalidOperationException("Cannot parse value that does not match method's return type.");
			}
			else
			{
				result = data.ToString();
			}
			return result;
		}
		
		/// <summary>
		/// 	<para>Gets the multi-valued string with the specified value name.</para>
		/// </summary>
		/// <param name="valueName"> a <see cref="string"/> that specified a value for storing subkey or value.</param>
		/// <returns> an array of the multi-valued string of the specified value.</returns>
		/// <exception cref="IOException"> Specified value has no valid reference to the current key.</exception>
		/// <exception cref="InvalidOperationException"> Cannot parse value that does not match method's return type.</exception>
		public string[] QueryMultiStringValue(string valueName)
		{
			// A missing value throws IOException. The cast is valid because QueryValueInternal
			// returns a string[] for REG_MULTI_SZ.
			string[] result	= null;
			int type;
			object data		= QueryValueInternal(valueName, out type);
			if (data == null)
			{
				throw new System.IO.IOException("Specified value has no valid reference to the current key.");
			}
			else if (type != NativeMethods.REG_MULTI_SZ)
			{
				throw new System.InvalidOperationException("Cannot parse value that does not match method's return type.");
			}
			result = (string[])data;
			return result;
		}
		
		/// <summary>
		/// 	<para>Gets the dword value with the specified value name.</para>
		/// </summary>
		/// <param name="valueName"> a <see cref="string"/> that specified a value for storing subkey or value.</param>
		/// <returns> a dword value of the specified value.</returns>
		/// <exception cref="IOException"> Specified value has no valid reference to the current key.</exception>
		/// <exception cref="InvalidOperationException"> Cannot parse value that does not match method's return type.</exception>
		public int QueryDwordValue(string valueName)
		{
			// Accepts REG_DWORD and type 5 and converts each to a host-order int; a missing value
			// throws IOException.
			int result	= 0;
			int type;
			object data		= QueryValueInternal(valueName, out type);
			if (data == null)
			{
				throw new System.IO.IOException("Specified value has no valid reference to the current key.");
			}
			else if (type != 5 && type != NativeMethods.REG_DWORD)
			{
				throw new System.InvalidOperationException("Cannot parse value that does not match method's return type.");
			}
			// Type 5 data comes back as raw bytes, most significant byte first.
			if (type == 5) // REG_DWORD_BIG_ENDIAN
			{
				// Example: a type 5 value stored as bytes 01 02 03 04 reads as 0x04030201 on a
				// little-endian machine, and NetworkToHostOrder turns it back into 0x01020304.
				byte[] num = data as byte[];
				result = System.Net.IPAddress.NetworkToHostOrder(BitConverter.ToInt32(num, 0));
			}
			else
			{
				// REG_DWORD data is already a boxed int; the string round-trip yields the same
				// number, negative values included.
				result = int.Parse(data.ToString());
			}
			return result;
		}
		
		/// <summary>
		/// 	<para>Gets the binary value with the specified value name.</para>
		/// </summary>
		/// <param name="valueName"> a <see cref="string"/> that specified a value for storing subkey or value.</param>
		/// <returns> an array of binary value of the specified value.</returns>
		/// <exception cref="IOException"> Specified value has no valid reference to the current key.</exception>
		/// <exception cref="InvalidOperationException"> Cannot parse value that does not match method's return type.</exception>
		public byte[] QueryBinaryValue(string valueName)
		{
			byte[] result	= null;
			int type;
			// Only REG_BINARY passes. Type 5 and the other raw types are refused even though they
			// are also returned as bytes.
			object data		= QueryValueInternal(valueName, out type);
			if (data == null)
			{
				throw new System.IO.IOException("Specified value has no valid reference to the current key.");
			}
			else if (type != NativeMethods.REG_BINARY)
			{
				throw new System.InvalidOperationException("Cannot parse value that does not match method's return type.");
			}
			result = (byte[])data;
			return result;
		}
		
		/// <summary>
		/// 	<para>Gets the type of specified value name.</para>
		/// </summary>
		/// <param name="valueName"> a <see cref="string"/> that specified a value for storing subkey or value.</param>
		/// <returns>
		///		one of the Win32 registry value type constants that was defined.
		/// </returns>
		/// <exception cref="InvalidOperationException"> Cannot parse value that does not match method's return type <see cref="RegistryValueType"/>.</exception>
		public RegistryValueType QueryValueType(string valueName)
		{
			int type;
			// Reads the value through QueryValueInternal only to learn its type; a number outside
			// RegistryValueType throws InvalidOperationException.
			object data = QueryValueInternal(valueName, out type);
			if (!System.Enum.IsDefined(typeof(RegistryValueType), type))
			{
				throw new System.InvalidOperationException("Matched unknown registry value type.");
			}
			return (RegistryValueType)type;
		}
		
		/// <summary>
		/// Copies this key's values and all of its descendants, with their values, under
		/// registryKey. The paths from RegistryKeyList are treated as root-relative: the entry
		/// equal to ShortName is this key, and its values go straight into registryKey.
		/// </summary>
		public void CopyTo(RegistryKey registryKey)
		{
			if(registryKey == null)
			{
				throw new System.ArgumentNullException("registryKey");
			}
			this.ValidateHandle(false);
			// A separate root handle lets subkeys be opened by root-relative path; it is closed in
			// the outer finally block.
			RegistryKey hOpenedKey	= RegistryDatabase.OpenBaseKey(RootKeyName);
			try
			{
				RegistryKeyList keys	= new RegistryKeyList(hOpenedKey, ShortName);
				RegistryKeyEnumeratorEx enumerator	= keys.GetEnumerator();
				ValueEntry[] lpData				= null;
				while (enumerator.MoveNext())
				{
					if (enumerator.Current == ShortName)
					{
						lpData = this.QueryMultipleValues();
						foreach (ValueEntry valueEntry in lpData)
						{
							registryKey.SetValue(valueEntry.Name, valueEntry.Data, valueEntry.Type);
						}
						// Flush applies only to the target key itself; values copied into
						// descendants are not flushed here.
						registryKey.Flush();
					}
					else
					{
						RegistryKey hDest	= null;
						RegistryKey hKey 	= null;
						try
						{
							// Removing the ShortName prefix gives a path relative to the target.
							// Example: ShortName Software\A and current path Software\A\B\C give
							// B\C, which is created or opened under registryKey.
							string currentName	= enumerator.Current.Replace(ShortName + @"\", string.Empty);
							// 0xF003F: KEY_ALL_ACCESS
							if (registryKey.QueryOnKeyExist(currentName, out hDest, 0xF003F) == false)
							{
								// A missing target path is created with CreateSubKey on
								// registryKey, which raises the destination key's Disposition
								// handlers, not this key's.
								hDest = registryKey.CreateSubKey(currentName);
							}
							else
							{
								// The key the check opened is read-only, so it is closed and opened again for writing.
								if (hDest != null)
								{
									hDest.Close();
								}
								hDest = registryKey.OpenSubKey(currentName, true, 0xF003F);
							}
							// The source subkey is opened read-only from the separate root by its
							// root-relative path.
							hKey = hOpenedKey.OpenSubKey(enumerator.Current);
							lpData = hKey.QueryMultipleValues();
							foreach (ValueEntry valueEntry in lpData)
							{
								hDest.SetValue(valueEntry.Name, valueEntry.Data, valueEntry.Type);
							}
						}
						catch (Exception exn)
						{
							// Each descendant failure is reported through CopyFailed, and the loop
							// continues with the next path. Failures while copying this key's own
							// values are outside this try block and end the copy.
							if (this.errorHandler != null)
							{
								RegistryCopyExceptionEventArgs args = new RegistryCopyExceptionEventArgs(enumerator.Current, exn);

								if (this.synchronizingObject != null)
								{
									object[] invokeArgs = new object[] { this, args };
									this.synchronizingObject.BeginInvoke(this.errorHandler, invokeArgs);
								}
								else
								{
									this.errorHandler(this, args);
								}
							}
						}
						finally
						{
							// Both handles are closed on every iteration, whether or not that path
							// was copied.
							if (hDest != null)
							{
								hDest.Close();
							}
							if (hKey != null)
							{
								hKey.Close();
							}
						}
					}
				}
			}
			finally
			{
				if (hOpenedKey != null)
				{
					hOpenedKey.Close();
				}
			}
		}

		/// <summary>
		/// Variant used by RenameKey. It runs the same walk as CopyTo but without CopyFailed
		/// handling, so the first failure propagates. It also stops with InvalidOperationException
		/// once the watcher reports a change to this key during the copy.
		/// </summary>
		private void CopyToInternal(RegistryKey registryKey)
		{
			if(registryKey == null)
			{
				throw new System.ArgumentNullException("registryKey");
			}
			this.ValidateHandle(false);
			RegistryKey hOpenedKey					= RegistryDatabase.OpenBaseKey(RootKeyName);
			// The watcher is set up before the walk begins.
			RegistryKey.EventEavesDropper fileWatchEvent = new RegistryKey.EventEavesDropper(this);
			try
			{
				RegistryKeyList keys	= new RegistryKeyList(hOpenedKey, ShortName);
				RegistryKeyEnumeratorEx enumerator	= keys.GetEnumerator();
				ValueEntry[] lpData				= null;
				while (enumerator.MoveNext())
				{
					// The flag is checked once per enumerated path, so a change is noticed at the
					// next step of the walk.
					if (fileWatchEvent.RegistryChanged)
					{
						throw new System.InvalidOperationException("The registry key have changed while renaming not finished yet.");
					}
					if (enumerator.Current == ShortName)
					{
						lpData = this.QueryMultipleValues();
						foreach (ValueEntry valueEntry in lpData)
						{
							registryKey.SetValue(valueEntry.Name, valueEntry.Data, valueEntry.Type);
						}
						registryKey.Flush();
					}
					else
					{
						RegistryKey hDest	= null;
						RegistryKey hKey 	= null;
						try
						{
							string currentName	=  enumerator.Current.Replace(ShortName + @"\", string.Empty);
							// 0xF003F: KEY_ALL_ACCESS
							if (registryKey.QueryOnKeyExist(currentName, out hDest, 0xF003F) == false)
							{
								hDest = registryKey.CreateSubKey(currentName);
							}
							else
							{
								// The key the check opened is read-only, so it is closed and opened again for writing.
								if (hDest != null)
								{
									hDest.Close();
								}
								hDest = registryKey.OpenSubKey(currentName, true, 0xF003F);
							}
							hKey = hOpenedKey.OpenSubKey(enumerator.Current);
							lpData = hKey.QueryMultipleValues();
							foreach (ValueEntry valueEntry in lpData)
							{
								hDest.SetValue(valueEntry.Name, valueEntry.Data, valueEntry.Type);
							}
						}
						finally
						{
							if (hDest != null)
							{
								hDest.Close();
							}
							if (hKey != null)
							{
								hKey.Close();
							}
						}
					}
				}
			}
			finally
			{
				if (fileWatchEvent != null)
				{
					fileWatchEvent = null;
				}
				if (hOpenedKey != null)
				{
					hOpenedKey.Close();
				}
			}
		}

		/// <summary>
		/// 	<para>Renames the name of the registry key.</para>
		/// </summary>
		/// <param name="newName"> a <see cref="string"/> that specified a new key name for storing subkey thats specified. </param>
		public void RenameKey(string newName)
		{
			if (newName == null)
			{
				throw new ArgumentNullException("newName");
			}
			else if (newName == string.Empty)
			{
				throw new ArgumentException("The key's new name is not properly specified.", "newName");
			}
			// A root key is refused before any registry change is made.
			if (this.IsRootKey())
			{
				throw new InvalidOperationException("Cannot rename registry root key.");
			}
			// newName is resolved relative to the root, not to this key's parent: for a key at
			// Software\A, RenameKey("B") creates B directly under the root.
			RegistryKey hOpenedKey	= RegistryDatabase.OpenBaseKey(RootKeyName);
			RegistryKey registryKey	= null;
			// The root handle is closed explicitly before throwing, because the try block whose
			// finally closes it has not been entered yet.
			if (hOpenedKey.QueryOnKeyExist(newName))
			{
				hOpenedKey.Close();
				throw new InvalidOperationException(string.Format("The registry key with name {0} already exists.", newName));
			}
			try
			{
				// The new key is created under the root and receives the copy; the old subtree is
				// then removed with DeleteSubKeyTree(ShortName).
				registryKey = hOpenedKey.CreateSubKey(newName);
				if (registryKey == null)
				{
					throw new System.InvalidOperationException("Could not create a backup key.");
				}
				// sub-entries
				CopyToInternal(registryKey);
				hOpenedKey.DeleteSubKeyTree(ShortName);
			}
			catch
			{
				// Any failure in the try block removes the newName tree and rethrows.
				hOpenedKey.DeleteSubKeyTree(newName);
				throw;
			}
			finally
			{
				if (registryKey != null)
				{
					registryKey.Close();
				}
				if (hOpenedKey != null)
				{
					hOpenedKey.Close();
				}
			}
		}

		/// <summary>
		/// 	<para>Renames the value name of the registry key by another name.</para>
		/// </summary>
		/// <param name="oldName"> the old <see cref="string"/> that specified value name of the registry key.</param>
		/// <param name="newName"> the new <see cref="string"/> that specified value name of the registry key.</param>
		/// <exception cref="ArgumentException"> The specified value name already exists under the current key.</exception>
		public void RenameValue(string oldName, string newName)
		{
			this.RenameValue(oldName, newName, false);
		}
		
		/// <summary>
		/// 	<para>Renames the value name of the registry key by another name.</para>
		/// </summary>
		/// <param name="oldName"> the old <see cref="string"/> that specified value name of the registry key.</param>
		/// <param name="newName"> the new <see cref="string"/> that specified value name of the registry key.</param>
		/// <param name="overwrite"> if <b>true</b>, forcedly overwrite when <b>newName</b> exists.</param>
		/// <exception cref="ArgumentException"> The specified value name already exists under the current key.</exception>
		public void RenameValue(string oldName, string newName, bool overwrite)
		{
			// Reopens this same key with write rights through an empty subkey name, so the method
			// works on a read-only instance as long as the OS grants write access.
			using (RegistryKey opened = this.OpenSubKey(string.Empty, true))
			{
				// OpenSubKey returns null for any failure other than access denied, which throws
				// instead.
				if (opened == null)
				{
					throw new System.InvalidOperationException();
				}
				// Without overwrite, a case-insensitive match of newName against the existing
				// value names throws ArgumentException.
				if (!overwrite)
				{
					string[] oldValueNames = opened.QueryValueNames();
					foreach (string item in oldValueNames)
					{
						if (string.Compare(item, newName, true, CultureInfo.InvariantCulture) == 0)
						{
							throw new System.ArgumentException("The specified value name already exists under current key.", "newName");
						}
					}
				}
				// oldName is matched case-insensitively against all values, read together with
				// their data and types; the first match is used.
				ValueEntry data = Array.Find(opened.QueryMultipleValues(), entry => string.Compare(entry.Name, oldName, true, CultureInfo.InvariantCulture) == 0);
				if (data == null)
				{
					throw new System.InvalidOperationException("The specified value has no valid reference in the registry database.");
				}
				// The new name is written first and the old one deleted second. If either step
				// throws, the old value is written back with its original data and type before
				// rethrowing; a new value that was already written is not removed.
				try
				{
					opened.SetValue(newName, data.Data, data.Type);
					opened.DeleteValue(oldName);
				}
				catch
				{
					opened.SetValue(oldName, data.Data, data.Type);
					throw;
				}
			}
		}

		/// <summary>
		/// Writes this key and its descendants as a text registry export: a header line, then for
		/// each path a blank line, the full name in brackets, and one line per value formatted by
		/// RegistryExporter.ToText. The file must end in .txt or .reg and must not already exist.
		/// </summary>
		public void ToBinary(string filePath)
		{
			FileStream fsOfFile = null;
			StreamWriter swOfFile = null;
			ValidateOutputFile(filePath, OutputFile.Text, true);
			this.ValidateHandle(false);
			RegistryKey hOpenedKey	= RegistryDatabase.OpenBaseKey(RootKeyName);
			try
			{
				RegistryKeyList keys				= new RegistryKeyList(hOpenedKey, ShortName);
				RegistryKeyEnumeratorEx enumerator	= keys.GetEnumerator();
				ValueEntry[] values					= null;
				fsOfFile = new System.IO.FileStream(filePath, System.IO.FileMode.Create, FileAccess.Write);
				swOfFile = new StreamWriter(fsOfFile);
				swOfFile.BaseStream.Seek(0, SeekOrigin.End);
				swOfFile.WriteLine("Windows Registry Editor Version 5.00");
				RegistryKey subKey		= null;
				while (enumerator.MoveNext())
				{
					swOfFile.BaseStream.Seek(0, SeekOrigin.End);
					// Each path is opened from the separate root with write access requested.
					// Access denied throws UnauthorizedAccessException, and any other failure to
					// open stops the export with InvalidOperationException.
					subKey = hOpenedKey.OpenSubKey(enumerator.Current, true);
					if (subKey == null)
					{
						throw new System.InvalidOperationException("Opening one of the child's subkey failed.");
					}
					swOfFile.WriteLine();
					// FullName is the key's keyName, which begins with the root name taken from
					// hKeyNames.
					swOfFile.WriteLine("[{0}]", subKey.FullName);
					try
					{
						values = subKey.QueryMultipleValues();
						foreach (ValueEntry valueEntry in values)
						{
							StringBuilder sb = new StringBuilder();
							RegistryExporter.ToText(valueEntry.Name, valueEntry, ref sb);
							swOfFile.WriteLine(sb.ToString());
						}
					}
					finally
					{
						if (subKey != null)
						{
							subKey.Close();
						}
					}
				}
				swOfFile.Flush();
			}
			finally
			{
				// Closing the StreamWriter also closes fsOfFile; the second Close on the already
				// closed FileStream has no further effect.
				if (swOfFile != null)
				{
					swOfFile.Close();
				}
				if (fsOfFile != null)
				{
					fsOfFile.Close();
				}
				if (hOpenedKey != null)
				{
					hOpenedKey.Close();
				}
			}
		}
		
		/// <summary>
		/// Same walk as ToBinary but writes indented XML: a registry element with computer and user
		/// attributes, a root element named after RootKeyName, and one key element per path holding
		/// values written by RegistryExporter.ToXml. The file must end in .xml and must not already
		/// exist.
		/// </summary>
		public void ToXml(string filePath)
		{
			FileStream fsOfFile	= null;
			XmlTextWriter xwOfFile	= null;
			ValidateOutputFile(filePath, OutputFile.Xml, true);
			this.ValidateHandle(false);
			RegistryKey hOpenedKey	= RegistryDatabase.OpenBaseKey(RootKeyName);
			RegistryKeyList keys	= new RegistryKeyList(hOpenedKey, this.ShortName);
			try
			{
				RegistryKeyEnumeratorEx enumerator	= keys.GetEnumerator();
				ValueEntry[] values					= null;
				fsOfFile = new System.IO.FileStream(filePath, System.IO.FileMode.Create, FileAccess.Write);
				xwOfFile = new XmlTextWriter(fsOfFile, null);
				xwOfFile.BaseStream.Seek(0, SeekOrigin.End);
				xwOfFile.Formatting = System.Xml.Formatting.Indented;
				// The document is declared standalone; WriteEndDocument later closes the
				// still-open root and registry elements.
				xwOfFile.WriteStartDocument(true);
				xwOfFile.WriteStartElement("registry");
				xwOfFile.WriteAttributeString("computer", Environment.MachineName);
				xwOfFile.WriteAttributeString("user", Environment.UserName);
				xwOfFile.WriteStartElement("root");
				xwOfFile.WriteAttributeString("name", RootKeyName);
				RegistryKey subKey				= null;
				while (enumerator.MoveNext())
				{
					xwOfFile.WriteStartElement("key");
					xwOfFile.WriteAttributeString("name", enumerator.Current);
					// The open rules are the same as in ToBinary: access denied throws
					// UnauthorizedAccessException, and other failures throw
					// InvalidOperationException.
					subKey = hOpenedKey.OpenSubKey(enumerator.Current, true);
					if (subKey == null)
					{
						throw new System.InvalidOperationException("Opening one of the child's key failed.");
					}
					try
					{
						values = subKey.QueryMultipleValues();
						foreach (ValueEntry valueEntry in values)
						{
							RegistryExporter.ToXml(valueEntry.Name, valueEntry.Data, ref xwOfFile);
						}
					}
					finally
					{
						if (subKey != null)
						{
							subKey.Close();
						}
					}
					xwOfFile.WriteEndElement();
					// Flushing after each key element writes finished elements to the file as the
					// walk proceeds.
					xwOfFile.Flush();
				}
				xwOfFile.WriteEndDocument();
			}
			finally
			{
				if (xwOfFile != null)
				{
					xwOfFile.Close();
				}
				if (fsOfFile != null)
				{
					fsOfFile.Close();
				}
				if (hOpenedKey != null)
				{
					hOpenedKey = null;
				}
			}
		}
		
		/// <summary>
		/// Checks the path, extension and existence before any file is opened. Example: report.REG
		/// passes for text because the extension is lowercased; .hidden fails because a dot at
		/// index 0 counts as no extension; a path with no dot fails as well.
		/// </summary>
		private static void ValidateOutputFile (string filePath, OutputFile fileType, bool throwOnFileExist)
		{
			if (filePath == null | filePath == string.Empty)
			{
				throw new System.ArgumentNullException("filePath");
			}
			int lastFound = filePath.LastIndexOf(".");
			if (lastFound == 0 | lastFound == -1)
			{
				throw new System.ArgumentException("filePath");
			}
			string extension = filePath.Substring(lastFound + 1).ToLower();
			if (extension != "txt" & extension != "reg" & fileType == OutputFile.Text)
			{
				throw new System.ArgumentException("filePath");
			}
			else if (extension != "xml" & fileType == OutputFile.Xml)
			{
				throw new System.ArgumentException("filePath");
			}
			else if (System.IO.File.Exists(filePath) & throwOnFileExist)
			{
				throw new System.ArgumentException("The specified file " + filePath + " already exists", "filePath");
			}
		}
		
		/// <summary>
		/// 	<para>
		/// 	Retrieves a <see cref="System.String"/> representation of this instance,
		/// 	the hexadecimal value of the key handle.</para>
		/// </summary>
		public override string ToString()
		{
			// Formats the handle in hex with at least eight digits. A root handle prints
			// 0x80000002 in a 32-bit process and 0xffffffff80000002 in a 64-bit one, because the
			// long conversion keeps the sign. A zero handle returns null, while a closed key still
			// formats INVALID_HANDLE_VALUE.
			if (this.hKey != IntPtr.Zero)
			{
				if (IntPtr.Size == 4)
				{
					return "0x" + ((int)this.hKey).ToString("x8");
				}
				return "0x" + ((long)this.hKey).ToString("x8");
			}
			return null;
		}

		/// <summary>
		///		<para>Gets the short-hand name of underlying registry key.</para>
		/// </summary>
		/// <value>
		///		It concatenates the underyling key name, This value can be <b>Empty</b> string
		///		if the current instance was assigned to <b>Hklm</b>, <b>HkuSers</b>...
		/// </value>
		public string ShortName
		{
			get
			{
				// Returns null after Close, an empty string for a root key, and otherwise the
				// root-relative path. CopyTo, RenameKey and the exports use it as this key's
				// location under the root.
				if (this.hKey == INVALID_HANDLE_VALUE)
				{
					return null;
				}
				else if (this.subKeyName == null)
				{
					return string.Empty;
				}
				return this.subKeyName;
			}
		}
		
		/// <summary>
		/// 	<para>
		/// 	Gets the name of the root key in which the specified key belongs to.
		/// </para>
		/// </summary>
		public string RootKeyName
		{
			get 
			{
				return rootKeyName;
			}
		}

		/// <summary>
		/// 	<para>Gets the full-hand of the underyling registry key name.</para>
		/// </summary>
		/// <value>
		///		A string.
		/// </value>
		public string MachineName
		{
			get
			{
				// Returns "." when machinename is null.
				return machinename ?? ".";
			}
		}

		public string FullName
		{
			get
			{
				return keyName;
			}
		}
		
		/// <summary>
		/// Exposes the raw handle without transferring ownership; it becomes INVALID_HANDLE_VALUE
		/// after Close.
		/// </summary>
		public nint Handle
		{
			get
			{
				return this.hKey;
			}
		}
		
		/// <summary>
		/// The limit is shared by every instance. The setter changes it only to values above
		/// MAX_BUFF: setting 1000 leaves the limit where it was, so it can never drop below the
		/// default.
		/// </summary>
		public static long MaxBufferLength
		{
			get
			{
				if (maxbuffer != 0)
				{
					return maxbuffer;
				}
				return MAX_BUFF;
			}
			set
			{
				if (value > MAX_BUFF)
				{
					maxbuffer = value;
				}
			}
		}

		/// <summary>
		/// Adds subkey and then its descendants to list recursively, depth-first, incrementing
		/// index for each non-empty path. Paths are relative to this key, and the empty path,
		/// meaning this key itself, is not added. Any exception ends that branch inside the catch
		/// and does not reach the caller.
		/// </summary>
		internal void EnumerateKey(string subkey, ref RegistryKeyList list, ref int index)
		{
			RegistryKey openedKey = null;
			// The same access mask is used by SubKeyEnumerator.
			int access = 0xA0319;
			try
			{
				if (subkey != null && subkey != string.Empty)
				{
					index++;
					list.Add(subkey);
				}
				// QueryOnKeyExist can return true with a null key on access denied, so the null
				// test keeps such paths from being enumerated.
				if (SubKeyCount > 0 && QueryOnKeyExist(subkey, out openedKey, access) == true && openedKey != null)
				{
					using (RegistryKeyEnumerator enumerator = new RegistryKeyEnumerator(openedKey, access))
					{
						while (enumerator.MoveNext())
						{
							// Builds child paths such as A\B from parent A and child B; at the top
							// level the bare child name is used.
							string childName = subkey != string.Empty ? @"\" + enumerator.Current : enumerator.Current;
							EnumerateKey(subkey + childName, ref list, ref index);
						}
					}
				}
			}
			catch { }
			finally
			{
				if (openedKey != null)
				{
					openedKey.Close();
				}
			}
		}
		
		/// <summary>
		/// Opens the current process token with full access. The caller owns the handle and must
		/// close it, as SetPrivileges does. A failure throws Win32Exception with the last Win32
		/// error.
		/// </summary>
		private nint GetProcessToken()
		{
			nint hToken	= IntPtr.Zero;
			using (Process process = Process.GetCurrentProcess())
			{
				// 0xF01FF: TOKEN_ALL_ACCESS
				if (!NativeMethods.OpenProcessToken(process.Handle, 0xF01FF, ref hToken))
				{
					int Win32ErrorCode	= System.Runtime.InteropServices.Marshal.GetLastWin32Error();
					throw new Win32Exception(Win32ErrorCode, NativeErrorHelper.GetErrorMessage(Win32ErrorCode));
				}
			}
			return hToken;
		}
		
		/// <summary>
		/// Enables or disables the named privileges on the process token with a single
		/// AdjustTokenPrivileges call. A pinned byte array holds the NativeTokenPrivileges header
		/// followed by one NativeLuidAndAttributes entry per name, appended at offset numOfAdded.
		/// An empty or null array throws before any native call.
		/// </summary>
		internal unsafe bool SetPrivileges(string[] privileges, bool enable)
		{
			if (privileges == null)
			{
				throw new ArgumentNullException("privileges");
			}
			else if (privileges.Length == 0)
			{
				throw new ArgumentException("The array of privileges is empty and cannot be marshalled.", "privileges");
			}
			NativeTokenPrivileges TP;
			TP = new NativeTokenPrivileges();
			TP.PrivilegeCount	= privileges.Length;
			// Example: with two names the block is the header size plus two entry sizes, and the
			// first entry is written at the header size.
			int sizePrlg	= Marshal.SizeOf(typeof(NativeTokenPrivileges))
								+ Marshal.SizeOf(typeof(NativeLuidAndAttributes)) * privileges.Length;
			int numOfAdded	= Marshal.SizeOf(typeof(NativeTokenPrivileges));
			nint tmpPtr		= IntPtr.Zero;
			byte[] bytes	= new byte[sizePrlg];
			fixed (byte* dwValue = &(bytes[0]))
			{
				tmpPtr = (nint)dwValue;
				Marshal.StructureToPtr(TP, tmpPtr, false);
				// bytes stays pinned until the token call below has read it.
				NativeLuid LUID	= new NativeLuid();
				int numOfOffset	= 0;
				for (; numOfOffset < privileges.Length; numOfOffset++)
				{
					int size	= Marshal.SizeOf(typeof(NativeLuidAndAttributes));
					byte[] entryBytes = new byte[size];
					fixed (byte* entryValue = &(entryBytes[0]))
					{
						// Resolves each privilege name on the local system, selected by the null
						// system name, into the shared LUID, which is then copied into that name's
						// entry.
						NativeMethods.LookupPrivilegeValue(null, privileges[numOfOffset], LUID);
						Marshal.StructureToPtr(new NativeLuidAndAttributes() { Luid = LUID, Attributes = enable ? NativeMethods.SE_PRIVILEGE_ENABLED : 0 }, (nint)entryValue, false);
						System.Array.Copy(entryBytes, 0, bytes, numOfAdded, entryBytes.Length);
						numOfAdded += entryBytes.Length;
					}
				}
				// Marshal to IntPtr
				MemoryMarshaler.CopyToPtr(bytes, tmpPtr, sizePrlg);
				{
					int Win32ErrorCode = 0;
					int returnLength = 0;
					nint hProcessToken = GetProcessToken();
					// Passing false for disabling all privileges means only the listed entries
					// change; no previous state is requested.
					if (!NativeMethods.AdjustTokenPrivileges(hProcessToken, false, tmpPtr, 0, IntPtr.Zero, out returnLength))
					{
						// Win32ErrorCode stays 0, and the method returns true, unless the call
						// fails with returnLength 0.
						if (returnLength == 0)
						{
							Win32ErrorCode = Marshal.GetLastWin32Error();
						}
					}
					// The token handle is closed before the method returns.
					NativeMethods.CloseHandle(hProcessToken);
					return Win32ErrorCode == 0;
				}
			}
		}

		/// <summary>
		/// Walks descendant paths with a stack of paths relative to the enumerated key, starting
		/// from the empty path. NextSubKey pops a path, opens it, pushes its children in reverse
		/// order, and sets workEnumerator over its child names, which MoveNext yields first.
		/// Example: with children A and B, where A has child A1, the order is A, B, A\A1.
		/// </summary>
		internal class SubKeyEnumerator : System.Collections.IEnumerator
		{
			private System.Collections.IEnumerator workEnumerator	= null;
			private string parent;
			/// <summary>
			/// Counts MoveNext calls since Reset; the Index property exposes it.
			/// </summary>
			private int index;
			/// <summary>
			/// Same access mask as EnumerateKey uses when opening each popped path.
			/// </summary>
			private int access;
			private System.Collections.Stack stack = new System.Collections.Stack();
			private RegistryKey registryKey			= null;

			public SubKeyEnumerator(RegistryKey registryKey)
			{
				if (registryKey == null)
				{
					throw new System.ArgumentNullException("registryKey");
				}
				registryKey.ValidateHandle(false);
				this.registryKey = registryKey;
				// The empty path stands for the enumerated key itself, so its children are yielded
				// first.
				this.stack.Push(string.Empty);
				this.access	= 0xA0319;
				this.index	= -1;
				this.Reset();
			}

			/// <summary>
			/// Only index and workEnumerator are cleared; the path stack keeps its current
			/// contents.
			/// </summary>
			public void Reset()
			{
				this.index			= -1;
				this.workEnumerator	= null;
			}
			
			/// <summary>
			/// Continues within the current list of child names and moves to the next stacked path
			/// once that list is exhausted.
			/// </summary>
			public bool MoveNext()
			{
				this.index++;
				if (this.workEnumerator == null)
				{
					return this.NextSubKey();
				}
				if (this.workEnumerator.MoveNext())
				{
					return true;
				}
				return this.NextSubKey();
			}

			private bool NextSubKey()
			{
				if (this.stack.Count == 0)
				{
					return false;
				}
				RegistryKey registryKey	= null;
				string path				= this.stack.Pop() as string;
				// Paths that cannot be opened, including those reported as existing with a null
				// key on access denied, are skipped.
				if (this.registryKey.QueryOnKeyExist(path, out registryKey, this.access) == true && registryKey != null)
				{
					try
					{
						// The popped path is already relative to the enumerated key.
						this.parent			= path;
						// A key without subkeys yields nothing. Its handle is closed in the
						// finally block, and the recursive call below moves on to the next stacked
						// path.
						if (registryKey.SubKeyCount > 0)
						{
							string[] names	= registryKey.QuerySubKeyNames();
							for (int index	= names.Length - 1; index >= 0; index--)
							{
								// Child paths are stored relative to the enumerated key. At the
								// top level the bare name is used.
								string current	= parent == string.Empty ? names[index] : parent + @"\" + names[index];
								// Pushing in reverse order makes the children pop in the order
								// QuerySubKeyNames listed them.
								this.stack.Push(current);
							}
							// The names are queried a second time for the worker, so the yielded
							// names and the pushed paths come from two separate reads.
							this.workEnumerator = registryKey.QuerySubKeyNames().GetEnumerator();
							return this.workEnumerator.MoveNext();
						}
					}
					finally
					{
						if (registryKey != null)
						{
							registryKey.Close();
						}
					}
				}
				// Recursion deepens by one for each consecutive path that yields no children, and
				// ends when the stack is empty.
				return NextSubKey();
			}

			public string Current
			{
				get
				{
					if (workEnumerator == null)
					{
						throw new System.InvalidOperationException("The enumerator is positioned before the first element of the collection or after the last element.");
					}
					// Example: parent A and current child A1 give A\A1; at the top level just A1.
					return parent == string.Empty ? workEnumerator.Current as string : parent + @"\" + workEnumerator.Current;
				}
			}
			
			public int Index
			{
				get
				{
					// Throws before the first MoveNext and after Reset, since both leave
					// workEnumerator null.
					if (-1 == this.index || this.workEnumerator == null)
					{
						throw new System.InvalidOperationException("The enumerator is positioned before the first element of the collection or after the last element.");
					}
					return this.index;
				}
			}
			object System.Collections.IEnumerator.Current
			{
				get
				{
					return this.Current;
				}
			}
		}

		/// <summary>
		/// Sets a flag when the RegistryWatcher created for the key raises RegistryChanged under
		/// the Name and LastSet filters; CopyToInternal polls RegistryChanged between steps of the
		/// copy.
		/// </summary>
		internal class EventEavesDropper
		{
			private bool changed;
			private RegistryWatcher watcher;
			
			public EventEavesDropper(RegistryKey registryKey)
			{
				if (registryKey == null)
				{
					throw new System.ArgumentNullException("registryKey");
				}
				RegistryNotifyChangeFilters notifyFilter = RegistryNotifyChangeFilters.Name | RegistryNotifyChangeFilters.LastSet;
				this.watcher = RegistryWatcher.Initialize(registryKey, notifyFilter, true);
				this.watcher.RegistryChanged += new RegistryChangedEventHandler(this.OnRegistryChanged);
				// The handler is attached before WaitForChanged is called.
				this.watcher.WaitForChanged();
			}
			
			public bool RegistryChanged
			{
				get
				{
					return this.changed;
				}
			}
			
			public void OnRegistryChanged(object sender, RegistryChangedEventArgs e)
			{
				// The flag is only ever set to true, so once a change is reported it stays set for
				// the life of this object.
				this.changed = true;
			}
		}
	}
}
