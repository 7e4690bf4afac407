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

End Class
