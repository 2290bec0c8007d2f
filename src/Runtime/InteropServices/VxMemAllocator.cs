using System;
using System.Runtime.InteropServices;


namespace RenroNor.Runtime.InteropServices
{
	/// <summary>
	/// Class to manage allocation of page alligned memory using VirtualAlloc instead of HeapAlloc.
	/// </summary>
	internal class VxMemAllocator : IDisposable
	{
		private const string KERNEL32 = "kernel32.dll";

		//
		// used with VirtualFree
		//
		private const int MEM_DECOMMIT = 0x4000;
		private const int MEM_RELEASE = 0x8000;

		//
		// used with VirtualAlloc
		//
		private const int MEM_COMMIT = 0x1000;
		private const int MEM_RESERVE = 0x2000;
		private const int MEM_RESET = 0x80000;
		private const int MEM_TOP_DOWN = 0x100000;
		private const int PAGE_NOACCESS = 0x01;
		private const int PAGE_READWRITE = 0x04;
		private const int PAGE_READONLY = 0x02;
		private const int PAGE_GUARD = 0x100;
		private const int PAGE_NOCACHE = 0x200;

		/// <summary>
		/// VirtualAlloc is used to reserve a block of pages and then make additional calls to commit the reserved 
		/// pages in order to be able to designate the committed pages read-only, read/write, or execute access.
		/// </summary>
		/// <param name="lpAddress">The starting address of the region to alloc, if NULL, system determines where to alloc the region</param>
		/// <param name="dwSize">The ammount, in bytes, to allocate. If lpAddress is NULL, the function rounds this value to the next system page boundary.</param>
		/// <param name="flAllocationType">The type of memory allocation, MEM_COMMIT Allocates physical storage in memory or in the paging file on disk for the specified reserved memory pages.</param>
		/// <param name="flProtect">The memory protection for the region of pages to be allocated, PAGE_READWRITE Enables the process that has called this 
		/// function to alloc pages that are read/write.</param>
		/// <returns>A pointer to the allocated memory block</returns>
		[DllImport(KERNEL32, SetLastError=true)]
		private static extern IntPtr VirtualAlloc(
			[In] IntPtr lpAddress,
			[In] int dwSize,
			[In] int flAllocationType,
			[In] int flProtect);

		/// <summary>
		/// Releases, decommits, or releases and decommits a region of pages within the virtual address space of the calling process.
		/// </summary>
		[DllImport(KERNEL32, SetLastError=true) ]
		private static extern bool VirtualFree(
			[In] IntPtr lpAddress,
			[In] int dwSize,
			[In] int dwFreeType);

		static VxMemAllocator()
		{
			// Resolves the VirtualAlloc and VirtualFree imports up front, so a missing entry point
			// fails when the type is first used rather than in the middle of an allocation.
			Marshal.PrelinkAll( typeof( VxMemAllocator ) );
			zero = 0;
		}


		/// <summary>
		/// Constructor for allocating a block of memory through VirtualAlloc.
		/// </summary>
		/// <param name="dwSize">The ammount in bytes to allocate.</param>
		/// <exception cref="ArgumentException">Thrown when dwSize is 0.</exception>
		public VxMemAllocator(int dwSize)
		{
			// Only zero is rejected here; negative sizes go on to VirtualAlloc.
			if(dwSize == 0) throw new ArgumentException();

			length = dwSize;
			// Commit and reserve happen in one call, and the system rounds dwSize up to whole
			// pages. Only dwSize bytes are tracked in length, and that is what gets zeroed. A
			// failed call leaves ph as IntPtr.Zero.
			ph = VirtualAlloc(IntPtr.Zero, dwSize, MEM_COMMIT | MEM_RESERVE | MEM_TOP_DOWN, PAGE_READWRITE);
		}


		/// <summary>
		/// Constructor for allocating a block of memory through VirtualAlloc based on a structures size.
		/// </summary>
		/// <param name="structure">The instance of the structure to get size from.</param>
		/// <exception cref="ArgumentNullException">Thrown when structure is null.</exception>
		public VxMemAllocator(object structure)
		{
			if(structure == null) throw new ArgumentNullException("structure");

			length = Marshal.SizeOf(structure);
			ph = VirtualAlloc(IntPtr.Zero, length, MEM_COMMIT | MEM_RESERVE | MEM_TOP_DOWN, PAGE_READWRITE);
			// The block comes straight from VirtualAlloc, so passing true here asks the marshaler
			// to release fields of a structure that was never written into this memory.
			Marshal.StructureToPtr(structure, ph, true);
		}

		public VxMemAllocator(byte[] data)
		{
			if (data == null) { throw new ArgumentNullException("data"); }
			length = data.Length;
			ph = VirtualAlloc(IntPtr.Zero, data.Length, MEM_COMMIT | MEM_RESERVE | MEM_TOP_DOWN, PAGE_READWRITE);
			// Copies exactly data.Length bytes. An empty array reaches VirtualAlloc with a size of
			// 0, because only the int constructor rejects zero.
			MemoryMarshaler.CopyToPtr(data, ph, length);
		}

		#region Properties
		/// <summary>
        /// Gets the handle of the VxMemAllocator object.
        /// </summary>
        public IntPtr Handle
        {
            get
            {
				return this.ph;
            }
        }

        public int SizeOf
        {
            get { return length; }
        }
		#endregion Properties

		/// <summary>
		/// Internal target for garbage collector to dispose if user doesn't.
		/// </summary>
		~VxMemAllocator()
		{
			this.Dispose(false);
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
		/// Disposes of the buffer and internal members.
		/// </summary>
		/// <param name="disposing">If true, called from user, otherwise called from the garbage collector.</param>
		protected virtual void Dispose(bool disposing)
		{
			// The native block is zeroed and released on an explicit Dispose and by the finalizer.
			if(this.ph != IntPtr.Zero)
			{
				this.SecureZeroMemory();

				//
				// release VirtualAlloc memory; MEM_RELEASE takes a size of 0
				//
				VirtualFree(ph, 0, MEM_RELEASE);

				// Clearing the handle makes a second Dispose or SecureZeroMemory call return early
				// instead of touching released pages.
				this.ph = IntPtr.Zero;
			}
		}

		/// <summary>
		/// Zeroes the allocated memory.
		/// </summary>
		public unsafe void SecureZeroMemory()
		{
			// Returns quietly when the block is unallocated or released, since each of those
			// leaves ph or length at zero.
			if( this.ph == IntPtr.Zero || this.length == 0 ) { return; }
			unsafe
			{
				byte* bptr = (byte*)this.ph.ToPointer();
				// Each pass clears one byte and counts down a copy of length, so the block can be
				// zeroed again and SizeOf keeps its size.
				int count = this.length;
				while( count != 0 )
				{
					*bptr = zero;
					++bptr;
					--count;
				}
			}
		}

		/// <summary>
		/// This defines an implicit conversion operator between VxMemAllocator and IntPtr.
		/// </summary>
		/// <remarks>
		/// This operator is used for a more pretty way of writing code:
		/// VxMemAllocator nonatomic = ...;
		/// Marshal.StructureToPtr(structure, nonatomic, true);
		/// </remarks>
		/// <param name="hMem"></param>
		public static implicit operator IntPtr(VxMemAllocator hMem)
		{
			// A null wrapper converts to IntPtr.Zero instead of throwing, so it can be passed
			// where a null native pointer is allowed.
			if(hMem == null) { return IntPtr.Zero; }
			return hMem.Handle;
		}

		private static byte zero;
		private int length;
		private IntPtr ph;
	}
}
