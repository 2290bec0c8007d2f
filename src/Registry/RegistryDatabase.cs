/*
 * Maps the predefined registry hives to root keys and to their names. The static constructor fills
 * RegistryKey's static hive handles and name table before any member here runs. OpenBaseKey then
 * passes a hive's enum value on to RegistryKey.OpenBaseKey. Names and hives convert both ways
 * through the same table: the low bits of a hive are its index in hKeyNames, and an index with the
 * top bit set is that hive again. OpenRemoteBaseKey connects through RegConnectRegistry and labels
 * the resulting key with the hive's root name and the machine name.
 */
using System;
using Microsoft.Win32;
using RenroNor.Runtime.InteropServices;

namespace RenroNor.Registry
{
	/// <summary>Hands out the root keys of the registry, a fresh <see cref="RegistryKey"/> each
	/// call for the caller to close, and maps hives to their root key names.</summary>
	public static class RegistryDatabase
	{
		static RegistryDatabase()
		{
			// Each handle is the hive's RegistryHive value, such as 0x80000000, cast to int first
			// so that it is sign-extended when widened to a native integer, as the predefined HKEY
			// constants are.
			RegistryKey.HKEY_CLASSES_ROOT = (nint)(int)RegistryHive.ClassesRoot;
			RegistryKey.HKEY_CURRENT_USER = (nint)(int)RegistryHive.CurrentUser;
			RegistryKey.HKEY_LOCAL_MACHINE = (nint)(int)RegistryHive.LocalMachine;
			RegistryKey.HKEY_USERS = (nint)(int)RegistryHive.Users;
			RegistryKey.HKEY_PERFORMANCE_DATA = (nint)(int)RegistryHive.PerformanceData;
			RegistryKey.HKEY_CURRENT_CONFIG = (nint)(int)RegistryHive.CurrentConfig;
			RegistryKey.HKEY_DYN_DATA = (nint)(int)RegistryHive.DynData;
			RegistryKey.INVALID_HANDLE_VALUE = (nint)(-1);
			// The order must follow the low bits of the hive values, from ClassesRoot 0x80000000
			// at index 0 to DynData 0x80000006 at index 6; both HiveKeyNames overloads rely on it.
			RegistryKey.hKeyNames = new string[] { "HKEY_CLASSES_ROOT", "HKEY_CURRENT_USER", "HKEY_LOCAL_MACHINE", "HKEY_USERS", "HKEY_PERFORMANCE_DATA", "HKEY_CURRENT_CONFIG", "HKEY_DYN_DATA" };
			RegistryKey.defaultSysCharSize = 2;
		}

		public static RegistryKey ClassesRoot { get { return OpenBaseKey(RegistryHive.ClassesRoot); } }
		public static RegistryKey CurrentConfig { get { return OpenBaseKey(RegistryHive.CurrentConfig); } }
		public static RegistryKey CurrentUser { get { return OpenBaseKey(RegistryHive.CurrentUser); } }
		public static RegistryKey LocalMachine { get { return OpenBaseKey(RegistryHive.LocalMachine); } }
		public static RegistryKey Users { get { return OpenBaseKey(RegistryHive.Users); } }
		public static RegistryKey DynData { get { return OpenBaseKey(RegistryHive.DynData); } }
		public static RegistryKey PerformanceData { get { return OpenBaseKey(RegistryHive.PerformanceData); } }

		public static RegistryKey OpenBaseKey(RegistryHive hive)
		{
			return RegistryKey.OpenBaseKey((nint)(int)hive);
		}

		/// <summary>Opens a root key by its name, such as "HKEY_LOCAL_MACHINE".</summary>
		public static RegistryKey OpenBaseKey(string rootName)
		{
			return OpenBaseKey(HiveKeyNames(rootName));
		}

		/// <summary>Opens a root key of the machine named as \\NAME.</summary>
		public static RegistryKey OpenRemoteBaseKey(RegistryHive hive, string machineName)
		{
			nint result;
			int error = NativeMethods.RegConnectRegistry(machineName, (nint)(int)hive, out result);
			if (error != NativeMethods.ERROR_SUCCESS)
			{
				RegistryKey.EvaluateWin32Error(error, " " + machineName);
			}
			RegistryKey key = new RegistryKey(result, true, true, true);
			// The key is the root itself, so its own name and its root name are both the hive's
			// name, for example "HKEY_USERS".
			key.keyName = HiveKeyNames(hive);
			key.rootKeyName = key.keyName;
			key.machinename = machineName;
			return key;
		}

		public static string HiveKeyNames(RegistryHive hive)
		{
			// Masking keeps the index: Users 0x80000003 & 0x0FFFFFFF gives 3, "HKEY_USERS". A
			// value whose low bits exceed 6 throws IndexOutOfRangeException.
			return RegistryKey.hKeyNames[(int)hive & 0x0FFFFFFF];
		}

		public static RegistryHive HiveKeyNames(string rootName)
		{
			// Case is ignored, so "hkey_current_user" matches index 1 and yields 0x80000001,
			// CurrentUser. An unknown name or null matches nothing and throws ArgumentException.
			int index = Array.FindIndex(RegistryKey.hKeyNames, name => string.Equals(name, rootName, StringComparison.OrdinalIgnoreCase));
			if (index < 0)
			{
				throw new ArgumentException("Unspecified registry root key name.", "rootName");
			}
			return (RegistryHive)(unchecked((int)0x80000000) | index);
		}
	}
}
