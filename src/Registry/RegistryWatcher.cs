/*
 * Turns registry change notifications into a .NET event. Initialize checks the key's handle and
 * builds the watcher. WaitForChanged arms a first notification through the provider, which ties an
 * AutoResetEvent to RegNotifyChangeKeyValue, then registers a one-shot thread-pool wait on that
 * event. On each signal, OnChanged raises RegistryChanged on the pool thread, then re-arms both
 * the notification and the wait, or closes the event if re-arming fails. The changeEvent field
 * carries the event between these steps until it is closed.
 */
using System;
using System.Threading;
using RenroNor.Runtime.InteropServices;

namespace RenroNor.Registry
{
	/// <summary>Watches a key for changes and raises <see cref="RegistryChanged"/> on each.</summary>
	public class RegistryWatcher
	{
		private readonly RegistryKey key;
		private readonly RegistryNotifyChangeFilters filter;
		private readonly bool subTree;
		private readonly IWatchProvider provider = new RegistryWatchProvider();
		private AutoResetEvent changeEvent;

		public event RegistryChangedEventHandler RegistryChanged;

		private RegistryWatcher(RegistryKey key, RegistryNotifyChangeFilters filter, bool subTree)
		{
			this.key = key;
			this.filter = filter;
			this.subTree = subTree;
		}

		public static RegistryWatcher Initialize(RegistryKey registryKey, RegistryNotifyChangeFilters filter, bool subTree)
		{
			if (registryKey == null)
			{
				throw new ArgumentNullException("registryKey");
			}
			registryKey.ValidateHandle(false);
			return new RegistryWatcher(registryKey, filter, subTree);
		}

		/// <summary>Starts the watch and returns at once; each change is raised on a pool
		/// thread, and the watch is armed again after it.</summary>
		public void WaitForChanged()
		{
			string error;
			// On a failed first RegNotifyChangeKeyValue call the provider returns null and an
			// error text, and that text becomes the exception message.
			changeEvent = provider.FindFirstChange(key.Handle, subTree, filter, out error);
			if (changeEvent == null)
			{
				throw new InvalidOperationException(error);
			}
			// With executeOnlyOnce true and an infinite timeout, OnChanged runs once per signal
			// with timedOut always false, so each cycle needs a new registration.
			ThreadPool.RegisterWaitForSingleObject(changeEvent, OnChanged, null, Timeout.Infinite, true);
		}

		private void OnChanged(object state, bool timedOut)
		{
			// Copying the delegate first keeps a handler removed on another thread from leaving
			// null between the check and the call.
			RegistryChangedEventHandler handler = RegistryChanged;
			if (handler != null)
			{
				handler(this, new RegistryChangedEventArgs());
			}
			string error;
			// A notification is signalled once per RegNotifyChangeKeyValue call, so it is
			// requested again here. A change made before this call, while the handlers above ran,
			// raises no event.
			if (provider.FindNextChange(changeEvent, key.Handle, subTree, filter, out error))
			{
				ThreadPool.RegisterWaitForSingleObject(changeEvent, OnChanged, null, Timeout.Infinite, true);
			}
			else
			{
				// Once re-arming fails, the event is closed and the watch ends with no further
				// event or exception.
				provider.FindCloseChange(changeEvent);
			}
		}
	}

	/// <summary>Change waits through RegNotifyChangeKeyValue.</summary>
	internal sealed class RegistryWatchProvider : IWatchProvider
	{
		public AutoResetEvent FindFirstChange(IntPtr hKey, bool watchSubTree, RegistryNotifyChangeFilters filter, out string error)
		{
			AutoResetEvent regEvent = new AutoResetEvent(false);
			// The event starts unsignalled; if the first arming fails it is closed here and never
			// handed out.
			if (FindNextChange(regEvent, hKey, watchSubTree, filter, out error))
			{
				return regEvent;
			}
			regEvent.Close();
			return null;
		}

		public bool FindNextChange(AutoResetEvent regEvent, IntPtr hKey, bool watchSubTree, RegistryNotifyChangeFilters filter, out string error)
		{
			// With asynchronous true the call returns at once, and a later change signals the
			// event's handle.
			int result = NativeMethods.RegNotifyChangeKeyValue(hKey, watchSubTree, (int)filter, regEvent.SafeWaitHandle, true);
			error = result == NativeMethods.ERROR_SUCCESS ? null : NativeErrorHelper.GetErrorMessage(result);
			return error == null;
		}

		public bool FindCloseChange(AutoResetEvent regEvent)
		{
			regEvent.Close();
			return true;
		}
	}
}
