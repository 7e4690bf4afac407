Imports LFSOFolderBrowser83
Imports LFSOFolderBrowser83.IconGenerator

''' <summary>
''' Each test drives the real modal browser: Browse polls for the shown frmBrowseFolders, runs the
''' test's checks on it, then clicks a button so the modal loop ends.
''' </summary>
Public Class FolderBrowserTests
    ''' <summary>
    ''' Runs once, before the first test. It points LFSO83LIB_DIR at a temp folder holding a fresh
    ''' copy of Repo.xml; the overwrite flag means a copy left by an earlier run is replaced.
    ''' </summary>
    Shared Sub New()
        Dim dir As String = IO.Path.Combine(IO.Path.GetTempPath(), "LFSOFolderBrowser83.Tests")
        IO.Directory.CreateDirectory(dir)
        IO.File.Copy(IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Repo.xml"), IO.Path.Combine(dir, "Repo.xml"), True)
        Environment.SetEnvironmentVariable("LFSO83LIB_DIR", dir)
    End Sub

    ''' <summary>
    ''' Opens the browser as FormFields does, runs check on the shown form, then clicks button.
    ''' </summary>
    Private Shared Function Browse(ByVal path As String, ByVal check As Action(Of frmBrowseFolders), Optional ByVal button As String = "cmdCancel") As String
        ' Builds the control the same way BrowseExample does, then hands its DisplayFolderBrowser
        ' to the general overload as the call that shows the form.
        Dim ctrl As New LFFolderBrowserCtrl()
        ctrl.DatabaseObject = New LFSO83Lib.LFApplicationClass().ConnectToDatabase("Repo", "localhost", "admin", "admin")
        ctrl.InitialPath = path
        Return Browse(check, button, AddressOf ctrl.DisplayFolderBrowser)
    End Function

    ''' <summary>
    ''' Runs show, which opens the browser; runs check on the shown browser, then clicks button.
    ''' </summary>
    Private Shared Function Browse(ByVal check As Action(Of frmBrowseFolders), ByVal button As String, ByVal show As Func(Of String)) As String
        Dim failure As Exception = Nothing
        ' This is a Windows Forms timer, so Tick runs only while a message loop is pumping. That
        ' happens inside the modal loop of ShowDialog, which show() starts.
        Dim timer As New Timer() With {.Interval = 50}
        AddHandler timer.Tick, Sub()
                                   Dim f As frmBrowseFolders = Application.OpenForms.OfType(Of frmBrowseFolders)().FirstOrDefault()
                                   If f Is Nothing OrElse Not f.Visible Then Return
                                   ' Stopping the timer first makes check run only once, even if
                                   ' check itself pumps messages.
                                   timer.Stop()
                                   Try
                                       check(f)
                                   Catch ex As Exception
                                       ' An exception thrown inside Tick would reach the message
                                       ' loop rather than the test. It is kept here and rethrown
                                       ' once show() has returned.
                                       failure = ex
                                   End Try
                                   ' The button is clicked even after a failed check, so the modal
                                   ' form still closes and the test does not hang.
                                   CType(f.Controls(button), Button).PerformClick()
                               End Sub
        timer.Start()
        ' Assigning to the function name sets the return value. The remaining lines still run
        ' before Browse returns.
        Browse = show()
        timer.Dispose()
        If failure IsNot Nothing Then Throw failure
    End Function

    ''' <summary>
    ''' Gives the child texts in tree order; a child with empty text shows up as "".
    ''' </summary>
    Private Shared Function Names(ByVal node As TreeNode) As String()
        Return node.Nodes.Cast(Of TreeNode)().Select(Function(n) n.Text).ToArray()
    End Function

    <Fact>
    Public Sub FirstLevelShowsSampleFoldersWithIconsByTypeColourAndShortcut()
        Browse("", Sub(f)
                       Dim root As TreeNode = f.tvwFolders.Nodes(0)
                       ' iconGen is private, so it is read by reflection. The test then checks
                       ' node icons against the same generator the form used.
                       Dim gen As IconGenerator = GetType(frmBrowseFolders).GetField("iconGen", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).GetValue(f)
                       Assert.Equal("Repo", root.Text)
                       Assert.Equal({"Invoices", "Records", "Series", "Shortcut to Invoices", "Empty", "Projects"}, Names(root))
                       ' Each row holds the entry type, a Win32 colour passed through
                       ' ColorTranslator.FromWin32, the overlay and the expected child count. A
                       ' colour of 0 is black, the palette's "no folder colour".
                       Dim expected = {({IconEntryType.Folder, 11665329, IconOverlays.None, 1}),
                                       ({IconEntryType.RecordFolder, 0, IconOverlays.None, 0}),
                                       ({IconEntryType.RecordSeries, 0, IconOverlays.None, 0}),
                                       ({IconEntryType.Folder, 0, IconOverlays.Shortcut, 0}),
                                       ({IconEntryType.Folder, 0, IconOverlays.None, 0}),
                                       ({IconEntryType.Folder, 0, IconOverlays.None, 1})}
                       For i As Integer = 0 To 5
                           Dim node As TreeNode = root.Nodes(i)
                           Dim c As Color = ColorTranslator.FromWin32(expected(i)(1))
                           ' ImageIndex must be the Closed icon and SelectedImageIndex the Opened
                           ' icon. Both come from the same type, colour and overlay.
                           Assert.Equal(gen.GetNearestIconIndex(expected(i)(0), IconNodeState.Closed, c, expected(i)(2)), node.ImageIndex)
                           Assert.Equal(gen.GetNearestIconIndex(expected(i)(0), IconNodeState.Opened, c, expected(i)(2)), node.SelectedImageIndex)
                           Assert.Equal(expected(i)(3), node.Nodes.Count)
                       Next
                       ' Tint scales each channel by c/255. So where the template pixel is white,
                       ' the tinted icon shows exactly the folder colour.
                       Assert.Equal(ColorTranslator.FromWin32(11665329).ToArgb(), CType(f.tvwFolders.ImageList.Images(root.Nodes(0).ImageIndex), Bitmap).GetPixel(8, 8).ToArgb())
                   End Sub)
    End Sub

    <Fact>
    Public Sub ExpandingLoadsSubfoldersAndDropsThePlaceholder()
        Browse("", Sub(f)
                       Dim invoices As TreeNode = f.tvwFolders.Nodes(0).Nodes(0)
                       ' Counts taken before expanding show one child under Invoices. Expanding
                       ' replaces that child with the real subfolder.
                       invoices.Expand()
                       Assert.Equal({"2024"}, Names(invoices))
                       ' After loading, 2024 itself carries a single child with empty text.
                       Assert.Equal({""}, Names(invoices.Nodes(0)))
                   End Sub)
    End Sub

    ''' <summary>
    ''' A full path starting with the repository, a path relative to it and a fragment of a folder
    ''' name all have to end on the same node.
    ''' </summary>
    <Theory>
    <InlineData("\Repo\Invoices\2024")>
    <InlineData("Invoices\2024")>
    <InlineData("voic\2024")>
    Public Sub InitialPathOpensAtThatFolder(ByVal path As String)
        Browse(path, Sub(f)
                         Assert.Equal("Repo\Invoices\2024", f.tvwFolders.SelectedNode.FullPath)
                         Assert.Equal({"2024"}, Names(f.tvwFolders.SelectedNode.Parent))
                     End Sub)
    End Sub

    <Theory>
    <InlineData("cmdOK", "Repo\Invoices\2024")>
    <InlineData("cmdCancel", "")>
    Public Sub ButtonsGiveTheChosenFolderOrNothing(ByVal button As String, ByVal expected As String)
        ' FullPath joins node texts with the tree's separator and begins with the repository root.
        ' That gives "Repo\Invoices\2024" after OK and "" after Cancel.
        Assert.Equal(expected, Browse("Invoices\2024", Sub(f)
                                                       End Sub, button))
    End Sub

    <Theory>
    <InlineData("es", "Buscar carpeta", RightToLeft.No)>
    <InlineData("ar-IQ", "استعراض بحثًا عن مجلد", RightToLeft.Yes)>
    <InlineData("de", "Browse For Folder", RightToLeft.No)>
    Public Sub CaptionsFollowTheLanguageElseEnglish(ByVal language As String, ByVal title As String, ByVal rtl As RightToLeft)
        ' gstrLanguage is shared state. The Finally resets it to Nothing so that later tests get
        ' the English captions.
        gstrLanguage = language
        Try
            Browse("", Sub(f)
                           Assert.Equal(title, f.Text)
                           Assert.Equal(rtl, f.RightToLeft)
                       End Sub)
        Finally
            gstrLanguage = Nothing
        End Try
    End Sub

    <Fact>
    Public Sub IconListHoldsNearestColourStandardIconAndOverlay()
        Dim gen As New IconGenerator()
        ' Entry 3 repeats entry 0 and entry 2 is black. That tests ties and the standard icon,
        ' while every entry still gets its own images.
        gen.DefaultColors = {ColorTranslator.FromWin32(11665329), ColorTranslator.FromWin32(877282), Color.Black, ColorTranslator.FromWin32(11665329)}
        Dim overlay As New Bitmap(16, 16)
        overlay.SetPixel(0, 0, Color.Blue)
        gen.DefaultOverlay(IconOverlays.Shortcut) = overlay
        For Each t As IconEntryType In [Enum].GetValues(GetType(IconEntryType))
            For Each s As IconNodeState In [Enum].GetValues(GetType(IconNodeState))
                gen(t, s) = New Bitmap(16, 16)
                Graphics.FromImage(gen(t, s)).Clear(Color.White)
                gen.ObnevioIcon(t, s) = New Bitmap(16, 16)
                Graphics.FromImage(gen.ObnevioIcon(t, s)).Clear(Color.Red)
            Next
        Next
        Dim list As New ImageList() With {.ColorDepth = ColorDepth.Depth32Bit}
        gen.AddToIconList(list)
        ' Three entry types × two states × four palette entries × two overlay combinations give 48
        ' images.
        Assert.Equal(3 * 2 * 4 * 2, list.Images.Count)
        ' Nearest by hue, luminance and saturation; the earlier of two equal entries wins.
        Assert.Equal(0, gen.GetNearestIconIndex(IconEntryType.Folder, IconNodeState.Closed, Color.FromArgb(160, 255, 160), IconOverlays.None))
        ' The index counts overlay combinations too. For Folder/Closed with no overlay, 2 =
        ' (0·4+1)·2+0, which is palette entry 1.
        Assert.Equal(2, gen.GetNearestIconIndex(IconEntryType.Folder, IconNodeState.Closed, Color.DarkOrange, IconOverlays.None))
        ' Image 0 is Folder/Closed, palette entry 0, no overlay. A white template pixel times
        ' c\255 gives back c for each channel.
        Assert.Equal(Color.FromArgb(177, 255, 177).ToArgb(), CType(list.Images(0), Bitmap).GetPixel(8, 8).ToArgb())
        ' No folder colour (black) gives the standard icon, not a black one.
        Dim index As Integer = gen.GetNearestIconIndex(IconEntryType.RecordSeries, IconNodeState.Opened, Color.Black, IconOverlays.Shortcut)
        ' RecordSeries=2, Opened=1, black at entry 2, Shortcut=1: ((2·2+1)·4+2)·2+1 = 45.
        Assert.Equal(((2 * 2 + 1) * 4 + 2) * 2 + 1, index)
        ' A black entry copies ObnevioIcon (all red) instead of tinting. So the centre stays red,
        ' not black.
        Assert.Equal(Color.Red.ToArgb(), CType(list.Images(index), Bitmap).GetPixel(8, 8).ToArgb())
        ' The overlay is drawn on top after the copy. Its one blue pixel wins at (0,0), and its
        ' transparent rest leaves the red showing.
        Assert.Equal(Color.Blue.ToArgb(), CType(list.Images(index), Bitmap).GetPixel(0, 0).ToArgb())
    End Sub

    <Theory>
    <InlineData("cmdOK", "Repo\Invoices\2024", DialogResult.OK)>
    <InlineData("cmdCancel", "", DialogResult.Cancel)>
    Public Sub DialogConnectsWithItsLoginAndHandsBackTheChosenFolder(ByVal button As String, ByVal expected As String, ByVal result As DialogResult)
        Using dlg As New DlgLFFolderBrowser("Repo", "admin", "admin", "Invoices\2024")
            Assert.Equal("Browse For Folder", dlg.Text)
            Dim shown As DialogResult
            ' The custom show function records what ShowDialog returned. That lets the test check
            ' the DialogResult along with SelectedFolder.
            Assert.Equal(expected, Browse(Sub(f) Assert.Equal("Repo\Invoices\2024", f.tvwFolders.SelectedNode.FullPath), button,
                                          Function()
                                              shown = dlg.ShowDialog()
                                              Return dlg.SelectedFolder
                                          End Function))
            Assert.Equal(result, shown)
        End Using
    End Sub

    <Fact>
    Public Sub DialogWithAWrongPasswordFailsToConnect()
        Dim failure As Exception = Nothing
        Dim handler As Threading.ThreadExceptionEventHandler = Sub(s, e) failure = e.Exception
        AddHandler Application.ThreadException, handler
        Try
            ' The failure in Load goes to ThreadException and leaves the empty dialog up; close it.
            Using dlg As New DlgLFFolderBrowser("Repo", "admin", "secret", ""), closer As New Timer() With {.Interval = 50}
                ' No browser form ever appears here, so Browse never clicks anything. This timer
                ' is the only thing that ends ShowDialog.
                AddHandler closer.Tick, Sub() If dlg.Visible Then dlg.Close()
                closer.Start()
                Browse(Sub(f)
                       End Sub, "cmdCancel", Function() dlg.ShowDialog().ToString())
            End Using
        Finally
            RemoveHandler Application.ThreadException, handler
        End Try
        ' failure is set only by the ThreadException handler. Without it, an unhandled Load
        ' failure would not be seen by the test at all.
        Assert.IsType(Of Runtime.InteropServices.COMException)(failure)
    End Sub
End Class
