Option Compare Binary
Option Explicit On
Option Strict On

Imports System
Imports System.ComponentModel
Imports System.Runtime.InteropServices
Imports System.Runtime.CompilerServices.RuntimeHelpers

Namespace RenroNor.Runtime.InteropServices

  <System.Security.SuppressUnmanagedCodeSecurity()> _
    Friend Class HeapMemAllocator
    Implements IDisposable

#Region " Constant Declarations "

    Private Const HEAP_NO_SERIALIZE As Int32 = &H1                ' No serialized access to the heap
    Private Const HEAP_ZERO_MEMORY As Int32 = &H8                 ' zero memory on first request
    Private Const HEAP_GENERATE_EXCEPTIONS As Int32 = &H4         ' raise an exception to report error

    Private Const LMEM_MOVEABLE As Int32 = &H2                    ' Allocates the memory as movable
    Private Const LMEM_ZEROINIT As Int32 = &H40                   ' Zero-Initializes the memory content
    Private Const LMEM_FIXED As Int32 = &H0                       ' Allocates the memory as fixed
    Private Const LMEM_DISCARDED As Int32 = &H4000                ' gets the value of the LMEM_DISCARD flag

#End Region

#Region " API Function Declarations "

    ' GetProcessHeap - Verwendung des Prozess-Heaps
    <DllImport("kernel32.dll", SetLastError:=True)>
    Private Shared Function GetProcessHeap() As IntPtr
    End Function

    ' HeapValidate - Überprüft ob der referenzierte Speicher in einer konsistenten Zuordnung ist.
    <DllImport("kernel32.dll")>
    Private Shared Function HeapValidate( _
     <[In]()> ByVal hHeap As IntPtr, _
     <[In]()> ByVal dwFlags As Int32, _
     <[In]()> ByVal lpMem As IntPtr _
    ) As Boolean
    End Function

    ' HeapFree - Gibt einen Heapspeicherblock frei.
    <DllImport("kernel32.dll", SetLastError:=True)>
    Private Shared Function HeapFree( _
     <[In]()> ByVal hHeap As IntPtr, _
     <[In]()> ByVal dwFlags As Int32, _
     <[In]()> ByVal lpMem As IntPtr _
    ) As Boolean
    End Function

    ' HeapAlloc - Reserviert einen Speicherblock auf dem Heap.
    <DllImport("kernel32.dll")>
    Private Shared Function HeapAlloc( _
     <[In]()> ByVal hHeap As IntPtr, _
     <[In]()> ByVal dwFlags As Int32, _
     <[In]()> ByVal dwBytes As Int32 _
    ) As IntPtr
    End Function

    ' HeapReAlloc - Vergrößern/Verkleinern eines Speicherblocks.
    <DllImport("kernel32.dll")>
    Private Shared Function HeapReAlloc( _
     <[In]()> ByVal hHeap As IntPtr, _
     <[In]()> ByVal dwFlags As Int32, _
     <[In]()> ByVal lpMem As IntPtr, _
     <[In]()> ByVal dwBytes As Int32 _
    ) As IntPtr
    End Function

    ' HeapSize - Liefert die Größe des reservierten Heapspeicherbereichs
    <DllImport("kernel32.dll")>
    Private Shared Function HeapSize( _
     <[In]()> ByVal hHeap As IntPtr, _
     <[In]()> ByVal dwFlags As Int32, _
     <[In]()> ByVal lpMem As IntPtr _
    ) As Long
    End Function

    ' Heaplock - Sperrt den reservierten Speicherbereich
    <DllImport("kernel32.dll", SetLastError:=True)>
    Private Shared Function HeapLock( _
     <[In]()> ByVal hHeap As IntPtr _
    ) As Boolean
    End Function

    ' HeapUnLock - Öffnet den gesperrten Speicherbereich
    <DllImport("kernel32.dll", EntryPoint:="HeapUnlock", SetLastError:=True)>
    Private Shared Function HeapUnLock( _
     <[In]()> ByVal hHeap As IntPtr _
    ) As Boolean
    End Function

#End Region

#Region " Object Constructor "

    Shared Sub New()
      ' Frage den Handle des Prozess-Heaps ab
      Heap = GetProcessHeap()
      If Heap = IntPtr.Zero Then _
       Throw ExceptionHelper.GetWin32Exception()
      ' Lokalisiere beschreibbare Null (Sehr wichtig!)
      Zero = CType(0, Byte)
    End Sub

#End Region

#Region " Object Methods "

    Public Shared Function Lock() As Boolean
      If Not m_locked Then
        If HeapLock(Heap) Then _
         m_locked = True
      End If
      Return m_locked
    End Function

    Public Shared Function UnLock() As Boolean
      If m_locked Then
        If HeapUnLock(Heap) Then _
         m_locked = False
      End If
      Return m_locked
    End Function

    Public Sub New(ByVal [structure] As Object)
      If [structure] Is Nothing Then Throw New ArgumentNullException("structure")
      m_cbLength = System.Runtime.InteropServices.Marshal.SizeOf([structure])
      m_lpMem = HeapAlloc(Heap, HEAP_ZERO_MEMORY, m_cbLength)
      System.Runtime.InteropServices.Marshal.StructureToPtr([structure], m_lpMem, True)
    End Sub

    Public Sub New(ByVal dwSize As Int32)
      m_lpMem = HeapAlloc(Heap, HEAP_ZERO_MEMORY, dwSize)
      m_cbLength = dwSize
    End Sub

#End Region

#Region " Object Finalizer "

    Protected Overrides Sub Finalize()
      MyClass.Dispose(False)
    End Sub ' Finalize

#End Region

#Region " Object Destructor "

    ' Final/Destruktor:              Clean/Dispose
    ' Initialisierer/Konstruktor:    New/Cleanup

    Public Overloads Sub Dispose() Implements IDisposable.Dispose
      MyClass.Dispose(True)
      System.GC.SuppressFinalize(Me)
    End Sub ' Dispose

    Protected Overridable Overloads Sub Dispose(ByVal disposing As Boolean)
      ' Released on both paths, so a finalized instance does not leak its block; the free takes
      ' the shared process heap's own lock.
      If m_lpMem <> IntPtr.Zero Then
        UnLock()
        SecureZeroMemory()
        HeapFree(Heap, 0, m_lpMem)
        m_lpMem = IntPtr.Zero
      End If
    End Sub

#End Region

#Region " Object Methods "

    Protected Overridable Sub SecureZeroMemory()
      If m_lpMem = IntPtr.Zero Then _
       Throw New ArgumentNullException("ptr")
      If m_cbLength = 0 Then _
       Return

      Try
        ' Start at the beginning of the memory block
        Dim p As IntPtr = m_lpMem
        ' Overwrite every byte with zero
        While m_cbLength <> 0
          System.Runtime.InteropServices.Marshal.WriteByte(p, Zero)
          p = New IntPtr(p.ToInt64() + 1)
          m_cbLength -= 1
        End While
      Catch
        ' Oh Boy! If there would be an exception caugh we will not show it at all cost.
      End Try
    End Sub

#End Region

#Region " Object Properties "

    ' Liefert den Zeiger auf den reservierten Speicherblock.
    Public ReadOnly Property Handle() As IntPtr
      Get
        If Not HeapValidate(Heap, HEAP_NO_SERIALIZE, m_lpMem) Then _
         Throw New InvalidOperationException("The block of memory is in an inconsistent state.")
        If m_lpMem = IntPtr.Zero Then _
         Throw New NullReferenceException("The memory pointer is not initialiazed or has already been disposed.")
        Return m_lpMem
      End Get
    End Property

    Public ReadOnly Property Length() As Int32
      Get
        Return m_cbLength
      End Get
    End Property

#End Region

#Region " Object Functions "

    Public Function Resize(ByVal dwSize As Int32) As Boolean
      Dim lpMem As IntPtr = HeapReAlloc(Heap, HEAP_ZERO_MEMORY, Me.Handle, m_cbLength + dwSize)
      If lpMem = IntPtr.Zero Then Return False
      m_cbLength += dwSize
      m_lpMem = lpMem
      Return True
    End Function

#End Region

#Region " Object Operators "

    Public Shared Widening Operator CType(ByVal hMem As HeapMemAllocator) As System.IntPtr
      If hMem Is Nothing Then Return IntPtr.Zero
      Return hMem.Handle
    End Operator

#End Region

#Region " Object Fields "

    Private Shared ReadOnly Zero As Byte
    Private Shared ReadOnly Heap As IntPtr
    Private Shared m_locked As Boolean

    Private m_lpMem As IntPtr
    Private m_cbLength As Int32

#End Region

  End Class ' HeapMemAllocator 
End Namespace ' RenroNor.Runtime.InteropServices
