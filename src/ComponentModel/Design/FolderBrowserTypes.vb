Imports System.Runtime.InteropServices

Namespace RenroNor.ComponentModel.Design

    ''' <summary>
    ''' The BIF_ flags of the shell's browse dialog that the editors set themselves.
    ''' </summary>
    <Flags()> Friend Enum BrowseInfos
        NewDialogStyle = &H40
        BrowseForComputer = &H1000
    End Enum

    ''' <summary>
    ''' The BIF_ flags of the shell's browse dialog that a user of a folder browser may set.
    ''' </summary>
    <Flags()> Friend Enum FolderBrowserStyles
        RestrictToDomain = &H2
    End Enum

    ''' <summary>
    ''' Special folders a folder browser may start at, by their CSIDL values.
    ''' </summary>
    Friend Enum FolderBrowserFolder
        Desktop = &H0
        NetworkNeighborhood = &H12
    End Enum

    ''' <summary>
    ''' BROWSEINFO, in its native field order.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential, CharSet:=CharSet.Auto)> Friend Class BrowseInitializer
        Public hwndOwner As IntPtr
        Public pidlRoot As IntPtr
        Public pszDisplayName As IntPtr
        Public lpszTitle As String
        Public ulFlags As Integer
        Public lpfn As IntPtr
        Public lParam As IntPtr
        Public iImage As Integer
    End Class

    ''' <summary>
    ''' The shell's memory allocator.
    ''' </summary>
    <ComImport(), Guid("00000002-0000-0000-C000-000000000046"), InterfaceType(ComInterfaceType.InterfaceIsIUnknown)> _
    Friend Interface IMalloc
        <PreserveSig()> Function Alloc(ByVal cb As Integer) As IntPtr
        <PreserveSig()> Function Realloc(ByVal pv As IntPtr, ByVal cb As Integer) As IntPtr
        <PreserveSig()> Sub Free(ByVal pv As IntPtr)
        <PreserveSig()> Function GetSize(ByVal pv As IntPtr) As Integer
        <PreserveSig()> Function DidAlloc(ByVal pv As IntPtr) As Integer
        <PreserveSig()> Sub HeapMinimize()
    End Interface

End Namespace
