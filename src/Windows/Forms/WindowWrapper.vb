Imports System.Windows.Forms

Namespace RenroNor.Windows.Forms

    ''' <summary>
    ''' Represents a window interface that wraps a specific window handle.
    ''' </summary>
    Public Class WindowWrapper
        Implements IWin32Window

        ''' <summary>
        ''' Initializes a new instance of the <see cref="WindowWrapper" /> class with no handle.
        ''' </summary>
        Public Sub New()
            ' IntPtr.Zero marks no window.
            m_hwnd = IntPtr.Zero
        End Sub

        ''' <summary>
        ''' Initializes a new instance of the <see cref="WindowWrapper" /> class with the specific handle.
        ''' </summary>
        ''' <param name="handle">The handle of the window.</param>
        Public Sub New(ByVal handle As IntPtr)
            ' The handle is stored as given and is neither validated nor released by this class.
            m_hwnd = handle
        End Sub

        ''' <summary>
        ''' Gets the handle to the wrapped window.
        ''' </summary>
        Public ReadOnly Property Handle() As IntPtr Implements IWin32Window.Handle
            Get
                Return m_hwnd
            End Get
        End Property

        Private m_hwnd As IntPtr

    End Class

End Namespace
