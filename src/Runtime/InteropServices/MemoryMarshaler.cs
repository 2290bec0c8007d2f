using System;
using System.Text;
using System.Runtime;
using System.Collections;
using System.ComponentModel;
using System.Runtime.InteropServices;
using System.Runtime.CompilerServices;

namespace RenroNor.Runtime.InteropServices
{
	#region MemoryMarshaler
	/// <summary>
	/// MemoryMarshaler type implements the methods for read and write data in system heap memory.
	/// </summary>
	/// <seealso cref="System.IDisposable"/>
	internal partial class MemoryMarshaler : IDisposable
	{
		#region Constructors

		/// <summary>
		/// Initializes a new instance of the MemoryMarshaler class from a pointer.
		/// </summary>
		/// <param name="ptr">
		/// A pointer to allocated memory.
		/// </param>
		/// <remarks>
		/// Never use this as <see cref="IntPtr"/> cast.
		/// </remarks>
		public MemoryMarshaler(IntPtr ptr) : this(ptr, true) { }

		/// <summary>
		/// Initializes a new instance of the MemoryMarshaler class from a SafeLsaBuffer object.
		/// </summary>
		/// <param name="buffer">A SafeLsaBuffer object to dispose the buffer exception-free.</param>
		public MemoryMarshaler(SafeLsaBuffer buffer) : this((IntPtr)buffer, true) { }

		/// <summary>
		/// Initializes a new instance of the MemoryMarshaler class from a SafeNetApiBuffer object.
		/// </summary>
		/// <param name="buffer">A SafeNetApiBuffer object to dispose the buffer exception-free.</param>
		public MemoryMarshaler(SafeNetApiBuffer buffer) : this((IntPtr)buffer, true) { }

		/// <summary>
		/// Initializes a new instance of the MemoryMarshaler class from a pointer.
		/// </summary>
		/// <param name="ptr">
		/// A pointer to allocated memory.
		/// </param>
		/// <param name="withSize">
		/// <see langword="true"/> if a pointer was allocated with <see cref="Runtime.InteropServices.Marshal"/> type,
		/// otherwise <see langword="false"/>.
		/// </param>
		public MemoryMarshaler(IntPtr ptr, bool withSize)
		{
			if (ptr == IntPtr.Zero)
				throw new ArgumentException("Invalid memory pointer.");

			// The && chain short-circuits. HeapSize runs, and memSize is set, only when withSize
			// is true and HeapValidate accepts the block on the process heap. In every other case
			// memSize keeps its default of 0, and the pointer is adopted as it is in the else
			// branch. sized is true when HeapSize reported the block's size.
			int size = 0;
			// First of all, we have to determine whether the pointer hold an
			// allocated memory block and we were able to determine a size of
			// allocated block of memory.
			this.sized = withSize && 
									 MemoryMarshaler.HeapValidate(MemoryMarshaler.hHeap, MemoryMarshaler.HEAP_NO_SERIALIZE, ptr) && 
									 ((this.memSize = size = MemoryMarshaler.HeapSize(MemoryMarshaler.hHeap, MemoryMarshaler.HEAP_NO_SERIALIZE, ptr)) != -1);

			// size is -1 only when a validated block reported -1 from HeapSize. A positive
			// memSize leads to a fresh HEAP_ZERO_MEMORY block of the same size with the whole
			// block copied in, and cbLength records its size for zeroing. That branch never frees
			// ptr.
			if (size == -1)
				throw new InvalidOperationException("Cannot determine a size of allocated block of memory.");

			// For begin, we can handle a case when we receive a pointer to
			// allocated block of memory. Whether the size of allocated memory
			// is greater than zero we can use it as part of MemoryMarshaler buffer.
			if (memSize > 0)
			{
				// Actually, using a block of memory allocated with Marshal class methods.
				// The size of block has same size which returned HeapSize.
				this.cbLength = memSize;

				// To prevent unauthorized changes or access to this memory, we will
				// allocate new block of memory. The size of this block has same size
				// which returned HeapSize.
				this.lpMem = MemoryMarshaler.HeapAlloc(MemoryMarshaler.hHeap,
					MemoryMarshaler.HEAP_ZERO_MEMORY, memSize);

				// Copy the whole block from ptr.
				MemoryMarshaler.MoveMemory(lpMem, ptr, memSize);
			}
			else
			{
				// A block of memory hasn't size, means can be allocated 
				// with native API calls (WinAPI/libc/etc). Memory size
				// is unknown in this case.
				this.sized  = false;
				// The instance keeps the caller's pointer itself rather than a copy, and cbLength
				// stays 0. Dispose therefore zeroes nothing, but it still passes this pointer to
				// HeapFree on the process heap.
				this.lpMem   = ptr;
			}
		}

		/// <summary>
		/// Determines the number of bytes in a memory block.
		/// </summary>
		/// <param name="ptr">A pointer to block of memory.</param>
		/// <returns>The number of bytes in the memory block.</returns>
		/// <remarks>
		/// This method is static interface for HeapSize call.
		/// </remarks>
		public static unsafe int SizeOf(void* ptr)
		{
			// Unlike the constructor, this call passes no flags, so HeapSize takes the heap lock.
			int len = 0;
			// A zero pointer reports size 0 instead of throwing.
			if ((IntPtr)ptr == IntPtr.Zero)
				return len;

			// Determine the length of a memory block which pointed by ptr.
			if ((len = MemoryMarshaler.HeapSize(MemoryMarshaler.hHeap, 0, ptr)) == -1)
				throw new InvalidOperationException("Cannot determine a size of allocated block of memory.");

			return len;
		}

		#endregion

		#region Static interface

		/// <summary>
		/// Gets or sets a maximum block length copied from and to pointer in default instances of MemoryMarshaler.
		/// </summary>
		public static int MaxBufferSize
		{
			get { return MemoryMarshaler.maxBufferLength; }
			set 
			{ 
				// Zero or a negative value restores the 16384-byte default. The value is static,
				// so a change affects every copy in the application domain at once. Longer copies
				// are cut without error: at the default, a 20000-byte request moves 16384 bytes.
				if (value <= 0)
					MemoryMarshaler.maxBufferLength = BUFFER_SIZE;
				else
					MemoryMarshaler.maxBufferLength = value;
			}
		}

		/// <summary>
		/// Converts an array of objects to unmanaged memory.
		/// </summary>
		/// <param name="structs">The array of objects to convert to unmanaged memory as a structure.</param>
		/// <param name="type">The structure type.</param>
		/// <returns>Returns the pointer to converted structure, a block of the process heap that the caller frees.</returns>
		public static unsafe IntPtr StructureArrayToPtr(object[] structs, Type type)
		{
			if (structs == null)
				throw new ArgumentNullException("structs");

			if (structs.Length == 0)
				throw new ArgumentException("The array of structures is empty.");

			// Structure i lands at byte i * size. Three 12-byte structures fill 36 bytes at
			// offsets 0, 12 and 24.
			int size   = Marshal.SizeOf(type);
			byte[] buf = new byte[structs.Length * size];
			int offset = 0;

			for (int i = 0; i < structs.Length; i++)
			{
				// Each structure goes through its own zero-filled temporary, so StructureToPtr is
				// called with fDeleteOld set to false, since there is no earlier content whose
				// references need releasing.
				byte[] tmp = new byte[size];
				// Convert the structure to a block of memory.
				//
				fixed (byte* pointer = &tmp[0])
				{
					Marshal.StructureToPtr(structs[i], (IntPtr)pointer, false);
					Array.Copy(tmp, 0, buf, offset, size);
					offset += size;
				}
			}

			// Convert a byte array into unmanaged memory pointer.
			//
			IntPtr block = MemoryMarshaler.HeapAlloc(MemoryMarshaler.hHeap, MemoryMarshaler.HEAP_ZERO_MEMORY, buf.Length);
			Marshal.Copy(buf, 0, block, buf.Length);
			return block;
		}

		/// <summary>
		/// Increments the memory pointer by particular size.
		/// </summary>
		/// <param name="ptr"></param>
		/// <param name="cbLength">Offset to increment memory pointer.</param>
		public static IntPtr Advance(IntPtr ptr, int cbLength)
		{
			long offset = ptr.ToInt64();
			// Checked addition throws OverflowException rather than wrapping. In a 32-bit process,
			// the cast below also throws OverflowException for an address beyond 32 bits.
			offset = checked(offset + cbLength);
			return (IntPtr)offset;
		}

		#region Reader methods

		/// <summary>
		/// Reads a single byte from a pointer.
		/// </summary>
		/// <param name="ptr"></param>
		public static byte ReadByte(IntPtr ptr)
		{
			// ptr is a local copy here, so whatever the helper does through ref leaves the
			// caller's IntPtr unchanged.
			return ReadByteInternal(ref ptr, 0);
		}

		/// <summary>
		/// Reads a single byte from a pointer with particular offset.
		/// </summary>
		/// <param name="ptr"></param>
		/// <param name="offset">Memory offset in bytes.</param>
		public static byte ReadByte(IntPtr ptr, int offset)
		{
			return ReadByteInternal(ref ptr, offset);
		}

		/// <summary>
		/// Reads a single char from a pointer.
		/// </summary>
		/// <param name="ptr"></param>
		public static char ReadChar(IntPtr ptr)
		{
			return ReadCharInternal(ref ptr, 0);
		}

		/// <summary>
		/// Reads a single char from a pointer with particular offset.
		/// </summary>
		/// <param name="ptr"></param>
		/// <param name="offset">Memory offset in bytes.</param>
		public static char ReadChar(IntPtr ptr, int offset)
		{
			return ReadCharInternal(ref ptr, offset);
		}

		/// <summary>
		/// Reads a signed 16-bits integer from a pointer.
		/// </summary>
		/// <param name="ptr"></param>
		public static short ReadInt16(IntPtr ptr)
		{
			return ReadInt16Internal(ref ptr, 0);
		}

		/// <summary>
		/// Reads a signed 16-bits integer from a pointer.
		/// </summary>
		/// <param name="ptr"></param>
		/// <param name="offset">Memory offset in bytes.</param>
		public static short ReadInt16(IntPtr ptr, int offset)
		{
			return ReadInt16Internal(ref ptr, offset);
		}

		/// <summary>
		/// Reads a signed 32-bits integer from a pointer.
		/// </summary>
		/// <param name="ptr"></param>
		public static int ReadInt32(IntPtr ptr)
		{
			return ReadInt32Internal(ref ptr, 0);
		}

		/// <summary>
		/// Reads a signed 32-bits integer from a pointer.
		/// </summary>
		/// <param name="ptr"></param>
		/// <param name="offset">Memory offset in bytes.</param>
		public static int ReadInt32(IntPtr ptr, int offset)
		{
			return ReadInt32Internal(ref ptr, offset);
		}

		/// <summary>
		/// Reads a signed 64-bits integer from a pointer.
		/// </summary>
		/// <param name="ptr"></param>
		public static long ReadInt64(IntPtr ptr)
		{
			return ReadInt64Internal(ref ptr, 0);
		}

		/// <summary>
		/// Reads a signed 64-bits integer from a pointer.
		/// </summary>
		/// <param name="ptr"></param>
		/// <param name="offset">Memory offset in bytes.</param>
		public static long ReadInt64(IntPtr ptr, int offset)
		{
			return ReadInt64Internal(ref ptr, offset);
		}

		#endregion

		#region Writer methods

		/// <summary>
		/// Writes a single byte to the pointer.
		/// </summary>
		/// <param name="ptr"></param>
		/// <param name="val"></param>
		public static void WriteByte(IntPtr ptr, byte val)
		{
			WriteByteInternal(ref ptr, 0, val);
		}

		/// <summary>
		/// Writes a single byte to the pointer.
		/// </summary>
		/// <param name="ptr"></param>
		/// <param name="offset">Memory offset in bytes.</param>
		/// <param name="val"></param>
		public static void WriteByte(IntPtr ptr, int offset, byte val)
		{
			WriteByteInternal(ref ptr, offset, val);
		}

		/// <summary>
		/// Writes a signed 16-bits integer to the pointer.
		/// </summary>
		/// <param name="ptr"></param>
		/// <param name="val"></param>
		public static void WriteInt16(IntPtr ptr, short val)
		{
			WriteInt16Internal(ref ptr, 0, val);
		}

		/// <summary>
		/// Writes a signed 16-bits integer to the pointer.
		/// </summary>
		/// <param name="ptr"></param>
		/// param name="offset">Memory offset in bytes.</param>
		/// <param name="val"></param>
		public static void WriteInt16(IntPtr ptr, int offset, short val)
		{
			WriteInt16Internal(ref ptr, offset, val);
		}

		/// <summary>
		/// Writes a signed 32-bits integer to the pointer.
		/// </summary>
		/// <param name="ptr"></param>
		/// <param name="val"></param>
		public static void WriteInt32(IntPtr ptr, int val)
		{
			WriteInt32Internal(ref ptr, 0, val);
		}

		/// <summary>
		/// Writes a signed 32-bits integer to the pointer.
		/// </summary>
		/// <param name="ptr"></param>
		/// param name="offset">Memory offset in bytes.</param>
		/// <param name="val"></param>
		public static void WriteInt32(IntPtr ptr, int offset, int val)
		{
			WriteInt32Internal(ref ptr, offset, val);
		}

		/// <summary>
		/// Writes a signed 64-bits integer to the pointer.
		/// </summary>
		/// <param name="ptr"></param>
		/// <param name="val"></param>
		public static void WriteInt64(IntPtr ptr, long val)
		{
			WriteInt64Internal(ref ptr, 0, val);
		}

		/// <summary>
		/// Writes a signed 64-bits integer to the pointer.
		/// </summary>
		/// <param name="ptr"></param>
		/// param name="offset">Memory offset in bytes.</param>
		/// <param name="val"></param>
		public static void WriteInt64(IntPtr ptr, int offset, long val)
		{
			WriteInt64Internal(ref ptr, offset, val);
		}

		#endregion

		#region Type casting methods

		/// <summary>
		/// Converts an unmanaged pointer to array of unicode strings.
		/// </summary>
		/// <param name="ptr"></param>
		public static string[] PtrToStringArray(IntPtr ptr)
		{
			// Pick an appropriate string marshaler routine,
			// depended on major string format (ansi or unicode).
			//
			switch (Marshal.SystemDefaultCharSize)
			{
				// SystemDefaultCharSize is 2 where strings are UTF-16, and any other value is read
				// as single-byte text.
				case 2: return MemoryMarshaler.PtrToStringUniArray(ptr);
				default: return MemoryMarshaler.PtrToStringAnsiArray(ptr);
			}
		}

		/// <summary>
		/// Converts an unmanaged pointer to unicode string.
		/// </summary>
		/// <param name="ptr"></param>
		public static string PtrToStringUni(IntPtr ptr)
		{
			return PtrToStringUniInternal(ref ptr, 0);
		}

		/// <summary>
		/// Converts an unmanaged pointer to unicode string.
		/// </summary>
		/// <param name="ptr"></param>
		/// <param name="offset">Memory offset in bytes.</param>
		public static string PtrToStringUni(IntPtr ptr, int offset)
		{
			return PtrToStringUniInternal(ref ptr, offset);
		}

		/// <summary>
		/// Converts an unmanaged pointer to unicode string.
		/// </summary>
		/// <param name="ptr"></param>
		/// <param name="offset">Memory offset in bytes.</param>
		/// <param name="length">Length of string in bytes</param>
		public static string PtrToStringUni(IntPtr ptr, int offset, int length)
		{
			return PtrToStringUniInternal(ref ptr, offset, length);
		}

		/// <summary>
		/// Converts an unmanaged pointer to unicode string.
		/// </summary>
		/// <param name="ptr"></param>
		/// <param name="offset">Memory offset in bytes.</param>
		private static string PtrToStringUniInternal(ref IntPtr ptr, int offset)
		{
			StringBuilder value = new StringBuilder();
			char ch;

			// offset stays fixed while ptr moves 2 bytes per character, so character k is read at
			// ptr + offset + 2k. Through ref, the caller's pointer ends advanced by twice the
			// string length.
			while ((ch = MemoryMarshaler.ReadCharInternal(ref ptr, offset)) != '\0')
			{
				value.Append(ch);

				// In memory we shouldn't care about
				// offset size, which may be changed during
				// a read/write operations.
				ptr = MemoryMarshaler.Advance(ptr, 2);
			}

			return value.ToString();
		}

		/// <summary>
		/// Converts an unmanaged pointer to unicode string.
		/// </summary>
		/// <param name="ptr"></param>
		/// <param name="offset">Memory offset in bytes.</param>
		/// <param name="length">Length of string in bytes</param>
		public static string PtrToStringUniInternal(ref IntPtr ptr, int offset, int length)
		{
			// length counts bytes, the two of the '\0' included. A length of 2 makes an empty
			// array that CopyFromPtr rejects, and less fails with OverflowException on the
			// negative array size. The copy is also capped at MaxBufferSize.
			byte[] dest = new byte[length - 2]; // required due '\0'

			// copy unicode string from unmanaged memory to managed array.
			MemoryMarshaler.CopyFromPtr(ptr, dest, offset, 0, length - 2);
			return Encoding.Unicode.GetString(dest);
		}

		/// <summary>
		/// Converts an unmanaged pointer to array of unicode strings.
		/// </summary>
		/// <param name="ptr"></param>
		public static string[] PtrToStringUniArray(IntPtr ptr)
		{
			ArrayList values = new ArrayList();
			string value = null;
			// Each call leaves ptr on the terminating zero, and the +2 steps over it to the next
			// string. An empty string, meaning a second zero in a row, ends the list. "ab\0c\0\0"
			// gives { "ab", "c" }, and a leading zero gives an empty array.
			while ((value = MemoryMarshaler.PtrToStringUniInternal(ref ptr, 0)) != string.Empty)
			{
				values.Add(value);
				ptr = (IntPtr)checked(ptr.ToInt64() + 2); // + sizeof(short)
			}

			string[] valuesArray = new string[values.Count];
			values.CopyTo(valuesArray);

			return valuesArray;
		}

		/// <summary>
		/// Converts an unmanaged pointer to ansi string.
		/// </summary>
		/// <param name="ptr"></param>
		public static string PtrToStringAnsi(IntPtr ptr)
		{
			return PtrToStringAnsiInternal(ref ptr, 0);
		}

		/// <summary>
		/// Converts an unmanaged pointer to array of ansi strings.
		/// </summary>
		/// <param name="ptr"></param>
		public static string[] PtrToStringAnsiArray(IntPtr ptr)
		{
			ArrayList values = new ArrayList();
			string value = null;
			// This uses the same layout with single-byte characters, so the terminator is skipped
			// with +1.
			while ((value = MemoryMarshaler.PtrToStringAnsiInternal(ref ptr, 0)) != string.Empty)
			{
				values.Add(value);
				ptr = (IntPtr)checked(ptr.ToInt64() + 1); // + sizeof(char)
			}

			string[] valuesArray = new string[values.Count];
			values.CopyTo(valuesArray);

			return valuesArray;
		}

		/// <summary>
		/// Converts an unmanaged pointer to ansi string.
		/// </summary>
		/// <param name="ptr"></param>
		/// <param name="offset">Memory offset in bytes.</param>
		private static string PtrToStringAnsiInternal(ref IntPtr ptr, int offset)
		{
			StringBuilder value = new StringBuilder();
			byte ch;

			// Each byte is widened straight to a char, so bytes above 0x7F become U+0080 to U+00FF
			// rather than characters from the system ANSI code page.
			while ((ch = MemoryMarshaler.ReadByte(ptr, offset)) != zero)
			{
				value.Append((char)ch);

				// In memory we shouldn't care about
				// offset size, which may be changed during
				// a read/write operations.
				ptr = MemoryMarshaler.Advance(ptr, 1);
			}

			return value.ToString();
		}

		/// <summary>
		/// Marshals a managed structure to unmanaged memory, releasing any reference held there before.
		/// </summary>
		/// <param name="ptr">Handle to the memory.</param>
		/// <param name="structure">Managed structure.</param>
		public static void StructureToPtr(IntPtr ptr, object structure)
		{
			// With fDeleteOld set to true, references held by the structure already stored at ptr
			// are freed first. The block must therefore hold a valid marshaled instance of the
			// same type, not fresh or random memory.
			Marshal.StructureToPtr(structure, ptr, true);
		}

		#endregion

		#region Native object calls

		/// <summary>
		/// Overwrites memory with zeros. This method makes certain that the
		/// compiler cannot optimize it away.
		/// </summary>
		public static unsafe void SecureZeroMemory(IntPtr ptr, int bufLength)
		{
			if (ptr == IntPtr.Zero)
				return;

			// bufLength must be zero or positive, because the countdown below ends only at exactly
			// zero.
			if (bufLength == 0)
				return;

			try
			{
				// Convert a pointer to pin to point on 
				// the pointer which is length of our buffer.
				byte* raw = (byte*)ptr;

				while (bufLength-- != 0)
				{
					*raw++ = zero;
				}
			}
			catch { }
		}

		#endregion

		#region Copy methods

		/// <summary>
		/// Copies bytes from unmanaged memory to a managed array.
		/// </summary>
		public static void CopyFromPtr([In, Out] IntPtr source, [In, Out] byte[] destination, int length)
		{
			CopyMemoryInternal(ref source, ref destination, 0, 0, length, CopyDirection.FromPointer);
		}

		/// <summary>
		/// Copies bytes from unmanaged memory to a managed array.
		/// </summary>
		public static void CopyFromPtr([In, Out] IntPtr source, [In, Out] byte[] destination, int srcOffset, int dstOffset, int length)
		{
			CopyMemoryInternal(ref source, ref destination, srcOffset, dstOffset, length, CopyDirection.FromPointer);
		}

		/// <summary>
		/// Copies bytes from a managed array to unmanaged memory.
		/// </summary>
		public static void CopyToPtr([In, Out] byte[] source, [In, Out] IntPtr destination, int length)
		{
			CopyMemoryInternal(ref destination, ref source, 0, 0, length, CopyDirection.ToPointer);
		}

		/// <summary>
		/// Copies bytes from a managed array to unmanaged memory.
		/// </summary>
		public static void CopyToPtr([In, Out] byte[] source, [In, Out] IntPtr destination, int srcOffset, int dstOffset, int length)
		{
			CopyMemoryInternal(ref destination, ref source, srcOffset, dstOffset, length, CopyDirection.ToPointer);
		}

		/// <summary>
		/// This is the shared core for byte arrays, and ptr is always the native side whatever the
		/// direction. Offsets and length are byte counts passed straight to the offset overload of
		/// CopyMemory, which caps length at MaxBufferSize. Only the array-side offset is checked,
		/// against the element count. The native offset plus length must stay inside the native
		/// block, because nothing here tests it.
		/// </summary>
		internal static unsafe void CopyMemoryInternal([In, Out] ref IntPtr ptr, [In, Out] ref byte[] bytes, int srcOffset, int dstOffset, int length, CopyDirection direction)
		{
			if (ptr == IntPtr.Zero)
				throw new ArgumentNullException("ptr");

			if (bytes == null)
				throw new ArgumentNullException("bytes");

			// Taking &bytes[0] in fixed would throw IndexOutOfRangeException for an empty array,
			// so this check reports an ArgumentException instead.
			if (bytes.Length == 0)
				throw new ArgumentException("The array to copy to or from is not initialized.");

			if (length < 0)
				throw new ArgumentException("The length of memory block to copy cannot be negative.");

			// Pinning stops the garbage collector from moving the array while native code reads or
			// writes it.
			fixed (byte* pointer = &bytes[0])
			{
				// A direction other than the two cases below copies nothing and returns without
				// error.
				switch (direction)
				{
					case CopyDirection.FromPointer:
						if (dstOffset < 0 || dstOffset >= bytes.Length)
							throw new ArgumentOutOfRangeException("dstOffset", "The destination offset was less than zero or the destination offset is greater than or equal to the length of array.");
						MemoryMarshaler.CopyMemory((IntPtr)pointer, ptr, dstOffset, srcOffset, length);
						break;

					case CopyDirection.ToPointer:
						if (srcOffset < 0 || srcOffset >= bytes.Length)
							throw new ArgumentOutOfRangeException("srcOffset", "The source offset was less than zero or the source offset is greater than or equal to the length of array.");
						MemoryMarshaler.CopyMemory(ptr, (IntPtr)pointer, dstOffset, srcOffset, length);
						break;
				}
			}
		}

		/// <summary>
		/// Copies 32-bits integers from unmanaged memory to a managed array.
		/// </summary>
		public static void CopyFromPtr([In, Out] IntPtr source, [In, Out] int[] destination, int length)
		{
			CopyMemoryInternal(ref source, ref destination, 0, 0, length, CopyDirection.FromPointer);
		}

		/// <summary>
		/// Copies 32-bits integers from unmanaged memory to a managed array.
		/// </summary>
		public static void CopyFromPtr([In, Out] IntPtr source, [In, Out] int[] destination, int srcOffset, int dstOffset, int length)
		{
			CopyMemoryInternal(ref source, ref destination, srcOffset, dstOffset, length, CopyDirection.FromPointer);
		}

		/// <summary>
		/// Copies 32-bits integers from a managed array to unmanaged memory.
		/// </summary>
		public static void CopyToPtr([In, Out] int[] source, [In, Out] IntPtr destination, int length)
		{
			CopyMemoryInternal(ref destination, ref source, 0, 0, length, CopyDirection.ToPointer);
		}

		/// <summary>
		/// Copies 32-bits integers from a managed array to unmanaged memory.
		/// </summary>
		public static void CopyToPtr([In, Out] int[] source, [In, Out] IntPtr destination, int srcOffset, int dstOffset, int length)
		{
			CopyMemoryInternal(ref destination, ref source, srcOffset, dstOffset, length, CopyDirection.ToPointer);
		}

		/// <summary>
		/// Same rules as the byte[] overload. Offsets and length are still bytes, while the offset
		/// check counts int elements.
		/// </summary>
		internal static unsafe void CopyMemoryInternal([In, Out] ref IntPtr ptr, [In, Out] ref int[] integers, int srcOffset, int dstOffset, int length, CopyDirection direction)
		{
			if (ptr == IntPtr.Zero)
				throw new ArgumentNullException("ptr");

			if (integers == null)
				throw new ArgumentNullException("integers");

			if (integers.Length == 0)
				throw new ArgumentException("The array to copy to or from is not initialized.");

			if (length < 0)
				throw new ArgumentException("The length of memory block to copy cannot be negative.");

			fixed (int* pointer = &integers[0])
			{
				switch (direction)
				{
					case CopyDirection.FromPointer:
						if (dstOffset < 0 || dstOffset >= integers.Length)
							throw new ArgumentOutOfRangeException("dstOffset", "The destination offset was less than zero or the destination offset is greater than or equal to the length of array.");
						MemoryMarshaler.CopyMemory((IntPtr)pointer, ptr, dstOffset, srcOffset, length);
						break;

					case CopyDirection.ToPointer:
						if (srcOffset < 0 || srcOffset >= integers.Length)
							throw new ArgumentOutOfRangeException("srcOffset", "The source offset was less than zero or the source offset is greater than or equal to the length of array.");
						MemoryMarshaler.CopyMemory(ptr, (IntPtr)pointer, dstOffset, srcOffset, length);
						break;
				}
			}
		}

		/// <summary>
		/// Copies 16-bits integers from unmanaged memory to a managed array.
		/// </summary>
		public static void CopyFromPtr([In, Out] IntPtr source, [In, Out] short[] destination, int length)
		{
			CopyMemoryInternal(ref source, ref destination, 0, 0, length, CopyDirection.FromPointer);
		}

		/// <summary>
		/// Copies 16-bits integers from unmanaged memory to a managed array.
		/// </summary>
		public static void CopyFromPtr([In, Out] IntPtr source, [In, Out] short[] destination, int srcOffset, int dstOffset, int length)
		{
			CopyMemoryInternal(ref source, ref destination, srcOffset, dstOffset, length, CopyDirection.FromPointer);
		}

		/// <summary>
		/// Copies 16-bits integers from a managed array to unmanaged memory.
		/// </summary>
		public static void CopyToPtr([In, Out] short[] source, [In, Out] IntPtr destination, int length)
		{
			CopyMemoryInternal(ref destination, ref source, 0, 0, length, CopyDirection.ToPointer);
		}

		/// <summary>
		/// Copies 16-bits integers from a managed array to unmanaged memory.
		/// </summary>
		public static void CopyToPtr([In, Out] short[] source, [In, Out] IntPtr destination, int srcOffset, int dstOffset, int length)
		{
			CopyMemoryInternal(ref destination, ref source, srcOffset, dstOffset, length, CopyDirection.ToPointer);
		}

		/// <summary>
		/// Same rules as the byte[] overload. Offsets and length are bytes, while the offset check
		/// counts short elements.
		/// </summary>
		internal static unsafe void CopyMemoryInternal([In, Out] ref IntPtr ptr, [In, Out] ref short[] shorts, int srcOffset, int dstOffset, int length, CopyDirection direction)
		{
			if (ptr == IntPtr.Zero)
				throw new ArgumentNullException("ptr");

			if (shorts == null)
				throw new ArgumentNullException("shorts");

			if (shorts.Length == 0)
				throw new ArgumentException("The array to copy to or from is not initialized.");

			if (length < 0)
				throw new ArgumentException("The length of memory block to copy cannot be negative.");

			fixed (short* pointer = &shorts[0])
			{
				switch (direction)
				{
					case CopyDirection.FromPointer:
						if (dstOffset < 0 || dstOffset >= shorts.Length)
							throw new ArgumentOutOfRangeException("dstOffset", "The destination offset was less than zero or the destination offset is greater than or equal to the length of array.");
						MemoryMarshaler.CopyMemory((IntPtr)pointer, ptr, dstOffset, srcOffset, length);
						break;

					case CopyDirection.ToPointer:
						if (srcOffset < 0 || srcOffset >= shorts.Length)
							throw new ArgumentOutOfRangeException("srcOffset", "The source offset was less than zero or the source offset is greater than or equal to the length of array.");
						MemoryMarshaler.CopyMemory(ptr, (IntPtr)pointer, dstOffset, srcOffset, length);
						break;
				}
			}
		}

		/// <summary>
		/// Copies 64-bits integers from unmanaged memory to a managed array.
		/// </summary>
		public static void CopyFromPtr([In, Out] IntPtr source, [In, Out] long[] destination, int length)
		{
			CopyMemoryInternal(ref source, ref destination, 0, 0, length, CopyDirection.FromPointer);
		}

		/// <summary>
		/// Copies 64-bits integers from unmanaged memory to a managed array.
		/// </summary>
		public static void CopyFromPtr([In, Out] IntPtr source, [In, Out] long[] destination, int srcOffset, int dstOffset, int length)
		{
			CopyMemoryInternal(ref source, ref destination, srcOffset, dstOffset, length, CopyDirection.FromPointer);
		}

		/// <summary>
		/// Copies 64-bits integers from a managed array to unmanaged memory.
		/// </summary>
		public static void CopyToPtr([In, Out] long[] source, [In, Out] IntPtr destination, int length)
		{
			CopyMemoryInternal(ref destination, ref source, 0, 0, length, CopyDirection.ToPointer);
		}

		/// <summary>
		/// Copies 64-bits integers from a managed array to unmanaged memory.
		/// </summary>
		public static void CopyToPtr([In, Out] long[] source, [In, Out] IntPtr destination, int srcOffset, int dstOffset, int length)
		{
			CopyMemoryInternal(ref destination, ref source, srcOffset, dstOffset, length, CopyDirection.ToPointer);
		}

		/// <summary>
		/// Same rules as the byte[] overload. Offsets and length are bytes, while the offset check
		/// counts long elements.
		/// </summary>
		internal static unsafe void CopyMemoryInternal([In, Out] ref IntPtr ptr, [In, Out] ref long[] longs, int srcOffset, int dstOffset, int length, CopyDirection direction)
		{
			if (ptr == IntPtr.Zero)
				throw new ArgumentNullException("ptr");

			if (longs == null)
				throw new ArgumentNullException("longs");

			if (longs.Length == 0)
				throw new ArgumentException("The array to copy to or from is not initialized.");

			if (length < 0)
				throw new ArgumentException("The length of memory block to copy cannot be negative.");

			fixed (long* pointer = &longs[0])
			{
				switch (direction)
				{
					case CopyDirection.FromPointer:
						if (dstOffset < 0 || dstOffset >= longs.Length)
							throw new ArgumentOutOfRangeException("dstOffset", "The destination offset was less than zero or the destination offset is greater than or equal to the length of array.");
						MemoryMarshaler.CopyMemory((IntPtr)pointer, ptr, dstOffset, srcOffset, length);
						break;

					case CopyDirection.ToPointer:
						if (srcOffset < 0 || srcOffset >= longs.Length)
							throw new ArgumentOutOfRangeException("srcOffset", "The source offset was less than zero or the source offset is greater than or equal to the length of array.");
						MemoryMarshaler.CopyMemory(ptr, (IntPtr)pointer, dstOffset, srcOffset, length);
						break;
				}
			}
		}

		/// <summary>
		/// Copies single precision numbers from unmanaged memory to a managed array.
		/// </summary>
		public static void CopyFromPtr([In, Out] IntPtr source, [In, Out] float[] destination, int length)
		{
			CopyMemoryInternal(ref source, ref destination, 0, 0, length, CopyDirection.FromPointer);
		}

		/// <summary>
		/// Copies single precision numbers from unmanaged memory to a managed array.
		/// </summary>
		public static void CopyFromPtr([In, Out] IntPtr source, [In, Out] float[] destination, int srcOffset, int dstOffset, int length)
		{
			CopyMemoryInternal(ref source, ref destination, srcOffset, dstOffset, length, CopyDirection.FromPointer);
		}

		/// <summary>
		/// Copies single precision numbers from a managed array to unmanaged memory.
		/// </summary>
		public static void CopyToPtr([In, Out] float[] source, [In, Out] IntPtr destination, int length)
		{
			CopyMemoryInternal(ref destination, ref source, 0, 0, length, CopyDirection.ToPointer);
		}

		/// <summary>
		/// Copies single precision numbers from a managed array to unmanaged memory.
		/// </summary>
		public static void CopyToPtr([In, Out] float[] source, [In, Out] IntPtr destination, int srcOffset, int dstOffset, int length)
		{
			CopyMemoryInternal(ref destination, ref source, srcOffset, dstOffset, length, CopyDirection.ToPointer);
		}

		/// <summary>
		/// Same rules as the byte[] overload. Offsets and length are bytes, while the offset check
		/// counts float elements.
		/// </summary>
		internal static unsafe void CopyMemoryInternal([In, Out] ref IntPtr ptr, [In, Out] ref float[] singles, int srcOffset, int dstOffset, int length, CopyDirection direction)
		{
			if (ptr == IntPtr.Zero)
				throw new ArgumentNullException("ptr");

			if (singles == null)
				throw new ArgumentNullException("singles");

			if (singles.Length == 0)
				throw new ArgumentException("The array to copy to or from is not initialized.");

			if (length < 0)
				throw new ArgumentException("The length of memory block to copy cannot be negative.");

			fixed (float* pointer = &singles[0])
			{
				switch (direction)
				{
					case CopyDirection.FromPointer:
						if (dstOffset < 0 || dstOffset >= singles.Length)
							throw new ArgumentOutOfRangeException("dstOffset", "The destination offset was less than zero or the destination offset is greater than or equal to the length of array.");
						MemoryMarshaler.CopyMemory((IntPtr)pointer, ptr, dstOffset, srcOffset, length);
						break;

					case CopyDirection.ToPointer:
						if (srcOffset < 0 || srcOffset >= singles.Length)
							throw new ArgumentOutOfRangeException("srcOffset", "The source offset was less than zero or the source offset is greater than or equal to the length of array.");
						MemoryMarshaler.CopyMemory(ptr, (IntPtr)pointer, dstOffset, srcOffset, length);
						break;
				}
			}
		}

		/// <summary>
		/// Copies characters from unmanaged memory to a managed array.
		/// </summary>
		public static void CopyFromPtr([In, Out] IntPtr source, [In, Out] char[] destination, int length)
		{
			CopyMemoryInternal(ref source, ref destination, 0, 0, length, CopyDirection.FromPointer);
		}

		/// <summary>
		/// Copies characters from unmanaged memory to a managed array.
		/// </summary>
		public static void CopyFromPtr([In, Out] IntPtr source, [In, Out] char[] destination, int srcOffset, int dstOffset, int length)
		{
			CopyMemoryInternal(ref source, ref destination, srcOffset, dstOffset, length, CopyDirection.FromPointer);
		}

		/// <summary>
		/// Copies characters from a managed array to unmanaged memory.
		/// </summary>
		public static void CopyToPtr([In, Out] char[] source, [In, Out] IntPtr destination, int length)
		{
			CopyMemoryInternal(ref destination, ref source, 0, 0, length, CopyDirection.ToPointer);
		}

		/// <summary>
		/// Copies characters from a managed array to unmanaged memory.
		/// </summary>
		public static void CopyToPtr([In, Out] char[] source, [In, Out] IntPtr destination, int srcOffset, int dstOffset, int length)
		{
			CopyMemoryInternal(ref destination, ref source, srcOffset, dstOffset, length, CopyDirection.ToPointer);
		}

		/// <summary>
		/// Same rules as the byte[] overload. Offsets and length are bytes, while the offset check
		/// counts char elements.
		/// </summary>
		internal static unsafe void CopyMemoryInternal([In, Out] ref IntPtr ptr, [In, Out] ref char[] chars, int srcOffset, int dstOffset, int length, CopyDirection direction)
		{
			if (ptr == IntPtr.Zero)
				throw new ArgumentNullException("ptr");

			if (chars == null)
				throw new ArgumentNullException("chars");

			if (chars.Length == 0)
				throw new ArgumentException("The array to copy to or from is not initialized.");

			if (length < 0)
				throw new ArgumentException("The length of memory block to copy cannot be negative.");

			fixed (char* pointer = &chars[0])
			{
				switch (direction)
				{
					case CopyDirection.FromPointer:
						if (dstOffset < 0 || dstOffset >= chars.Length)
							throw new ArgumentOutOfRangeException("dstOffset", "The destination offset was less than zero or the destination offset is greater than or equal to the length of array.");
						MemoryMarshaler.CopyMemory((IntPtr)pointer, ptr, dstOffset, srcOffset, length);
						break;

					case CopyDirection.ToPointer:
						if (srcOffset < 0 || srcOffset >= chars.Length)
							throw new ArgumentOutOfRangeException("srcOffset", "The source offset was less than zero or the source offset is greater than or equal to the length of array.");
						MemoryMarshaler.CopyMemory(ptr, (IntPtr)pointer, dstOffset, srcOffset, length);
						break;
				}
			}
		}

		/// <summary>
		/// Copies double precision numbers from unmanaged memory to a managed array.
		/// </summary>
		public static void CopyFromPtr([In, Out] IntPtr source, [In, Out] double[] destination, int length)
		{
			CopyMemoryInternal(ref source, ref destination, 0, 0, length, CopyDirection.FromPointer);
		}

		/// <summary>
		/// Copies double precision numbers from unmanaged memory to a managed array.
		/// </summary>
		public static void CopyFromPtr([In, Out] IntPtr source, [In, Out] double[] destination, int srcOffset, int dstOffset, int length)
		{
			CopyMemoryInternal(ref source, ref destination, srcOffset, dstOffset, length, CopyDirection.FromPointer);
		}

		/// <summary>
		/// Copies double precision numbers from a managed array to unmanaged memory.
		/// </summary>
		public static void CopyToPtr([In, Out] double[] source, [In, Out] IntPtr destination, int length)
		{
			CopyMemoryInternal(ref destination, ref source, 0, 0, length, CopyDirection.ToPointer);
		}

		/// <summary>
		/// Copies double precision numbers from a managed array to unmanaged memory.
		/// </summary>
		public static void CopyToPtr([In, Out] double[] source, [In, Out] IntPtr destination, int srcOffset, int dstOffset, int length)
		{
			CopyMemoryInternal(ref destination, ref source, srcOffset, dstOffset, length, CopyDirection.ToPointer);
		}

		/// <summary>
		/// Same rules as the byte[] overload. Offsets and length are bytes, while the offset check
		/// counts double elements.
		/// </summary>
		internal static unsafe void CopyMemoryInternal([In, Out] ref IntPtr ptr, [In, Out] ref double[] doubles, int srcOffset, int dstOffset, int length, CopyDirection direction)
		{
			if (ptr == IntPtr.Zero)
				throw new ArgumentNullException("ptr");

			if (doubles == null)
				throw new ArgumentNullException("doubles");

			if (doubles.Length == 0)
				throw new ArgumentException("The array to copy to or from is not initialized.");

			if (length < 0)
				throw new ArgumentException("The length of memory block to copy cannot be negative.");

			fixed (double* pointer = &doubles[0])
			{
				switch (direction)
				{
					case CopyDirection.FromPointer:
						if (dstOffset < 0 || dstOffset >= doubles.Length)
							throw new ArgumentOutOfRangeException("dstOffset", "The destination offset was less than zero or the destination offset is greater than or equal to the length of array.");
						MemoryMarshaler.CopyMemory((IntPtr)pointer, ptr, dstOffset, srcOffset, length);
						break;

					case CopyDirection.ToPointer:
						if (srcOffset < 0 || srcOffset >= doubles.Length)
							throw new ArgumentOutOfRangeException("srcOffset", "The source offset was less than zero or the source offset is greater than or equal to the length of array.");
						MemoryMarshaler.CopyMemory(ptr, (IntPtr)pointer, dstOffset, srcOffset, length);
						break;
				}
			}
		}

		/// <summary>
		/// Copies a block of memory to the destination moved by particular offset.
		/// </summary>
		public static unsafe void CopyMemory(IntPtr dst, IntPtr src, int dstOffset, int length)
		{
			// The offset is added to a byte pointer, so it counts bytes whatever element type the
			// caller works with.
			MemoryMarshaler.CopyMemory((byte*)dst + dstOffset, (byte*)src, Math.Min(length, MaxBufferSize));
		}

		/// <summary>
		/// Copies a block of memory with particular offsets of destination and source.
		/// </summary>
		public static unsafe void CopyMemory(IntPtr dst, IntPtr src, int dstOffset, int srcOffset, int length)
		{
			MemoryMarshaler.CopyMemory((byte*)dst + dstOffset, (byte*)src + srcOffset, Math.Min(length, MaxBufferSize));
		}

		/// <summary>
		/// Copies a block of memory from one location to another.
		/// </summary>
		public static void CopyMemory(IntPtr dst, IntPtr src, int length)
		{
			// RtlMoveMemory handles overlapping blocks, so this overload needs no direction test.
			MemoryMarshaler.MoveMemory(dst, src, Math.Min(length, MaxBufferSize));
		}

		/// <summary>
		/// Copies a block of memory byte by byte, also when the source and destination blocks overlap.
		/// </summary>
		internal static unsafe void CustomCopyMemory(IntPtr dst, IntPtr src, int length)
		{
			// The cap applies before the direction test, so at most MaxBufferSize bytes move.
			length = Math.Min(length, MaxBufferSize);
			byte* source = (byte*)src;
			byte* destination = (byte*)dst;

			// When source lies above destination, copying forward reads each overlapping byte
			// before it is overwritten.
			if (source > destination)
			{
				// length must not be negative, because the loop stops only at exactly zero.
				for (; length != 0; length--)
				{
					*destination++ = *source++;
				}
				return;
			}

			if (source < destination)
			{
				// When source lies below destination, copying backward from the end keeps the
				// overlap intact. For src 100, dst 102 and length 4, byte 103 goes to 105 first.
				// Equal pointers copy nothing.
				source += length;
				destination += length;
				for (; length != 0; length--)
				{
					*--destination = *--source;
				}
			}
		}

		internal static unsafe void CopyMemory(byte* dst, byte* src, int length)
		{
			// This cap repeats the one in the calling overloads, so no path moves more than
			// MaxBufferSize bytes in one call.
			MemoryMarshaler.MoveMemory(dst, src, Math.Min(length, MaxBufferSize));
		}

		internal static unsafe void CopyMemory(void* dst, void* src, int length)
		{
			MemoryMarshaler.MoveMemory(dst, src, Math.Min(length, MaxBufferSize));
		}

		#endregion

		#region Native API calls

		/// <summary>
		/// Retrieves the handle to the calling process's default heap.
		/// </summary>
		/// <returns>An open handle to the heap.</returns>
		[DllImport(KERNEL32, CallingConvention = CallingConvention.Winapi, SetLastError = true)]
		private static extern IntPtr GetProcessHeap();

		/// <summary>
		/// Retrieves information about a block of memory specified by its pointer.
		/// </summary>
		/// <param name="hHeap">A handle to the heap.</param>
		/// <param name="dwFlags">Flags for this operation. See HeapAlloc for additional information.</param>
		/// <param name="lpMem">A pointer to the memory whose size is to be determined.</param>
		/// <returns>
		/// If the function is successful, it returns the memory-block size.
		/// If the memory block specified by the <paramref name="lpMem"/> parameter 
		/// is a nonmovable memory block that has been discarded, the return value is (DWORD) -1.
		/// </returns>
		[DllImport(KERNEL32)]
		private static extern int HeapSize
		(
		 [In] IntPtr hHeap,
		 [In] int dwFlags,
		 [In] IntPtr lpMem
		 );

		/// <summary>
		/// Retrieves information about a block of memory specified by its pointer.
		/// </summary>
		/// <param name="hHeap">A handle to the heap.</param>
		/// <param name="dwFlags">Flags for this operation. See HeapAlloc for additional information.</param>
		/// <param name="lpMem">A pointer to the memory whose size is to be determined.</param>
		/// <returns>
		/// If the function is successful, it returns the memory-block size.
		/// If the memory block specified by the <paramref name="lpMem"/> parameter 
		/// is a nonmovable memory block that has been discarded, the return value is (DWORD) -1.
		/// </returns>
		[DllImport(KERNEL32)]
		private static unsafe extern int HeapSize
		(
		 [In] IntPtr hHeap,
		 [In] int dwFlags,
		 [In] void* lpMem
		 );

		/// <summary>
		/// Allocates a block of memory from a heap. The allocated memory is not movable.
		/// </summary>
		/// <param name="hHeap">A handle to the heap.</param>
		/// <param name="dwFlags">Flags for this operation. See HeapAlloc for additional information.</param>
		/// <param name="dwBytes">The number of bytes to be allocated.</param>
		/// <returns>
		/// If the function succeeds, the return value is a pointer to the allocated memory block. 
		/// If the function fails, the return value is <see langword="null"/>.
		/// </returns>
		[DllImport(KERNEL32)]
		private static extern IntPtr HeapAlloc
		(
		 [In] IntPtr hHeap,
		 [In] int dwFlags,
		 [In] int dwBytes
		 );

		/// <summary>
		/// Frees a memory block allocated from a heap by the HeapAlloc or HeapReAlloc function.
		/// </summary>
		/// <param name="hHeap">A handle to the heap.</param>
		/// <param name="dwFlags">Flags for this operation. See HeapAlloc for additional information.</param>
		/// <param name="lpMem">
		/// A pointer to the memory block to be freed. 
		/// This pointer is returned by the HeapAlloc or HeapReAlloc function.
		/// </param>
		/// <returns></returns>
		[DllImport(KERNEL32, CallingConvention = CallingConvention.Winapi, SetLastError = true)]
		private static extern bool HeapFree
		(
		 [In] IntPtr hHeap,
		 [In] int dwFlags,
		 [In] IntPtr lpMem
		 );

		/// <summary>
		/// Enables a calling thread to determine whether a block appears 
		/// to be valid without accessing the memory.
		/// </summary>
		/// <param name="hHeap">A handle to the heap.</param>
		/// <param name="dwFlags">Flags for this operation. See HeapAlloc for additional information.</param>
		/// <param name="lpMem">
		/// A pointer to the memory block to validate. The HeapAlloc function returns this pointer.
		/// </param>
		/// <returns>
		/// If the block appears to be valid, the return value is nonzero. 
		/// If the block is not valid, the return value is zero.
		/// </returns>
		[DllImport(KERNEL32)]
		private static extern bool HeapValidate
		(
		 [In] IntPtr hHeap,
		 [In] int dwFlags,
		 [In] IntPtr lpMem
		 );

		/// <summary>
		/// Enables a calling thread to determine whether a block appears 
		/// to be valid without accessing the memory.
		/// </summary>
		/// <param name="hHeap">A handle to the heap.</param>
		/// <param name="dwFlags">Flags for this operation. See HeapAlloc for additional information.</param>
		/// <param name="lpMem">
		/// A pointer to the memory block to validate. The HeapAlloc function returns this pointer.
		/// </param>
		/// <returns>
		/// If the block appears to be valid, the return value is nonzero. 
		/// If the block is not valid, the return value is zero.
		/// </returns>
		[DllImport(KERNEL32)]
		private static unsafe extern bool HeapValidate
		(
		 [In] IntPtr hHeap,
		 [In] int dwFlags,
		 [In] void* lpMem
		 );

		/// <summary>
		/// Function moves a block of memory from one location to another.
		/// </summary>
		/// <param name="Destination">In. A pointer to the starting address of the destination block of memory.</param>
		/// <param name="Source">In. A pointer to the starting address of the source block of memory.</param>
		/// <param name="Length">In. The size of the memory block, in bytes.</param>
		/// <returns>
		/// If the operation completes successfully, the return value is nonzero.
		/// </returns>
		[DllImport(KERNEL32, EntryPoint = "RtlMoveMemory")]
		private static extern bool MoveMemory
		(
		 [In] IntPtr Destination,
		 [In] IntPtr Source,
		 [In] int Length
		 );

		/// <summary>
		/// Function moves a block of memory from one location to another.
		/// </summary>
		/// <param name="Destination">In. A pointer to the starting address of the destination block of memory.</param>
		/// <param name="Source">In. A pointer to the starting address of the source block of memory.</param>
		/// <param name="Length">In. The size of the memory block, in bytes.</param>
		/// <returns>
		/// If the operation completes successfully, the return value is nonzero.
		/// </returns>
		[DllImport(KERNEL32, EntryPoint = "RtlMoveMemory")]
		private static unsafe extern bool MoveMemory
		(
		 [In] byte* Destination,
		 [In] byte* Source,
		 [In] int Length
		 );

		/// <summary>
		/// Function moves a block of memory from one location to another.
		/// </summary>
		/// <param name="Destination">In. A pointer to the starting address of the destination block of memory.</param>
		/// <param name="Source">In. A pointer to the starting address of the source block of memory.</param>
		/// <param name="Length">In. The size of the memory block, in bytes.</param>
		/// <returns>
		/// If the operation completes successfully, the return value is nonzero.
		/// </returns>
		[DllImport(KERNEL32, EntryPoint = "RtlMoveMemory")]
		private static unsafe extern bool MoveMemory
		(
		 [In] void* Destination,
		 [In] void* Source,
		 [In] int Length
		 );

		#endregion

		#region Native binding optimization

		/// <summary>
		/// Static type constructor activated per application domain instance, may
		/// prelink needed managed and native methods with a function 
		/// <see cref="Marshal.PrelinkAll(Type)"/>.
		/// </summary>
		static MemoryMarshaler() 
		{
			// Pre-link all declared P/Invoke methods, may help signify perf problems
			//
			Marshal.PrelinkAll(typeof(MemoryMarshaler));
			
			// Initialize default heap memory handle for manipulating with blocks of
			// allocated memory.
			// 
			MemoryMarshaler.hHeap = MemoryMarshaler.GetProcessHeap();
			if (MemoryMarshaler.hHeap == IntPtr.Zero)
			{
				// GetLastWin32Error is meaningful here because GetProcessHeap is declared with
				// SetLastError = true. Thrown from the static constructor, the error reaches
				// callers as TypeInitializationException, and the type stays unusable in this
				// application domain.
				int ret = Marshal.GetLastWin32Error();
				throw new Win32Exception(ret, NativeErrorHelper.GetErrorMessage(ret));
			}

			// Cache a zero constant, we will use it as minor iterator in some
			// calls (for an ex. PtrToStringAnsi*) and zero in SecureZeroMemory call.
			//
			MemoryMarshaler.zero = 0;

			// Cache a maximum buffer size of core buffer in this type.
			// Note that this value assigned from BUFFER_SIZE constant
			// but you may set it manually.
			//
			MemoryMarshaler.maxBufferLength = BUFFER_SIZE;
		}

		#endregion
		#endregion

		#region Instance interface

		/// <summary>
		/// Gets whether the size of the memory block is known.
		/// </summary>
		protected internal bool WithSize
		{
			get { return this.sized; }
		}

		/// <summary>
		/// Moves the internal memory pointer by particular size.
		/// </summary>
		/// <param name="cbLength">Offset to increment memory pointer.</param>
		public void Advance(int cbLength)
		{
			long address = this.lpMem.ToInt64();
			// Checked addition throws OverflowException instead of wrapping. A negative cbLength
			// moves the position back.
			address = checked(address + cbLength);
			// offset keeps the distance from the start of the block, which Dispose goes back to.
			this.offset += cbLength;

			// memSize counts the bytes left after the position, and going below zero marks the
			// block as used up. With memSize 24 and 16-byte structures, the first Advance leaves 8
			// and the second leaves -8, so the next checked ToStructure returns null.
			if (this.WithSize)
				this.memSize -= cbLength;

			this.lpMem = (IntPtr)address;
		}

		/// <summary>
		/// Converts the memory at the current position to a structure and moves the position after it.
		/// </summary>
		/// <param name="type">The structure type.</param>
		public object ToStructure(Type type)
		{
			return this.ToStructure(type, true);
		}

		/// <summary>
		/// Converts the memory at the current position to a structure.
		/// </summary>
		/// <param name="type">The structure type.</param>
		/// <param name="moveOffset"><see langword="true"/> to move the position after the structure.</param>
		public object ToStructure(Type type, bool moveOffset)
		{
			// A sized instance that moves on delegates to the checked overload, so it can get null
			// back once the block is used up. An unsized instance reads without any end test.
			if (this.WithSize && moveOffset)
				return this.ToStructure(type, true, true);

			object structure = Marshal.PtrToStructure(this.lpMem, type);
			if (moveOffset)
				this.Advance(Marshal.SizeOf(type));

			return structure;
		}

		/// <summary>
		/// Converts the memory at the current position to a structure.
		/// </summary>
		/// <param name="type">The structure type.</param>
		/// <param name="moveOffset"><see langword="true"/> to move the position after the structure.</param>
		/// <param name="checkOverlapp"><see langword="true"/> to return <see langword="null"/> when the memory block is exhausted.</param>
		public object ToStructure(Type type, bool moveOffset, bool checkOverlapp)
		{
			// This overload requires a known block size, because its end test relies on memSize.
			if (!this.WithSize)
				throw new InvalidOperationException("The current object instance was not initialized for job with pointer size.");

			// Only a negative memSize stops the read. A remainder of 0 or any positive count still
			// reads a full structure of Marshal.SizeOf(type) bytes.
			if (checkOverlapp && this.memSize < 0)
				return null;

			object structure = Marshal.PtrToStructure(this.lpMem, type);
			if (moveOffset)
				this.Advance(Marshal.SizeOf(type));

			return structure;
		}

		/// <summary>
		/// Gets or sets the handle to the native memory block.
		/// </summary>
		public IntPtr Handle
		{
			get { return this.lpMem; }
			// Dispose later zeroes and frees whatever pointer is set here, using the cbLength
			// recorded at construction.
			set { this.lpMem = value; this.offset = 0; }
		}

		/// <summary>
		/// Gets the current offset in memory block.
		/// </summary>
		public int Offset
		{
			// This returns the distance that the instance Advance moved from the start, and it is
			// 0 until Advance runs.
			get { return (int)this.offset; }
		}

		/// <summary>
		/// The conversion builds the instance with withSize false, so the pointer is always adopted
		/// without a copy, and disposing the result frees that pointer. A zero pointer becomes null
		/// instead of reaching the constructor, which would throw.
		/// </summary>
		public static implicit operator MemoryMarshaler(IntPtr ptr)
		{
			if (ptr == IntPtr.Zero)
				return null;

			return new MemoryMarshaler(ptr, false);
		}

		public static implicit operator IntPtr(MemoryMarshaler marshaler)
		{
			if (marshaler == null)
				return IntPtr.Zero;

			// This is the current position, which moves with Advance, not necessarily the address
			// the instance started from.
			return marshaler.lpMem;
		}

		/// <summary>
		/// Dispose(false) does nothing, so a finalized instance neither zeroes nor frees its block.
		/// Only an explicit Dispose releases native memory.
		/// </summary>
		~MemoryMarshaler()
		{
			this.Dispose(false);
		}

		/// <summary>
		/// Clears and releases the native memory block.
		/// </summary>
		public void Dispose()
		{
			this.Dispose(true);
			GC.SuppressFinalize(this);
		}

		protected virtual void Dispose(bool disposing)
		{
			if (disposing && this.lpMem != IntPtr.Zero)
			{
				try
				{
					// Back to the start of the block that Advance moved away from.
					this.lpMem = MemoryMarshaler.Advance(this.lpMem, (int)-this.offset);
					// Zeroing must come before HeapFree, because the block cannot be touched once
					// it is freed.
					this.SecureZeroMemory();
					// The process heap is shared, so the free takes the heap's own lock.
					MemoryMarshaler.HeapFree(MemoryMarshaler.hHeap, 0, this.lpMem);
					// Clearing the handle makes a second Dispose skip both the zeroing and the
					// free.
					this.lpMem = IntPtr.Zero;
				}
				catch { }
			}
		}

		/// <summary>
		/// Overwrites the internal memory block with zeros.
		/// </summary>
		protected virtual unsafe void SecureZeroMemory()
		{
			if (this.lpMem == IntPtr.Zero)
				return;

			if (this.cbLength == 0)
				return;

			try
			{
				byte* raw = (byte*)this.lpMem;
				// cbLength itself is consumed as the counter, so after one pass it is 0 and later
				// calls return at once. Zeroing starts at lpMem, which Dispose has moved back to
				// the start of the block.
				while (this.cbLength != 0)
				{
					*raw++ = zero;
					this.cbLength--;
				}
			}
			catch { }
		}

		#endregion

		#region Constants

		/// <summary>
		/// Native windows kernel32.dll library.
		/// </summary>
		private const string KERNEL32           = "kernel32.dll";
		/// <summary>
		/// HEAP_NO_SERIALIZE skips the heap lock on each call. HEAP_ZERO_MEMORY zero-fills new
		/// blocks, which the constructor relies on for the bytes past the copied part.
		/// </summary>
		private const int HEAP_NO_SERIALIZE     = 0x00000001;
		private const int HEAP_ZERO_MEMORY      = 0x00000008;
		private const int GMEM_DISCARDED        = 0x00004000;
		private const int GMEM_INVALID_HANDLE   = 0x00008000;
		private const int LMEM_INVALID_HANDLE   = 0x00008000;

		/// <summary>
		/// Length of buffers used within CopyTo and CopyFrom methods. 
		/// This value can't exceed maximum accesable length of block of 
		/// memory allocated by underlying memory handle.
		/// </summary>
		private const int BUFFER_SIZE = 16384; // 16K (16384 bytes)

		#endregion

		#region Members

		/// <summary>
		/// Current offset in memory block.
		/// </summary>
		private long offset;

		/// <summary>
		/// Size of allocated memory for object.
		/// lpMem member variable.
		/// </summary>
		private int memSize;

		/// <summary>
		/// Length in bytes we allocated for 
		/// internal buffer using in some read/write
		/// operations to prevent memory underflow/overflow
		/// with our MemoryMarshaler type.
		/// 
		/// We will use this length as part of length when
		/// next methods called: CopyFromPtr and CopyToPtr.
		/// 
		/// MaxBufferSize - 16384 (by default)
		/// </summary>
		private int cbLength;

		/// <summary>
		/// Internal handle to the native memory block. 
		/// </summary>
		private IntPtr lpMem;

		/// <summary>
		/// <see langword="true"/> if pointer used to create a MemoryMarshaler
		/// object was allocated by Marshal.AllocHGlobal or equalent, otherwise
		/// <see langword="false"/>.
		/// </summary>
		private bool sized;

		/// <summary>
		/// Internal handle to current process heap for allocating memory blocks.
		/// </summary>
		private static IntPtr hHeap;

		/// <summary>
		/// Zero value for comparing with string results
		/// in PtrToString* methods.
		/// </summary>
		private static byte zero;

		/// <summary>
		/// Current length of memory block using within
		/// CopyTo/CopyFrom methods.
		/// </summary>
		private static int maxBufferLength;

		#endregion
	}
	#endregion
}
