Option Strict Off
Option Explicit On
Imports System.Drawing.Color

''' <summary>
''' Folder picker form. InitializeTree must run before the form is shown, because it sets Language,
''' builds the icon list and fills the tree. The chosen path comes back in gstrSelFolder.
''' </summary>
Friend Class frmBrowseFolders
	Inherits System.Windows.Forms.Form

	''' <summary>
	''' These must match the key names set on imlSmallStaticIcons in the designer. Nodes look up
	''' their images by these keys, and a mismatch leaves them without an icon.
	''' </summary>
	Const ICON_OPENFOLDER As String = "OpenFolder.ico"
	Const ICON_CLOSEDFOLDER As String = "Folder.ico"

	' L documentation for COLORREF
	'
	'L COLORREF
	'L A 32-bit value used to specify an RGB color. Its value ranges from 0x00000000 to 0x00FFFFFF
	'L with the low-order byte containing the value for the red, the 2nd byte for the green, and the 3rd
	'L byte for the blue. The high-order byte must be zero. 
	'L
	'L A COLORREF value is used in GDI functions to define a color.
	'L
	'L BGR versus RGB
	'L
	'L As it turns out, COLORREF does not mandate that red is in the low byte.
	'L It is in reality BGR. If you pick a color RGB (Red=0x00,
	'L Green=0x00, Blue=0xff, in the correct order), and use its
	'L COLORREF-value with a win32 function it appears as red.
	'L Windows expects colors to be in BGR, not RGB. This is why
	'L "RGB" macro uses the bytes in the reverse order. So, if you want
	'L blue, you have to write COLORREF blue = 0x00ff0000, ie. bytes in
	'L reverse order as in HTML. This means the least significant byte
	'L is red, then green, then blue is the most significant byte. 
	'L
	'L COLORREF documenation on MSDN has appropriate text.  Note that it
	'L indicates RGB and the 1stbyte as for the red, 2nd for green, 3rd
	'L for blue. This is misleading.  Defines the 1st byte as the low-order
	'L byte.  This means the red is the low-order byte.	



	'***!!!PLEASE do not change these at anytime!!!***

    Const Color_lightgreen As Integer = 11665329
    Const Color_lightyellow As Integer = 11665407
    Const Color_lightRed As Integer = 11645439
    Const Color_pink As Integer = 16757247
    Const Color_lavendar As Integer = 16757169
    Const Color_lightBlue As Integer = 16777137
    Const Color_White As Integer = 16777215
    Const Color_olive As Integer = 46009
    Const Color_lightOlive As Integer = 11588294
    Const Color_tan As Integer = 9428471
    Const Color_lightOrange As Integer = 9026297
    Const Color_blue As Integer = 15251357
    Const Color_grey As Integer = 12566463
    Const Color_green As Integer = 8035122
    Const Color_brown As Integer = 3185095
    Const Color_Orange As Integer = 877282
    Const Color_purple As Integer = 7029907
    Const Color_steelGrey As Integer = 9730411
    Const Color_darkgrey As Integer = 7303023
    Const Color_DarkGreen As Integer = 2854710
    Const Color_DarkOlive As Integer = 4557687
    Const Color_Red As Integer = 2431681
    Const Color_DarkPurple As Integer = 10698588
    Const Color_DarkBLue As Integer = 10836008
    Const Color_SuperDarkGrey As Integer = 5197647
    ''' <summary>
    ''' Zero is also what GetSubFolders treats as "no folder colour", which leaves the folder black.
    ''' </summary>
    Const Color_Unspecified As Integer = 0


    <System.Diagnostics.DebuggerNonUserCode()> Public Sub New()
        MyBase.New()
        'This call is required by the Windows Form Designer.
        InitializeComponent()

    End Sub

    ''' <summary>
    ''' The order of this list is the order passed to IconGenerator.DefaultColors.
    ''' </summary>
    Private Shared ReadOnly ColorList() As Integer = New Integer() {Color_lightgreen, Color_lightyellow, Color_lightRed, Color_pink, Color_lavendar, Color_lightBlue, Color_White, Color_olive, Color_lightOlive, Color_tan, Color_lightOrange, Color_blue, Color_grey, Color_green, Color_brown, Color_Orange, Color_purple, Color_steelGrey, Color_darkgrey, Color_DarkGreen, Color_DarkOlive, Color_Red, Color_DarkPurple, Color_DarkBLue, Color_SuperDarkGrey, Color_Unspecified}
    Private iconGen As IconGenerator
    ''' <summary>
    ''' After InitializeTree this holds one of the codes returned by LanguageISOToLanguage. It is
    ''' reset to Nothing if any of its captions are missing in Load.
    ''' </summary>
    Private Language As String  'Supported Values are "eng","esp","fra","cht","trk", or "kor", "ptb","chs","ita","vnm","ara"

    'Method that converts a languageISO value returned from the registry (ie "ar-IQ") and converts it to one of the supported language
    'codes for resource retrieval (ie "ara")
    Function LanguageISOToLanguage(ByVal strLanguageISO As String) As String
        ' Input must already be lower-case, as InitializeTree does, and must not be
        ' Nothing. Matching is by prefix, so "ar-iq" gives "ara" and "es-mx" gives "esp". Anything
        ' unmatched, such as "pt-pt" or "zh-tw", falls back to "eng".
        If (strLanguageISO.StartsWith("ar")) Then
            Return "ara"
        ElseIf (strLanguageISO.StartsWith("es")) Then
            Return "esp"
        ElseIf (strLanguageISO.StartsWith("zh-hant")) Then
            Return "cht"
        ElseIf (strLanguageISO.StartsWith("zh-hans")) Then
            Return "chs"
        ElseIf (strLanguageISO.StartsWith("fr")) Then
            Return "fra"
        ElseIf (strLanguageISO.StartsWith("it")) Then
            Return "ita"
        ElseIf (strLanguageISO.StartsWith("pt-br")) Then
            Return "ptb"
        ElseIf (strLanguageISO.StartsWith("ko")) Then
            Return "kor"
        ElseIf (strLanguageISO.StartsWith("vi")) Then
            Return "vnm"
        ElseIf (strLanguageISO.StartsWith("tr")) Then
            Return "trk"
        Else
            Return "eng"
        End If

    End Function

	''' <summary>
	''' Errors anywhere in here close the form. The initial-path walk only runs when the root has at
	''' least one subfolder.
	''' </summary>
	Public Sub InitializeTree()
        On Error GoTo ErrHandler

        Dim ExpandAll As Boolean
        Dim lSegment As Integer
        Dim rootNode As System.Windows.Forms.TreeNode
        Dim strRootID As String
        Dim strDatabase As String
        Dim strNodeText As String
        Dim MyNode As System.Windows.Forms.TreeNode
        Dim LastNode As System.Windows.Forms.TreeNode
        Dim SubStringPos As Short
        Dim bFound As Boolean
        Dim strAlternateDir As String
        Dim strIconKey As String

		'Get user preference for language.  If this is not present, then check for computer setting
		'If that is not present either, then use the current UI culture.

		Language = gstrLanguage
		' The fallback order is user setting, then machine setting, then UI culture.
		' Registry.GetValue returns Nothing when the key or value is absent, which moves on to the
		' next source.
		If Language Is Nothing Then
			Language = My.Computer.Registry.GetValue("HKEY_CURRENT_USER\Software\Obnevio\Client8\Profile\Options", "LanguageISO", Nothing)
		End If
		If Language Is Nothing Then
			Language = My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\Software\Obnevio\Client8\Profile\Options", "LanguageISO", Nothing)
		End If
		If Language Is Nothing Then
			Language = System.Globalization.CultureInfo.CurrentUICulture.Name
		End If

        If Language IsNot Nothing Then
            Language = Language.ToLower()
            Language = LanguageISOToLanguage(Language)
            ' Right-to-left is switched on only for Arabic and only once, so calling this again
            ' leaves the layout alone.
            If (Language.Contains("ara") = True) And (Not Me.RightToLeft = System.Windows.Forms.RightToLeft.Yes) Then
                'If we are currently english, we will need to set the direction to "Right to left for the form"
                'It is a little ugly for the form to be right to left prior to actually setting the language to
                'right to left
                tvwFolders.RightToLeft = System.Windows.Forms.RightToLeft.Yes
                tvwFolders.RightToLeftLayout = True
                Me.RightToLeftLayout = True
                Me.RightToLeft = System.Windows.Forms.RightToLeft.Yes
                Label1.RightToLeft = System.Windows.Forms.RightToLeft.Yes
            End If
		End If

		cursor = System.Windows.Forms.Cursors.WaitCursor

        iconGen = New IconGenerator()
        ' These values are COLORREF integers, so FromWin32 reads the low byte as red. Color_White,
        ' 16777215 (0x00FFFFFF), becomes white, and Color_Unspecified, 0, becomes black.
        iconGen.DefaultColors = Array.ConvertAll(Of Integer, System.Drawing.Color)(ColorList, AddressOf ColorTranslator.FromWin32)
        iconGen(IconGenerator.IconEntryType.Folder, IconGenerator.IconNodeState.Closed) = CType(imlSmallStaticIcons.Images("FolderGreyscale.ico"), Bitmap)
        iconGen(IconGenerator.IconEntryType.Folder, IconGenerator.IconNodeState.Opened) = CType(imlSmallStaticIcons.Images("OpenFolderGreyscale.ico"), Bitmap)
        iconGen(IconGenerator.IconEntryType.RecordFolder, IconGenerator.IconNodeState.Closed) = CType(imlSmallStaticIcons.Images("RecordFolderGreyscale.ico"), Bitmap)
        iconGen(IconGenerator.IconEntryType.RecordFolder, IconGenerator.IconNodeState.Opened) = CType(imlSmallStaticIcons.Images("RecordFolderOpenGreyscale.ico"), Bitmap)
        iconGen(IconGenerator.IconEntryType.RecordSeries, IconGenerator.IconNodeState.Closed) = CType(imlSmallStaticIcons.Images("RecordSeriesGreyscale.ico"), Bitmap)
        iconGen(IconGenerator.IconEntryType.RecordSeries, IconGenerator.IconNodeState.Opened) = CType(imlSmallStaticIcons.Images("RecordSeriesOpenGreyscale.ico"), Bitmap)
        iconGen.DefaultOverlay(IconGenerator.IconOverlays.Shortcut) = CType(imlSmallStaticIcons.Images("Shortcut.bmp"), Bitmap)

        iconGen.ObnevioIcon(IconGenerator.IconEntryType.Folder, IconGenerator.IconNodeState.Closed) = CType(imlSmallStaticIcons.Images(ICON_CLOSEDFOLDER), Bitmap)
        iconGen.ObnevioIcon(IconGenerator.IconEntryType.Folder, IconGenerator.IconNodeState.Opened) = CType(imlSmallStaticIcons.Images(ICON_OPENFOLDER), Bitmap)
        iconGen.ObnevioIcon(IconGenerator.IconEntryType.RecordFolder, IconGenerator.IconNodeState.Closed) = CType(imlSmallStaticIcons.Images("RecordFolder.ico"), Bitmap)
        iconGen.ObnevioIcon(IconGenerator.IconEntryType.RecordFolder, IconGenerator.IconNodeState.Opened) = CType(imlSmallStaticIcons.Images("RecordFolderOpen.ico"), Bitmap)
        iconGen.ObnevioIcon(IconGenerator.IconEntryType.RecordSeries, IconGenerator.IconNodeState.Closed) = CType(imlSmallStaticIcons.Images("RecordSeries.ico"), Bitmap)
        iconGen.ObnevioIcon(IconGenerator.IconEntryType.RecordSeries, IconGenerator.IconNodeState.Opened) = CType(imlSmallStaticIcons.Images("RecordSeriesOpen.ico"), Bitmap)

        ' The static images are copied after the generated ones so that key lookups such as
        ' ICON_CLOSEDFOLDER resolve in the list the tree actually uses.
        iconGen.AddToIconList(imlSmallDynamicIcons)
        For Each strIconKey In imlSmallStaticIcons.Images.Keys
            imlSmallDynamicIcons.Images.Add(strIconKey, imlSmallStaticIcons.Images(strIconKey))
        Next

        strDatabase = gstrDatabase
		tvwFolders.ImageList = imlSmallDynamicIcons


        ' The root's key and Tag are entry ID 1. GetSubFolders and cmdOK_Click parse the Tag with
        ' CInt.
        strRootID = "1"
        With tvwFolders
            rootNode = .Nodes.Add(strRootID, strDatabase, ICON_CLOSEDFOLDER, ICON_OPENFOLDER)
            .SelectedNode = rootNode
            .ShowRootLines = True
            .PathSeparator = "\"
        End With
        rootNode.Tag = strRootID
        GetSubFolders(rootNode, False)
        If rootNode.GetNodeCount(False) > 0 Then
            rootNode.Expand()
            ''Check if there is an original path specified for the search, if so, expand
            ''Note that the original path is only expanded to the length of one folder beyond root
            If Len(gstrInitialPath) <> 0 Then
                ' lSegment counts path segments. While it is 1, a segment equal to the repository
                ' name is skipped. Any other first segment bumps lSegment to 2 and is searched among
                ' the root's children. For example, with repository "Repo", both "\Repo\A\B" and
                ' "A\B" look up A under the root and then B under A.
                lSegment = 1
                LastNode = rootNode  'Initialize node scan to first folder node
                strNodeText = gstrInitialPath
                Do
                    SubStringPos = InStr(strNodeText, "\")
                    If (SubStringPos = 1) Then 'Check for leading backslash
                        'Remove the backslash
                        strNodeText = Mid(strNodeText, 2)
                        'Recheck for next backslash
                        SubStringPos = InStr(strNodeText, "\")
                    End If
                    If SubStringPos = 0 Then
                        'No more backslashes, From here on, just the complete name stays
                        SubStringPos = Len(strNodeText) + 1
                    End If
                    strAlternateDir = Strings.Left(strNodeText, SubStringPos - 1)
                    If lSegment = 1 Then
                        If (StrComp(LastNode.Text, gstrDatabase, CompareMethod.Text) <> 0 And Len(strAlternateDir) > 0) Or StrComp(strAlternateDir, gstrDatabase, CompareMethod.Text) <> 0 Then
                            lSegment = lSegment + 1
                        End If
                    End If
                    If lSegment <> 1 Then
                        MyNode = LastNode.FirstNode
                        bFound = False
                        Do While Not MyNode Is Nothing
                            If StrComp(MyNode.Text, strAlternateDir, CompareMethod.Text) = 0 Then
                                bFound = True
                                Exit Do
                            End If
                            MyNode = MyNode.NextNode
                        Loop
                        ' The substring fallback is tried only for the first folder below the
                        ' root. Once it matches, ExpandAll stays set, so every later segment may
                        ' also match partially.
                        If (Not bFound) And (lSegment = 2 Or ExpandAll) Then
                            'We haven't found a direct match, but we may have encountered a 
                            'case where we have partial information.  This section will try
                            'to expand a partially matched node (only if the entire tree is expanded)
                            MyNode = LastNode.FirstNode
                            Do While Not MyNode Is Nothing
                                If InStr(MyNode.Text, strAlternateDir, CompareMethod.Text) <> 0 Then
                                    bFound = True
                                    ExpandAll = True
                                    Exit Do
                                End If
                                MyNode = MyNode.NextNode
                            Loop
                        End If
                        If bFound Then
                            ' A lone child whose Tag is 0 is the placeholder added in GetSubFolders. It must
                            ' be removed before loading, or it would stay among the real
                            ' subfolders.
                            If MyNode.GetNodeCount(False) = 1 Then
                                ' If we encounter a node with a child that has a zero for a tag, it
                                ' may be lazily loaded due to a large number of children.  We
                                ' will check here to see if the tag matches what we know are
                                ' artificial nodes, and thus remove them.
                                If CDbl(MyNode.FirstNode.Tag) = 0.0# Then
                                    MyNode.FirstNode.Remove()
                                End If
                            End If
                            GetSubFolders(MyNode, False)
                            MyNode.Expand()
                            Me.tvwFolders.SelectedNode = MyNode
                            ' Reset the current node for the next search.
                            LastNode = MyNode
                        End If
                        ' MyNode is Nothing when neither the exact nor the partial search found
                        ' the segment. The walk stops there and leaves the last match selected.
                        If MyNode Is Nothing Then Exit Do
                    End If

                    ' When no backslash remains, SubStringPos is past the end, Mid returns
                    ' nothing, and the loop ends.
                    strNodeText = Mid(strNodeText, SubStringPos + 1)
                    lSegment = lSegment + 1
                Loop While Len(strNodeText) > 0
            End If
        End If

        Me.Cursor = System.Windows.Forms.Cursors.Default
        Exit Sub
ErrHandler:
        Me.Close()
        Me.Cursor = System.Windows.Forms.Cursors.Default
    End Sub

    ''' <summary>
    ''' Adds one node per subfolder of the entry whose ID is in ParentNode.Tag. With CheckChildren,
    ''' each child without shortcut flags is filled one level deeper. Otherwise a placeholder marks
    ''' children that can be loaded later.
    ''' </summary>
    Private Sub GetSubFolders(ByRef ParentNode As System.Windows.Forms.TreeNode, ByRef CheckChildren As Boolean)
        Dim RestoreCursor As Boolean
        Dim TmpNode As System.Windows.Forms.TreeNode
        Dim bHasColor As Boolean
        Dim vtFolder As LFSO83Lib.LFFolder
        Dim NewNode As System.Windows.Forms.TreeNode
        Dim fhasShortcuts As Boolean
        Dim strEntryID As String
        Dim strFolderPath As String
        Dim lEntry As LFSO83Lib.LFEntryListing
        Dim lEntryParams As LFSO83Lib.LFEntryListingParams
        Dim lAttributes As Integer
        Dim i As Integer
        Dim CurrentChildren As System.Windows.Forms.TreeNodeCollection
        Dim lEntryType As IconGenerator.IconEntryType
        Dim nColor As Integer
        Dim folderColor As System.Drawing.Color
        Dim overlays As IconGenerator.IconOverlays
        Dim indexClosed As Integer
        Dim indexOpened As Integer

        On Error GoTo ErrHandler
        'Change the cursor
        If Me.Cursor <> System.Windows.Forms.Cursors.WaitCursor Then
            RestoreCursor = True
            Me.Cursor = System.Windows.Forms.Cursors.WaitCursor
        End If

        vtFolder = gLFDatabase.GetEntryByID(CInt(ParentNode.Tag))

        'Create the entry listing
        CurrentChildren = ParentNode.Nodes
        lEntryParams = New LFSO83Lib.LFEntryListingParams

        'Add the column defs
        lEntryParams.AddStandardColumn(LFSO83Lib.Column_Type.LFCT_EntryName)
        lEntryParams.AddStandardColumn(LFSO83Lib.Column_Type.LFCT_EntryAttributes)
        lEntryParams.AddStandardColumn(LFSO83Lib.Column_Type.LFCT_EntryFlags)
        lEntryParams.AddStandardColumn(LFSO83Lib.Column_Type.LFCT_EntryHasSubEntries)
        lEntryParams.AddStandardColumn(LFSO83Lib.Column_Type.LFCT_EntryFolderColor)
        lEntryParams.IncludeShortcuts = True

        lEntryParams.TocTypeFilter = LFSO83Lib.Entry_Filter.LFTOCTypeFilter_Folder
        ' The 500 here matches the PreloadData step below, so change both together. With 1200
        ' rows, preloading happens at rows 500 and 1000.
        lEntry = vtFolder.GetEntryListing(lEntryParams, 500)

        For i = 1 To lEntry.RowCount
            If i Mod 500 = 0 Then
                lEntry.PreloadData(i, 500)
            End If
            fhasShortcuts = Not IsDBNull(lEntry.DatumByColType(i, LFSO83Lib.Column_Type.LFCT_EntryFlags))
            'True if node has shortcuts
            lAttributes = lEntry.DatumByColType(i, LFSO83Lib.Column_Type.LFCT_EntryAttributes)
            ' Bit 64 is tested first, so an entry with both bits set is shown as a record folder.
            If (lAttributes And 64) = 64 Then ' Is Folder a record folder
                lEntryType = IconGenerator.IconEntryType.RecordFolder
            ElseIf (lAttributes And 128) = 128 Then  ' Is the Folder a series
                lEntryType = IconGenerator.IconEntryType.RecordSeries
            Else  'The folder is just a standard folder
                lEntryType = IconGenerator.IconEntryType.Folder
            End If
            overlays = IconGenerator.IconOverlays.None
            If fhasShortcuts Then overlays = overlays Or IconGenerator.IconOverlays.Shortcut

            'Get the lightweight node color
            folderColor = System.Drawing.Color.Black
            ' Both a null colour and 0 leave folderColor black.
            bHasColor = Not IsDBNull(lEntry.DatumByColType(i, LFSO83Lib.Column_Type.LFCT_EntryFolderColor))
            If bHasColor Then
                nColor = lEntry.DatumByColType(i, LFSO83Lib.Column_Type.LFCT_EntryFolderColor)
                If nColor <> Color_Unspecified Then
                    ' Convert from the stored COLORREF value to a normal color.
                    folderColor = ColorTranslator.FromWin32(nColor)
                End If
            End If

            indexClosed = iconGen.GetNearestIconIndex(lEntryType, IconGenerator.IconNodeState.Closed, folderColor, overlays)
            indexOpened = iconGen.GetNearestIconIndex(lEntryType, IconGenerator.IconNodeState.Opened, folderColor, overlays)
            strFolderPath = lEntry.DatumByColTypeAsString(i, LFSO83Lib.Column_Type.LFCT_EntryName)
            strEntryID = lEntry.DatumByColType(i, LFSO83Lib.Column_Type.LFCT_EntryID).ToString()
            ' The entry ID string is both the node key and the Tag that later lookups parse back
            ' into an ID.
            NewNode = CurrentChildren.Add(strEntryID, strFolderPath, indexClosed)
            NewNode.SelectedImageIndex = indexOpened
            NewNode.Tag = strEntryID
            If CheckChildren And Not (fhasShortcuts) Then
                GetSubFolders(NewNode, False)
            Else
                If Not fhasShortcuts Then
                    If CBool(lEntry.DatumByColType(i, LFSO83Lib.Column_Type.LFCT_EntryHasSubEntries)) Then
                        ' The placeholder has an empty key and text and a Tag of "0". It only
                        ' makes the expand glyph appear until BeforeExpand replaces it with real
                        ' children.
                        TmpNode = NewNode.Nodes.Add("", "", ICON_CLOSEDFOLDER)
                        TmpNode.Tag = "0"
                        TmpNode.Collapse()
                    End If
                End If
            End If
            NewNode.Collapse()
        Next i

        lEntry.Dispose()

        If RestoreCursor Then
            Me.Cursor = System.Windows.Forms.Cursors.Default
        End If

        Exit Sub
ErrHandler:
        ' Nodes added before the failing row stay in the tree.
        MsgBox(Err.Description)
        If RestoreCursor Then
            Me.Cursor = System.Windows.Forms.Cursors.Default
        End If
        Exit Sub
    End Sub

    ''' <summary>
    ''' Returns the squared distance. Skipping the square root keeps the ordering, so the nearest
    ''' colour is still found. H, L, S differences of 3, 4, 0 give 25.
    ''' </summary>
    Private Function GetHSLDistance(ByRef first As RGBHSL.HSL, ByRef second As RGBHSL.HSL) As Double
        'L In order to make the search for the closest color more 
        'L accurate, we use HUE, LUMINANCE, and SATURATION in addition to RGBColor. Instead of
        'L just checking the distance between the color passed in and each color in the commonColors
        'L collection by comparing the sum of difference squares for their RGB values, we also calculate 
        'L the three HSL properties for the color passed in and each color in the collection collCommonColor. 
        'L Then, we get the second color in the collection that is closest to the color passed in based on 
        'L the sum of their HSL difference squares. 

        'L Just want to compare the distance of the squared differences between the HSL property values.  We
        'L don't need the square root to compare the values. 
        Return Math.Pow(first.H - second.H, 2) + Math.Pow(first.L - second.L, 2) + Math.Pow(first.S - second.S, 2)
    End Function

    ''' <summary>
    ''' Replaces nFolderColor with the nearest COLORREF in collCommonColor. On ties the earlier
    ''' entry wins because the comparison is strict. An empty collection leaves the value unchanged.
    ''' </summary>
    Private Sub GetNearestCommonColor(ByRef nFolderColor As Integer, ByVal collCommonColor As Collection)
        Dim folderColor As System.Drawing.Color = ColorTranslator.FromWin32(nFolderColor)
        Dim hslFolderColor As RGBHSL.HSL = RGBHSL.RGB_to_HSL(folderColor)
        Dim minDist As Double = Double.MaxValue
        Dim index As Integer
        For index = 1 To collCommonColor.Count
            Dim commonColor As System.Drawing.Color = ColorTranslator.FromWin32(CInt(collCommonColor.Item(index)))
            Dim hslCommonColor As RGBHSL.HSL = RGBHSL.RGB_to_HSL(commonColor)
            Dim distance As Double = GetHSLDistance(hslFolderColor, hslCommonColor)
            If minDist > distance Then
                minDist = distance
                nFolderColor = CInt(collCommonColor.Item(index))
            End If
        Next
    End Sub


	''' <summary>
	''' If any one caption is missing for Language, all four fall back to the unprefixed resources,
	''' so the captions are never a mix of languages. GetString returns Nothing for a missing name,
	''' which VB compares equal to "".
	''' </summary>
	Private Sub frmBrowseFolders_Load(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles MyBase.Load

		'Set the language for the controls.
        Text = My.Resources.ResourceManager.GetString(Language + "str101")
		Label1.Text = My.Resources.ResourceManager.GetString(Language + "str103")
		cmdOK.Text = My.Resources.ResourceManager.GetString(Language + "str104")
        cmdCancel.Text = My.Resources.ResourceManager.GetString(Language + "str105")
        If Text = "" Or Label1.Text = "" Or cmdOK.Text = "" Or cmdCancel.Text = "" Then
            Language = Nothing
            'Revert to English
            Text = My.Resources.ResourceManager.GetString("str101")
            Label1.Text = My.Resources.ResourceManager.GetString("str103")
            cmdOK.Text = My.Resources.ResourceManager.GetString("str104")
            cmdCancel.Text = My.Resources.ResourceManager.GetString("str105")
        End If

    End Sub



    Private Sub tvwFolders_BeforeExpand(ByVal eventSender As System.Object, ByVal eventArgs As System.Windows.Forms.TreeViewCancelEventArgs) Handles tvwFolders.BeforeExpand
        Dim pNode As System.Windows.Forms.TreeNode = eventArgs.Node
        Dim RestoreCursor As Boolean

        On Error GoTo ErrHandler
        'Change the cursor
        If Me.Cursor <> System.Windows.Forms.Cursors.WaitCursor Then
            RestoreCursor = True
            Me.Cursor = System.Windows.Forms.Cursors.WaitCursor
        End If
        ' On first expansion the placeholder is swapped for the real subfolders. Nodes already
        ' loaded keep their children and are not reloaded.
        If pNode.GetNodeCount(False) = 1 Then
            ' If we encounter a node with a child that has a zero for a tag, it
            ' may be lazily loaded due to a large number of children.  We
            ' will check here to see if the tag matches what we know are
            ' artificial nodes, and thus remove them.
            If CInt(pNode.FirstNode.Tag) = 0 Then
                pNode.FirstNode.Remove()
                GetSubFolders(pNode, False)
            End If
        End If
        If pNode.GetNodeCount(False) > 0 Then
            System.Windows.Forms.Application.DoEvents()
        End If

        tvwFolders.Refresh()
        If RestoreCursor Then
            Me.Cursor = System.Windows.Forms.Cursors.Default
        End If
        Exit Sub
ErrHandler:
        ' Expand calls from InitializeTree can run before the form is visible, and then the
        ' message box is not shown.
        If Me.Visible Then
            MsgBox("Error expanding folder tree. Form will close.  " & Err.Description)
        End If
        If RestoreCursor Then
            Me.Cursor = System.Windows.Forms.Cursors.Default
        End If
        Me.Close()
    End Sub


	''' <summary>
	''' Cancel leaves gstrSelFolder unchanged.
	''' </summary>
	Private Sub cmdCancel_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cmdCancel.Click
		On Error Resume Next
		Me.Close()
	End Sub


    Private Sub cmdOK_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cmdOK.Click
        On Error Resume Next
        ' The result is the repository name followed by the entry's FullPath. If there is no
        ' selection or the lookup fails, Resume Next skips this assignment and gstrSelFolder keeps
        ' its previous value.
        gstrSelFolder = gLFDatabase.Name + gLFDatabase.GetEntryByID(CInt(tvwFolders.SelectedNode.Tag)).FullPath
        Me.Close()
    End Sub
End Class
