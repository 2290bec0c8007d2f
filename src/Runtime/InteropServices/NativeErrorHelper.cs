/*
 * Interop helpers: turning Windows error codes into message text and exceptions, plus
 * sequential-layout classes matching the native SYSTEMTIME and LUID structures.
 */
using System;
using System.ComponentModel;
using System.Runtime.InteropServices;

namespace RenroNor.Runtime.InteropServices
{
	/// <summary>Text of Windows error codes.</summary>
	internal static class NativeErrorHelper
	{
		internal static string GetErrorMessage(int errorCode)
		{
			return new Win32Exception(errorCode).Message;
		}
	}

	internal static class ExceptionHelper
	{
		/// <summary>The exception for the last error of a native call.</summary>
		internal static Win32Exception GetWin32Exception()
		{
			// GetLastWin32Error holds the code of the last P/Invoke declared with SetLastError, so
			// this must run before any other native call on the same thread.
			int errorCode = Marshal.GetLastWin32Error();
			return new Win32Exception(errorCode, NativeErrorHelper.GetErrorMessage(errorCode));
		}
	}

	/// <summary>SYSTEMTIME.</summary>
	[StructLayout(LayoutKind.Sequential)]
	internal class NativeSystemTime
	{
		/// <summary>
		/// Eight 16-bit fields in SYSTEMTIME order; as a class, it is passed to native code by
		/// reference.
		/// </summary>
		public short wYear;
		public short wMonth;
		public short wDayOfWeek;
		public short wDay;
		public short wHour;
		public short wMinute;
		public short wSecond;
		public short wMilliseconds;
	}
}

namespace RenroNor.Registry
{
	/// <summary>LUID.</summary>
	[StructLayout(LayoutKind.Sequential)]
	internal class NativeLuid
	{
		public int LowPart;
		public int HighPart;
	}
}
