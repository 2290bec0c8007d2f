using System;
using System.Runtime.InteropServices;

namespace RenroNor.Runtime.InteropServices
{
	/// <summary>
	/// Class to alloc and manage memory, zero it, and free it after.
	/// </summary>
	internal class MemAllocator : IDisposable
	{
		private const string KERNEL32 = "kernel32.dll";

		//
		// used with HeapAlloc/Free
		//
		private const int HEAP_NO_SERIALIZE				= 0x01;
		private const int HEAP_ZERO_MEMORY				= 0x08;
		private const int HEAP_GENERATE_EXCEPTIONS		= 0x04;

		//
		// used with LocalAlloc/Free
		//
		private const int LMEM_MOVEABLE					= 0x02;
		private const int LMEM_ZEROINIT                 = 0x40;
		private const int LMEM_FIXED					= 0x00;
		private const int LMEM_DISCARDED				= 0x4000;

		/// <summary>
		/// Retrieves a handle to the default heap of the calling process.
		/// </summary>
		/// <returns>If the function succeeds, the return value is a handle to the process's default heap.</returns>
		[DllImport( KERNEL32, SetLastError=true )]
		private static extern IntPtr GetProcessHeap();


		/// <summary>
		/// Attempts to validate the specified heap. The function scans all the memory blocks in the heap and verifies
		/// that the heap control structures maintained by the heap manager are in a consistent state.
		/// </summary>
		/// <param name="hHeap">Handle to the heap.</param>
		/// <param name="dwFlags">The heap access option.</param>
		/// <param name="lpMem">Pointer to the allocated buffer.</param>
		/// <returns>True, heap and maanged control structures are in a consistent state, otherwise false.</returns>
		[DllImport( KERNEL32 )]
		private static extern bool HeapValidate(
			[In] IntPtr hHeap,
			[In] int dwFlags,
			[In] IntPtr lpMem	);


		/// <summary>
		/// Frees a memory block allocated from a heap by the HeapAlloc or HeapReAlloc function.
		/// </summary>
		/// <param name="hHeap">Handle to the heap.</param>
		/// <param name="dwFlags">The heap access option.</param>
		/// <param name="lpMem">Pointer to the allocated buffer.</param>
		/// <returns>If the function succeeds, the return value is nonzero, if the function fails, the return value is zero.</returns>
		[DllImport( KERNEL32, SetLastError=true )]
		private static extern bool HeapFree(
			[In] IntPtr hHeap,
			[In] int dwFlags,
			[In] IntPtr lpMem );


		/// <summary>
		/// Allocates a block of memory from a heap. The allocated memory is not movable.
		/// </summary>
		/// <param name="hHeap">Handle to the heap.</param>
		/// <param name="dwFlags">The heap access option.</param>
		/// <param name="dwBytes">Amount of memory in bytes to allocate.</param>
		/// <returns>If the function succeeds, the return value is a pointer to the allocated memory.</returns>
		[DllImport( KERNEL32 )]
		private static extern IntPtr HeapAlloc(
			[In] IntPtr hHeap,
			[In] int dwFlags,
			[In] int dwBytes );


		/// <summary>
		/// Reallocates a block of memory from a heap. This function enlarges or shrinks the block of memory, 
		/// depending on the specified new size. The contents of the memory block are preserved if they precede 
		/// the size of either the old or new block, and the rest of the memory is shifted appropriately if the 
		/// block is moving.
		/// </summary>
		/// <param name="hHeap">Handle to the heap.</param>
		/// <param name="dwFlags">The heap access option.</param>
		/// <param name="lpMem">Pointer to the allocated buffer.</param>
		/// <param name="dwBytes">New amount to allocate.</param>
		/// <returns>
		/// If the function succeeds, the return value is a pointer to the reallocated memory block, 
		/// if the function fails, the return value is zero.
		/// </returns>
		[DllImport(KERNEL32, SetLastError=true ) ]
		private static extern IntPtr HeapReAlloc(
			[In] IntPtr hHeap,
			[In] int dwFlags,
			[In] IntPtr lpMem,
			[In] int dwBytes );


		/// <summary>
		/// Retrieves the size, in bytes, of a memory block allocated from a heap by the HeapAlloc or HeapReAlloc function.
		/// </summary>
		/// <param name="hHeap">Handle to the heap.</param>
		/// <param name="dwFlags">The heap access option.</param>
		/// <param name="lpMem">Pointer to the allocated buffer.</param>
		/// <returns>If the function succeeds, the return value is the size of the allocated memory block, in bytes.</returns>
		[DllImport(KERNEL32)]
		private static extern long HeapSize(
			[In] IntPtr hHeap,
			[In] int dwFlags,
			[In] IntPtr lpMem );


		[DllImport( KERNEL32, SetLastError=true )]
		private static extern bool HeapLock(
			[In] IntPtr hHeap );


		[DllImport( KERNEL32, EntryPoint="HeapUnlock", SetLastError=true )]
		private static extern bool HeapUnLock(
			[In] IntPtr hHeap );


		static MemAllocator()
		{
			// Every instance allocates from and frees to this single process heap, so lpMem must
			// never be handed to another allocator's free routine.
			hHeap = GetProcessHeap();
			if( hHeap == IntPtr.Zero )
			{
				int LastErrorCode = Marshal.GetLastWin32Error();
				// A failure here makes the type initializer throw, and after that every use of
				// MemAllocator raises TypeInitializationException.
				throw new System.ComponentModel.Win32Exception(LastErrorCode, NativeErrorHelper.GetErrorMessage(LastErrorCode));
			}
			zero = 0;
		}


		/// <summary>
		/// This methods locks the process heap.
		/// </summary>
		public static bool Lock()
		{
			// locked is static and shared by every instance, which makes Lock a single
			// process-wide flag rather than a per-block count; a second call returns true without
			// calling HeapLock again.
			if( locked || HeapLock(hHeap) ) { locked = true; }
			return locked;
		}


		/// <summary>
		/// This method unlocks the process heap.
		/// </summary>
		public static bool UnLock()
		{
			// Returns the new state, so false means the heap is unlocked. A failed HeapUnlock
			// leaves locked true.
			if( !locked || HeapUnLock(hHeap) ) { locked = false; }
			return locked;
		}


		/// <summary>
		/// Constructor to allocate memory for marshaling structures.
		/// </summary>
		/// <param name="structure">The structure to get the size of.</param>
		/// <exception cref="ArgumentNullException">Thrown when structure is null.</exception>
		public MemAllocator(object structure)
		{
			if(structure == null) throw new ArgumentNullException("structure");

			this.cbLength = Marshal.SizeOf(structure);
			// HEAP_ZERO_MEMORY makes the block start out all zero before the structure is copied
			// in. A failed HeapAlloc returns IntPtr.Zero, which this constructor does not check.
			this.lpMem = HeapAlloc(hHeap, HEAP_ZERO_MEMORY, cbLength);
			// true asks the marshaler to free fields of an old structure at lpMem. Those fields
			// are all zero, so there is nothing to release.
			Marshal.StructureToPtr(structure, lpMem, true);
		}


		/// <summary>
		/// Constructor used for block copies for passing blocks of memory.
		/// </summary>
		/// <param name="dwSize">The ammount in bytes to allocate.</param>
		public MemAllocator(int dwSize)
		{
			// dwSize is not checked. A zero size still returns a valid heap block, and the zeroing
			// loop then skips it.
			lpMem = HeapAlloc(hHeap, HEAP_ZERO_MEMORY, dwSize);
			cbLength = dwSize;
		}


		/// <summary>
		/// Disposes of the buffer and internal members.
		/// </summary>
		/// <param name="disposing">If true, called from user, otherwise called from the garbage collector.</param>
		protected virtual void Dispose(bool disposing)
		{
			// The block is released on both paths, so a finalized instance does not leak it.
			if(lpMem != IntPtr.Zero)
			{
				// The process heap is unlocked before freeing, because a lock taken through Lock
				// would otherwise still be held across HeapFree.
				UnLock();
				SecureZeroMemory();
				// The process heap is shared, so the free takes the heap's own lock.
				HeapFree(hHeap, 0, lpMem);
				lpMem = IntPtr.Zero;
			}
		}


		/// <summary>
		/// Zeroes the allocated memory.
		/// </summary>
		/// <exception cref="ArgumentNullException">Thrown when the memory pointer is zero.</exception>
		protected virtual unsafe void SecureZeroMemory()
		{
			// Throws rather than returning early, which is why Dispose checks lpMem before calling
			// this.
			if( this.lpMem == IntPtr.Zero ) { throw new ArgumentNullException("ptr"); }
			if( this.cbLength == 0 ) { return; }
			
			byte * bptr = (byte *)lpMem;
			// Counts cbLength down to zero while clearing bytes; once this loop finishes, Length
			// reports 0 for this instance.
			while( this.cbLength != 0 )
			{
				*bptr = zero;
				++bptr;
				--this.cbLength;
			}
		}


		/// <summary>
		/// Gets the pointer to the unmanaged block of heap memory.
		/// </summary>
		public IntPtr Handle
		{
			get
			{
				// HeapValidate runs before the null check, so a disposed block reaches the heap
				// validator with IntPtr.Zero before the NullReferenceException can be thrown.
				if(!HeapValidate(hHeap, HEAP_NO_SERIALIZE, this.lpMem))
				{
					throw new InvalidOperationException("Block of memory is in an inconsistent state.");
				}
				if(lpMem == IntPtr.Zero)
				{
					throw new NullReferenceException("Memory pointer is not initialiazed or has already been disposed.");
				} 
				return lpMem;
			}
		}

		
		/// <summary>
		/// Gets the Length, in bytes, of the allocated heap memory.
		/// </summary>
		public int Length
		{
			get
			{
				return cbLength;
			}
		}

		public bool Resize(int dwSize)
		{
			// dwSize is a delta rather than the new total: a 16-byte block resized by 8 asks for
			// 24 bytes. HEAP_ZERO_MEMORY zeroes the added bytes, and a negative delta shrinks the
			// block.
			IntPtr ptr = HeapReAlloc(hHeap, HEAP_ZERO_MEMORY, this.Handle, cbLength + dwSize);
			
			// On failure the original block and cbLength stay valid and unchanged.
			if(ptr == IntPtr.Zero)
				return false;

			cbLength = cbLength+dwSize;
			lpMem = ptr;
			return true;
		}

		/// <summary>
		/// Public IDisposable Destructor. G.C is suprsessed so finalize is not called, which is the user's responsibility.
		/// This is by design and microsoft's suggestion of how to manage resources outside the managed heap.
		/// </summary>
		public void Dispose()
		{
			this.Dispose(true);
			GC.SuppressFinalize(this);
		}


		/// <summary>
		/// Internal target for garbage collector to dispose if user doesn't.
		/// </summary>
		~MemAllocator()
		{
			Dispose(false);
		}


		/// <summary>
		/// This defines an implicit conversion operator between MemAllocator and IntPtr.
		/// </summary>
		/// <remarks>
		/// This operator is used for a more pretty way of writing code:
		/// MemAllocator nonatomic = ...;
		/// Marshal.StructureToPtr(structure, nonatomic, true);
		/// </remarks>
		/// <param name="hMem"></param>
		public static implicit operator IntPtr(MemAllocator hMem)
		{
			if(hMem == null) { return IntPtr.Zero; }
			return hMem.Handle;
		}

		private static byte zero;
		private static bool locked = false;
		private static IntPtr hHeap;
		private IntPtr lpMem;
		private int cbLength;
	}
}
