''' <summary>
''' The folder browser for a form to hold: set DatabaseObject and InitialPath, then call
''' DisplayFolderBrowser.
''' </summary>
Public Class LFFolderBrowserCtrl
    Inherits UserControl

    Public Property DatabaseObject As LFSO83Lib.ILFDatabase
    Public Property InitialPath As String

    ''' <summary>
    ''' Shows the browser at InitialPath. Returns the repository name and the chosen folder's path
    ''' after OK, an empty string after Cancel.
    ''' </summary>
    Public Function DisplayFolderBrowser() As String
        gLFDatabase = DatabaseObject
        gstrDatabase = DatabaseObject.Name
        gstrInitialPath = InitialPath
        gstrSelFolder = ""
        Using frm As New frmBrowseFolders()
            frm.InitializeTree()
            frm.ShowDialog()
        End Using
        Return gstrSelFolder
    End Function
End Class
