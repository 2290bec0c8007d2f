/*
 * Thin wrappers over Marshal that read and write bytes, chars and 16-, 32- and 64-bit integers in
 * unmanaged memory. The file also holds two SafeHandle types that own buffers returned by the LSA
 * and NetApi functions. Each frees its buffer with the matching Windows function when released,
 * and exposes the raw pointer through an explicit cast so the contents can be read.
 */
using System;
using System.Runtime.InteropServices;
using Microsoft.Win32.SafeHandles;

namespace RenroNor.Runtime.InteropServices
{
	internal partial class MemoryMarshaler
	{
		// Each helper reads or writes at ptr + offset; ptr itself is not moved.
		private static byte ReadByteInternal(ref IntPtr ptr, int offset)
		{
			return Marshal.ReadByte(ptr, offset);
		}

		private static char ReadCharInternal(ref IntPtr ptr, int offset)
		{
			// Reads two bytes as one UTF-16 code unit, with no encoding conversion or surrogate
			// pairing.
			return (char)Marshal.ReadInt16(ptr, offset);
		}

		private static short ReadInt16Internal(ref IntPtr ptr, int offset)
		{
			return Marshal.ReadInt16(ptr, offset);
		}

		private static int ReadInt32Internal(ref IntPtr ptr, int offset)
		{
			return Marshal.ReadInt32(ptr, offset);
		}

		private static long ReadInt64Internal(ref IntPtr ptr, int offset)
		{
			return Marshal.ReadInt64(ptr, offset);
		}

		private static void WriteByteInternal(ref IntPtr ptr, int offset, byte value)
		{
			Marshal.WriteByte(ptr, offset, value);
		}

		private static void WriteInt16Internal(ref IntPtr ptr, int offset, short value)
		{
			Marshal.WriteInt16(ptr, offset, value);
		}

		private static void WriteInt32Internal(ref IntPtr ptr, int offset, int value)
		{
			Marshal.WriteInt32(ptr, offset, value);
		}

		private static void WriteInt64Internal(ref IntPtr ptr, int offset, long value)
		{
			Marshal.WriteInt64(ptr, offset, value);
		}
	}

	/// <summary>A buffer that the LSA functions allocated, freed with LsaFreeMemory.</summary>
	internal sealed class SafeLsaBuffer : SafeHandleZeroOrMinusOneIsInvalid
	{
		/// <summary>
		/// P/Invoke marshalling creates the handle for a returned buffer through this parameterless
		/// constructor; true makes the handle own the memory and release it.
		/// </summary>
		private SafeLsaBuffer() : base(true) { }

		[DllImport("advapi32.dll")]
		private static extern int LsaFreeMemory(IntPtr buffer);

		/// <summary>
		/// The base class treats 0 and -1 as invalid, so this runs only for a real buffer. A
		/// nonzero status from LsaFreeMemory makes it return false, which reports a failed release
		/// to the runtime.
		/// </summary>
		protected override bool ReleaseHandle()
		{
			return LsaFreeMemory(handle) == 0;
		}

		/// <summary>
		/// Gives the raw pointer without adding a reference, so it stays valid only while the
		/// handle is neither disposed nor finalized.
		/// </summary>
		public static explicit operator IntPtr(SafeLsaBuffer buffer)
		{
			return buffer.handle;
		}
	}

	/// <summary>A buffer that the NetApi functions allocated, freed with NetApiBufferFree.</summary>
	internal sealed class SafeNetApiBuffer : SafeHandleZeroOrMinusOneIsInvalid
	{
		private SafeNetApiBuffer() : base(true) { }

		[DllImport("netapi32.dll")]
		private static extern int NetApiBufferFree(IntPtr buffer);

		protected override bool ReleaseHandle()
		{
			// NetApiBufferFree returns 0 when the buffer was freed.
			return NetApiBufferFree(handle) == 0;
		}

		public static explicit operator IntPtr(SafeNetApiBuffer buffer)
		{
			return buffer.handle;
		}
	}
}
