''' <summary>
''' Opens the folder browser on the sample repository at the folder given as the argument
''' (Invoices when none is given) and prints the folder chosen: empty after Cancel.
''' </summary>
Module BrowseExample
    Sub Main(ByVal args() As String)
        Dim app As New LFSO83Lib.LFApplicationClass()
        Dim browser As New LFSOFolderBrowser83.LFFolderBrowserCtrl()
        browser.DatabaseObject = app.ConnectToDatabase("Repo", "localhost", "admin", "admin")
        browser.InitialPath = If(args.Length > 0, args(0), "Invoices")
        Console.WriteLine("Chosen folder: " & browser.DisplayFolderBrowser())
    End Sub
End Module
