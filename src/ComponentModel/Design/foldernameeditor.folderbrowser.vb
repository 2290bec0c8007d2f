' Wraps the Win32 shell folder browser as a component. ShowDialog picks an owner window and passes
' it to the shared ShowDialogInternal. That method turns StartLocation into the root item list,
' combines Style and InternalOptions into the flags, and shows the dialog. It then converts the
' chosen item list to a path through the overridable GetPathFromIDList and stores it in
' ResourcePath. The properties only hold settings that are read when the dialog is shown, so they
' must be set before ShowDialog. Because ShowDialogInternal is shared, MachineBrowserDialog can
' run it on its own browser instance.
Imports System
Imports System.ComponentModel
Imports System.Runtime.InteropServices
Imports System.Windows.Forms

Namespace RenroNor.ComponentModel.Design

    Partial Friend Class FolderNameEditor

        Protected Friend Class FolderBrowser
            Inherits Component

            ''' <summary>
            ''' The Win32 MAX_PATH limit in characters, the buffer size that SHGetPathFromIDList
            ''' writes into.
            ''' </summary>
            Private Const MAXPATHLENGTH As Integer = 260

            <DllImport("shell32.dll", CharSet:=CharSet.Auto)>
            Private Shared Function SHBrowseForFolder(<[In]> lpbi As BrowseInitializer) As IntPtr
            End Function

            <DllImport("shell32.dll")>
            Private Shared Function SHGetMalloc(<Out> ByRef ppMalloc As IMalloc) As Integer
            End Function

            <DllImport("shell32.dll")>
            Private Shared Function SHGetSpecialFolderLocation(hwnd As IntPtr, csidl As Integer, ByRef ppidl As IntPtr) As Integer
            End Function

            <DllImport("shell32.dll", CharSet:=CharSet.Auto)>
            Private Shared Function SHGetPathFromIDList(pidl As IntPtr, pszPath As IntPtr) As Boolean
            End Function

            <DllImport("user32.dll", CharSet:=CharSet.Auto)>
            Private Shared Function GetActiveWindow() As IntPtr
            End Function

            Private Shared Function GetSHMalloc() As IMalloc
                ' SHGetMalloc hands out the shell allocator through its out parameter.
                Dim pma As IMalloc = Nothing
                SHGetMalloc(pma)
                Return pma
            End Function 'GetSHMalloc

            Public Sub New()
                MyBase.New()
            End Sub

            Private m_privateOptions As BrowseInfos
            Private m_startLocation As FolderBrowserFolder
            Private m_publicOptions As FolderBrowserStyles
            Private m_descriptionText As String
            Private m_resourcePath As String

            Public Overloads Function ShowDialog() As DialogResult
                Return ShowDialog(Nothing)
            End Function 'ShowDialog

            Public Overloads Function ShowDialog(owner As IWin32Window) As DialogResult
                ' With no owner given, the window active on this thread owns the dialog, so the
                ' dialog stays modal to it.
                Dim hWndOwner As IntPtr = If(owner IsNot Nothing, owner.Handle, GetActiveWindow())
                Return ShowDialogInternal(Me, hWndOwner)
            End Function 'ShowDialog

            Friend Shared Function ShowDialogInternal(browser As FolderBrowser, hWndOwner As IntPtr) As DialogResult
                Dim pidlRoot As IntPtr = IntPtr.Zero
                ' The enum value is passed as the CSIDL. If the shell cannot resolve it, pidlRoot
                ' stays zero and the dialog is never shown.
                SHGetSpecialFolderLocation(hWndOwner, CInt(browser.StartLocation), pidlRoot)
                If pidlRoot = IntPtr.Zero Then
                    Return DialogResult.Cancel
                End If

                ' For example, FolderNameEditor's defaults give RestrictToDomain Or
                ' NewDialogStyle, while MachineBrowserDialog replaces the internal part with
                ' BrowseForComputer.
                Dim flags As Integer = CInt(browser.Style) Or CInt(browser.InternalOptions)
                ' When NewDialogStyle is among the combined flags, OLE is initialised on this thread
                ' before the dialog opens.
                If (flags And BrowseInfos.NewDialogStyle) <> 0 Then
                    Application.OleRequired()
                End If

                Dim pidlRet As IntPtr = IntPtr.Zero
                ' Allocated before the Try so that the Finally always frees it.
                ' MAXPATHLENGTH counts characters, of the size the shell calls take.
                Dim retBuffer As IntPtr = Marshal.AllocHGlobal(MAXPATHLENGTH * Marshal.SystemDefaultCharSize)
                Dim bi As BrowseInitializer
                Dim pMalloc As IMalloc

                Try
                    bi = New BrowseInitializer()
                    bi.pidlRoot = pidlRoot
                    bi.hwndOwner = hWndOwner
                    ' The shell writes the display name of the chosen item here; the same buffer
                    ' is then reused for the path.
                    bi.pszDisplayName = retBuffer
                    bi.lpszTitle = browser.Description
                    bi.ulFlags = flags
                    ' No callback is installed, so nothing in this code ever invokes
                    ' BrowseCallbackProc.
                    bi.lpfn = Nothing
                    bi.lParam = IntPtr.Zero
                    bi.iImage = 0
                    pidlRet = SHBrowseForFolder(bi)
                    ' A zero item list means the user cancelled. The Finally block still runs and
                    ' frees pidlRoot and the buffer.
                    If pidlRet = IntPtr.Zero Then
                        Return DialogResult.Cancel
                    End If

                    ' The path overwrites the display name in retBuffer. PtrToStringAuto reads it
                    ' back with the same Auto character set the shell import uses.
                    browser.GetPathFromIDList(pidlRet, retBuffer)
                    browser.ResourcePath = Marshal.PtrToStringAuto(retBuffer)
                Finally
                    ' Both item lists come from the shell, so they go back through the shell
                    ' allocator rather than Marshal. pidlRoot is nonzero here because the zero
                    ' case returned before the Try.
                    pMalloc = GetSHMalloc()
                    pMalloc.Free(pidlRoot)
                    If pidlRet <> IntPtr.Zero Then
                        pMalloc.Free(pidlRet)
                    End If

                    If retBuffer <> IntPtr.Zero Then
                        Marshal.FreeHGlobal(retBuffer)
                    End If
                End Try

                ' Reached only after a selection was made and ResourcePath was written.
                Return DialogResult.OK
            End Function 'ShowDialogInternal

            Protected Friend Overridable Function BrowseCallbackProc(hwnd As IntPtr, msg As Integer, lParam As IntPtr, lpData As IntPtr) As Integer
                Return 0
            End Function 'BrowseCallbackProc

            ''' <summary>
            ''' Overridable, so a derived browser can change how the selected item list becomes
            ''' ResourcePath.
            ''' </summary>
            Protected Friend Overridable Sub GetPathFromIDList(itemList As IntPtr, pathBuffer As IntPtr)
                SHGetPathFromIDList(itemList, pathBuffer)
            End Sub 'GetPathFromIDList

            Public Property Description() As String
                Get
                    Return Me.m_descriptionText
                End Get
                Set(value As String)
                    ' Nothing is stored as an empty string, so the dialog title set from this
                    ' property is never Nothing once assigned.
                    Me.m_descriptionText = If(value Is Nothing, String.Empty, value)
                End Set
            End Property 'Description

            Public Overridable Property ResourcePath() As String
                Get
                    Return Me.m_resourcePath
                End Get
                Set(Value As String)
                    Me.m_resourcePath = Value
                End Set
            End Property 'ResourcePath

            Public Property StartLocation() As FolderBrowserFolder
                Get
                    Return m_startLocation
                End Get
                Set(Value As FolderBrowserFolder)
                    Me.m_startLocation = Value
                End Set
            End Property 'StartLocation

            Public Property Style() As FolderBrowserStyles
                Get
                    Return m_publicOptions
                End Get
                Set(Value As FolderBrowserStyles)
                    Me.m_publicOptions = Value
                End Set
            End Property 'Style

            ''' <summary>
            ''' Kept apart from the public Style and ORed with it only at show time, so only code in
            ''' this assembly can set these flags.
            ''' </summary>
            Friend Property InternalOptions() As BrowseInfos
                Get
                    Return Me.m_privateOptions
                End Get
                Set(Value As BrowseInfos)
                    Me.m_privateOptions = Value
                End Set
            End Property 'InternalOptions

        End Class 'FolderBrowser

    End Class

End Namespace
