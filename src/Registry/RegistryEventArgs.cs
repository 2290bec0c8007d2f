/*
 * Serializable event data for registry operations. RegistryEventArgs carries either a single key
 * name or a hive, subkey path and machine name, depending on which constructor built it. Fields a
 * constructor does not set keep their defaults. The derived classes add a creation disposition,
 * the exception of a failed copy, or a match type. The search, change, watch-terminated and
 * state-changed arguments add no data of their own.
 */
using System;
using Microsoft.Win32;

namespace RenroNor.Registry
{
	/// <summary>Names the registry key an event is about.</summary>
	[Serializable]
	public class RegistryEventArgs : EventArgs
	{
		private string name;
		/// <summary>
		/// Left at 0 by the first two constructors, which names no hive, since every RegistryHive
		/// member has its top bit set.
		/// </summary>
		private RegistryHive baseKey;
		private string subKeyName;
		private string machineName;

		public RegistryEventArgs()
		{
		}

		/// <summary>
		/// Only Name is set; BaseKey, SubKeyName and MachineName stay at their defaults.
		/// </summary>
		public RegistryEventArgs(string name)
		{
			this.name = name;
		}

		/// <summary>
		/// Name stays null here, so readers of this form use BaseKey and SubKeyName instead.
		/// </summary>
		public RegistryEventArgs(RegistryHive baseKey, string subKeyName, string machineName)
		{
			this.baseKey = baseKey;
			this.subKeyName = subKeyName;
			this.machineName = machineName;
		}

		public string Name { get { return name; } }
		public RegistryHive BaseKey { get { return baseKey; } }
		public string SubKeyName { get { return subKeyName; } }
		public string MachineName { get { return machineName; } }
	}

	/// <summary>Tells whether a created key is new or existed.</summary>
	[Serializable]
	public class RegistryCreationDispositionEventArgs : RegistryEventArgs
	{
		private CreationDisposition disposition;

		public RegistryCreationDispositionEventArgs(CreationDisposition disposition, string name) : base(name)
		{
			this.disposition = disposition;
		}

		public CreationDisposition Disposition { get { return disposition; } }
	}

	/// <summary>A key that could not be copied, and why.</summary>
	[Serializable]
	public class RegistryCopyExceptionEventArgs : RegistryEventArgs
	{
		private Exception exception;

		public RegistryCopyExceptionEventArgs(string name, Exception exception) : base(name)
		{
			this.exception = exception;
		}

		public Exception Exception { get { return exception; } }
	}

	/// <summary>A watched key changed.</summary>
	[Serializable]
	public class RegistryChangedEventArgs : EventArgs
	{
	}

	/// <summary>A key found by a search: its hive and its path below the hive.</summary>
	[Serializable]
	public class RegistryMatchEventArgs : RegistryEventArgs
	{
		private MatchType matchType;

		/// <summary>
		/// Uses the hive-and-path form of the base, so Name stays null.
		/// </summary>
		public RegistryMatchEventArgs(RegistryHive baseKey, string subKeyName, string machineName, MatchType matchType) : base(baseKey, subKeyName, machineName)
		{
			this.matchType = matchType;
		}

		public MatchType MatchType { get { return matchType; } }
	}

	/// <summary>
	/// Adds nothing to RegistryEventArgs; built through the implicit constructor, all base members
	/// are null or 0.
	/// </summary>
	[Serializable]
	public class RegistrySearchEventArgs : RegistryEventArgs
	{
	}

	/// <summary>
	/// Carries no data beyond EventArgs, like the class below.
	/// </summary>
	[Serializable]
	public class RegistryWatchTerminatedEventArgs : EventArgs
	{
	}

	[Serializable]
	public class WatcherStateChangedEventArgs : EventArgs
	{
	}
}
