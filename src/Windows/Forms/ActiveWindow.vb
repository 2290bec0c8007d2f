Option Explicit On
Option Strict On

Imports System.Windows.Forms
Imports System.Runtime.InteropServices

Namespace RenroNor.Windows.Forms

    ''' <summary>
    ''' Represents an active window interface.
    ''' </summary>
    Public NotInheritable Class ActiveWindow
        Implements IWin32Window

        ''' <summary>
        ''' Initializes a new instance of the <see cref="ActiveWindow" /> class.
        ''' </summary>
        Private Sub New()
        End Sub

        ''' <summary>
        ''' Gets an instance of current active window.
        ''' </summary>
        Public Shared ReadOnly Property Current() As IWin32Window
            Get
                ' Always the same instance; its handle is looked up anew on each read.
                Return m_Window
            End Get
        End Property

        ''' <summary>
        ''' Gets the handle to this window.
        ''' </summary>
        Private ReadOnly Property Handle() As IntPtr Implements System.Windows.Forms.IWin32Window.Handle
            Get
                ' Queried on every access, so the value follows whichever window is in the
                ' foreground at that moment and may be IntPtr.Zero when none is.
                Return GetForegroundWindow()
            End Get
        End Property

        Private Const USER32 As String = "user32.dll"

        ''' <summary>
        ''' Represents a current active windows.
        ''' </summary>
        Private Shared m_Window As ActiveWindow

        ''' <summary>
        ''' Initialize static members of the <see cref="ActiveWindow" /> class.
        ''' </summary>
        Shared Sub New()
            ' The single shared instance behind Current.
            m_Window = New ActiveWindow
        End Sub

        <DllImport(USER32, EntryPoint:="GetForegroundWindow")> _
        Private Shared Function GetForegroundWindow() As IntPtr
        End Function

        <DllImport(USER32, EntryPoint:="GetDesktopWindow")> _
        Private Shared Function GetDesktopWindow() As IntPtr
        End Function

    End Class

End Namespace
