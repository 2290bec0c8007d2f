Imports System
Imports System.Runtime.InteropServices

Namespace RenroNor.ComponentModel

  ''' <summary>
  ''' Singleton window wrapper whose Handle is read anew on each access. A dialog that takes it as
  ''' owner therefore attaches to whatever window is in the foreground when the dialog reads the
  ''' handle.
  ''' </summary>
  Friend NotInheritable Class ActiveWindow
    Implements System.Windows.Forms.IWin32Window

#Region " Constant Declarations "

    Const USER32 As String = "user32.dll"

#End Region

#Region " API Function Declarations "

    ' Aktives Fenster der Shell ermitteln
    <DllImport(USER32, EntryPoint:="GetForegroundWindow")> _
    Private Shared Function GetForegroundWindow() As IntPtr
    End Function

    <DllImport(USER32, EntryPoint:="GetDesktopWindow")> _
    Private Shared Function GetDesktopWindow() As IntPtr
    End Function

#End Region

#Region " Object Constructor "

    ''' <summary>
    ''' The shared constructor builds the one instance before Current is first read, so every caller
    ''' gets the same object.
    ''' </summary>
    Shared Sub New()
      m_Window = New ActiveWindow()
    End Sub

    Private Sub New()
      MyBase.New()
    End Sub

#End Region

#Region " Object Properties "

    Public Shared ReadOnly Property Current() As System.Windows.Forms.IWin32Window
      Get
        Return m_Window
      End Get
    End Property

    ''' <summary>
    ''' Implemented privately, so the handle can be reached only through IWin32Window, as MessageBox
    ''' uses it. Per the Win32 API, it can be zero when no window is in the foreground.
    ''' </summary>
    Private ReadOnly Property WindowHandle() As System.IntPtr Implements System.Windows.Forms.IWin32Window.Handle
      Get
        Return GetForegroundWindow()
      End Get
    End Property

#End Region

#Region " Object Fields "

    Private Shared m_Window As ActiveWindow

#End Region

  End Class ' ActiveWindow 

End Namespace ' RenroNor.ComponentModel
