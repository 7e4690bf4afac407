''' <summary>
''' Shared fields hold the login, initial path, connected database and chosen folder, which the
''' constructor sets before Load reads them.
''' </summary>
Module ModuleLFFolderBrowser
    Public gstrUserName As String
    Public gstrPassword As String
    Public gstrSelFolder As String
    Public gstrDatabase As String
    Public gstrInitialPath As String
    Public gLFDatabase As LFSO83Lib.LFDatabase
    Public gContainerWindowHandle As Integer
    Public gstrLanguage As String
End Module
