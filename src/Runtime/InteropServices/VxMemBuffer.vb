Imports System
Imports System.Runtime.InteropServices
Imports System.Runtime.CompilerServices.RuntimeHelpers

Namespace RenroNor.Runtime.InteropServices

  Friend Class VxMemBuffer
    Implements IDisposable

#Region " Constant Declarations "

      Const MEM_DECOMMIT As Int32 = &H4000          ' Decommits the specified region of committed pages. 
      Const MEM_RELEASE As Int32 = &H8000           ' Use either this option or MEM_DECOMMIT
      Const MEM_COMMIT As Int32 = &H1000            ' Allocates memory.
      Const MEM_RESERVE As Int32 = &H2000           ' Does not allocate actual physical storage to memory (merely reserve memory pages)
      Const MEM_RESET As Int32 = &H80000            ' The specified data in the range is no longer of interest
      Const MEM_TOP_DOWN As Int32 = &H100000        ' Allocates memory at the highest possible address.
      Const PAGE_NOACCESS As Int32 = &H1            ' Disables all access to the committed region of pages.
      Const PAGE_READWRITE As Int32 = &H4           ' Enables read-only or read/write access to the committed region of pages.
      Const PAGE_GUARD As Int32 = &H100             ' Pages in the region become guard pages.
      Const PAGE_NOCACHE As Int32 = &H200           ' Allows no caching of the committed regions of pages.
      Const PAGE_READONLY As Int32 = &H2            ' Enables read-only access to the committed region of pages.

#End Region

#Region " API Function Declarations "

    ' VirtualAlloc - Stellt Speicher im eigenen Prozess bereit.
    <DllImport( "kernel32.dll", SetLastError:=True )> _
     Private Shared Function VirtualAlloc( _
        <[In]()> ByVal lpAddress As IntPtr, _
        <[In]()> ByVal dwSize As Int32, _
        <[In]()> ByVal flAllocationType As Int32, _
        <[In]()> ByVal flProtect As Int32 _
    ) As IntPtr
    End Function ' VirtualAlloc

    ' VirtualFree - Gibt zuvor reservierten Speicher wieder frei.
    <DllImport( "kernel32.dll", SetLastError:=True )> _
     Private Shared Function VirtualFree( _
        <[In]()> ByVal lpAddress As IntPtr, _
        <[In]()> ByVal dwSize As Int32, _
        <[In]()> ByVal dwFreeType As Int32 _
    ) As Boolean
    End Function ' VirtualFree

#End Region

#Region " Object Constructor "

    Shared Sub New()
      ' Alle P/Invoke-Rufvorrichtungen sofort auflösen.
      System.Runtime.InteropServices.Marshal.PrelinkAll( GetType( VxMemBuffer ) )
      Zero = 0
    End Sub ' New

    Public Sub New( ByVal dwSize As Int32 )
      If dwSize = 0 Then Throw New ArgumentException

      m_length = dwSize
      m_ph = VirtualAlloc( IntPtr.Zero, dwSize, MEM_COMMIT Or MEM_RESERVE Or MEM_TOP_DOWN, PAGE_READWRITE )
    End Sub ' New

    Public Sub New( ByVal [structure] As Object )
      If [structure] Is Nothing Then Throw New ArgumentNullException( "structure" )

      m_length = System.Runtime.InteropServices.Marshal.SizeOf( [structure] )
      m_ph = VirtualAlloc( IntPtr.Zero, m_length, MEM_COMMIT Or MEM_RESERVE Or MEM_TOP_DOWN, PAGE_READWRITE )
      System.Runtime.InteropServices.Marshal.StructureToPtr( [structure], m_ph, True )
    End Sub ' New

    Public Sub New( ByVal data As Byte() )
      If data Is Nothing Then Throw New ArgumentNullException( "data" )

      m_length = data.Length
      m_ph = VirtualAlloc( IntPtr.Zero, data.Length, MEM_COMMIT Or MEM_RESERVE Or MEM_TOP_DOWN, PAGE_READWRITE )
      MemoryMarshaler.CopyToPtr( data, m_ph, m_length )
    End Sub

#End Region

#Region " Object Properties "

    Public ReadOnly Property Handle() As IntPtr
      Get
        Return m_ph
      End Get
    End Property

    Public ReadOnly Property SizeOf() As Int32
      Get
        Return m_length
      End Get
    End Property

#End Region

#Region " Object Finalizer "

    Protected Overrides Sub Finalize()
      MyClass.Dispose( False )
    End Sub ' Finalize

#End Region

#Region " Object Destructor "

    ' Final/Destruktor:              Clean/Dispose
    ' Initialisierer/Konstruktor:    New/Cleanup

    Public Overloads Sub Dispose() Implements IDisposable.Dispose
      MyClass.Dispose( True )
      System.GC.SuppressFinalize( Me )
    End Sub ' Dispose

    Protected Overridable Overloads Sub Dispose( ByVal disposing As Boolean )
      ' Released by Dispose and by the finalizer; MEM_RELEASE takes a size of 0.
      If m_ph <> IntPtr.Zero Then
        SecureZeroMemory()
        VirtualFree( m_ph, 0, MEM_RELEASE )
        m_ph = IntPtr.Zero
      End If
    End Sub

#End Region

#Region " Object Methods "

    Public Sub SecureZeroMemory() 'ZeroMem,ClearMem,SecureClearMemory
      ' Der Speicher ist bereits freigegeben worden.
      If m_ph = IntPtr.Zero OrElse m_length = 0 Then Return

      Try
        ' Zeiger auf den Anfang des Speicherblocks.
        Dim lpMem As IntPtr = m_ph
        Dim count As Int32 = m_length

        ' Speicherblock mit Nullen überschreiben.
        While count <> 0
          System.Runtime.InteropServices.Marshal.WriteByte( lpMem, Zero )   ' Byte belegen/löschen.
          lpMem = New IntPtr( lpMem.ToInt64() + 1 )                         ' Pointer verschieben.
          count -= 1                                                        ' Speicherplatz verringern.
        End While
      Catch
        ' Ignore!
      End Try
    End Sub


    Public Shared Widening Operator CType(ByVal hMem As VxMemBuffer) As System.IntPtr
      If hMem Is Nothing Then Return IntPtr.Zero
      Return hMem.Handle
    End Operator
#End Region

#Region " Object Fields "

    Private m_length As Int32
    Private m_ph As System.IntPtr
    Private Shared ReadOnly Zero As Byte

#End Region

  End Class ' VxMemBuffer 

End Namespace ' RenroNor.Runtime.InteropServices
