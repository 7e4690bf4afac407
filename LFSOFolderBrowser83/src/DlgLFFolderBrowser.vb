Public Class DlgLFFolderBrowser

    ''' <summary>
    ''' Overwrites the shared module fields, so the most recently constructed dialog wins.
    ''' </summary>
    Public Sub New(ByVal strDatabase As String, ByVal strUserName As String, ByVal strPassword As String, ByVal strInitialPath As String)
        MyBase.New()

        InitializeComponent()

        '!Fields might already be non Nothing
        gstrDatabase = strDatabase
        gstrUserName = strUserName
        gstrPassword = strPassword
        gstrInitialPath = strInitialPath
    End Sub

    ''' <summary>
    ''' The folder chosen: the repository name and the folder's path after OK, empty after Cancel.
    ''' </summary>
    Public ReadOnly Property SelectedFolder As String
        Get
            Return gstrSelFolder
        End Get
    End Property

    ''' <summary>
    ''' Connects to gstrDatabase with the login given, shows the browser at gstrInitialPath, then
    ''' closes: OK when a folder was chosen, Cancel otherwise.
    ''' </summary>
    Private Sub DlgLFFolderBrowser_Load(ByVal sender As Object, ByVal e As EventArgs) Handles MyBase.Load
        For Each lfdb As LFSO83Lib.LFDatabase In New LFSO83Lib.LFApplicationClass().GetAllDatabases(True)
            ' Database names are matched case-insensitively.
            If String.Compare(gstrDatabase, lfdb.Name, True) = 0 Then
                Dim lfconn As New LFSO83Lib.LFConnectionClass()
                lfconn.UserName = gstrUserName
                lfconn.Password = gstrPassword
                lfconn.Connect(lfdb)
                gLFDatabase = lfdb
            End If
        Next
        gstrSelFolder = ""
        Using frm As New frmBrowseFolders()
            frm.InitializeTree()
            frm.ShowDialog()
        End Using
        DialogResult = If(gstrSelFolder = "", DialogResult.Cancel, DialogResult.OK)
        Close()
    End Sub

End Class
