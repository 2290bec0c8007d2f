Imports System.ComponentModel

Namespace RenroNor.ComponentModel.Design

    ''' <summary>
    ''' Edits a machine name through the shell's browse dialog for computers.
    ''' </summary>
    Friend Class MachineNameEditor
        Inherits FolderNameEditor

        ''' <summary>
        ''' Browses the network for computers instead of the desktop for folders.
        ''' </summary>
        Protected Friend Overrides Sub InitializeDialog(ByVal folderBrowser As FolderBrowser)
            MyBase.InitializeDialog(folderBrowser)
            folderBrowser.StartLocation = FolderBrowserFolder.NetworkNeighborhood
            folderBrowser.InternalOptions = BrowseInfos.BrowseForComputer
        End Sub

        ''' <summary>
        ''' A browser for computers. The shell cannot turn a computer into a file system path, so
        ''' the display name that the dialog put in the buffer stays there as the result.
        ''' </summary>
        Protected Friend Class MachineBrowser
            Inherits FolderNameEditor.FolderBrowser
        End Class

    End Class

End Namespace
