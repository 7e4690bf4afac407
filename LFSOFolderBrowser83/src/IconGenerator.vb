''' <summary>
''' Makes the tree's folder icons: for each entry type and state, the greyscale template tinted
''' with each palette colour, each with every combination of overlays drawn over it.
''' </summary>
Friend Class IconGenerator
    Public Enum IconEntryType
        Folder
        RecordFolder
        RecordSeries
    End Enum

    Public Enum IconNodeState
        Closed
        Opened
    End Enum

    <Flags()> Public Enum IconOverlays
        None = 0
        Shortcut = 1
    End Enum

    ' Number of IconOverlays combinations, None included.
    Const OverlayCombinations As Integer = 2

    Private ReadOnly templates(IconEntryType.RecordSeries, IconNodeState.Opened) As Bitmap
    Private ReadOnly icons(IconEntryType.RecordSeries, IconNodeState.Opened) As Bitmap
    Private ReadOnly overlayImages As New Dictionary(Of IconOverlays, Bitmap)

    ''' <summary>
    ''' The palette. Black stands for "no folder colour" and gets the standard icon.
    ''' </summary>
    Public Property DefaultColors As Color()

    ''' <summary>
    ''' The greyscale template that is tinted with each palette colour.
    ''' </summary>
    Default Public Property Item(ByVal entryType As IconEntryType, ByVal state As IconNodeState) As Bitmap
        Get
            Return templates(entryType, state)
        End Get
        Set(ByVal value As Bitmap)
            templates(entryType, state) = value
        End Set
    End Property

    Public Property DefaultOverlay(ByVal overlay As IconOverlays) As Bitmap
        Get
            Return overlayImages(overlay)
        End Get
        Set(ByVal value As Bitmap)
            overlayImages(overlay) = value
        End Set
    End Property

    Public Property ObnevioIcon(ByVal entryType As IconEntryType, ByVal state As IconNodeState) As Bitmap
        Get
            Return icons(entryType, state)
        End Get
        Set(ByVal value As Bitmap)
            icons(entryType, state) = value
        End Set
    End Property

    ''' <summary>
    ''' Adds the images in the order GetNearestIconIndex counts them: entry type, state, palette
    ''' colour, overlay combination.
    ''' </summary>
    Public Sub AddToIconList(ByVal list As ImageList)
        For entryType As Integer = 0 To IconEntryType.RecordSeries
            For state As Integer = 0 To IconNodeState.Opened
                For Each c As Color In DefaultColors
                    For overlays As Integer = 0 To OverlayCombinations - 1
                        Dim image As Bitmap
                        If c.ToArgb() = Color.Black.ToArgb() Then
                            image = New Bitmap(icons(entryType, state))
                        Else
                            image = Tint(templates(entryType, state), c)
                        End If
                        Using g As Graphics = Graphics.FromImage(image)
                            For Each overlay As KeyValuePair(Of IconOverlays, Bitmap) In overlayImages
                                If (overlays And overlay.Key) = overlay.Key Then g.DrawImage(overlay.Value, 0, 0, image.Width, image.Height)
                            Next
                        End Using
                        list.Images.Add(image)
                    Next
                Next
            Next
        Next
    End Sub

    ''' <summary>
    ''' The palette colour nearest the given one is the one with the smallest sum of squared
    ''' differences of hue, luminance and saturation; on a tie the earlier one wins.
    ''' </summary>
    Public Function GetNearestIconIndex(ByVal entryType As IconEntryType, ByVal state As IconNodeState, ByVal color As Color, ByVal overlays As IconOverlays) As Integer
        Dim target As RGBHSL.HSL = RGBHSL.RGB_to_HSL(color)
        Dim minDist As Double = Double.MaxValue
        Dim nearest As Integer
        For i As Integer = 0 To DefaultColors.Length - 1
            Dim hsl As RGBHSL.HSL = RGBHSL.RGB_to_HSL(DefaultColors(i))
            Dim distance As Double = (target.H - hsl.H) ^ 2 + (target.L - hsl.L) ^ 2 + (target.S - hsl.S) ^ 2
            If distance < minDist Then
                minDist = distance
                nearest = i
            End If
        Next
        Return ((entryType * 2 + state) * DefaultColors.Length + nearest) * OverlayCombinations + overlays
    End Function

    Private Shared Function Tint(ByVal template As Bitmap, ByVal c As Color) As Bitmap
        Dim image As New Bitmap(template.Width, template.Height)
        For y As Integer = 0 To template.Height - 1
            For x As Integer = 0 To template.Width - 1
                Dim p As Color = template.GetPixel(x, y)
                image.SetPixel(x, y, Color.FromArgb(p.A, CInt(p.R) * c.R \ 255, CInt(p.G) * c.G \ 255, CInt(p.B) * c.B \ 255))
            Next
        Next
        Return image
    End Function
End Class
