<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmBrowseFolders
#Region "Windows Form Designer generated code "
	'Form overrides dispose to clean up the component list.
	<System.Diagnostics.DebuggerNonUserCode()> Protected Overloads Overrides Sub Dispose(ByVal Disposing As Boolean)
		If Disposing Then
			If Not components Is Nothing Then
				components.Dispose()
			End If
		End If
		MyBase.Dispose(Disposing)
	End Sub
	'Required by the Windows Form Designer
	Private components As System.ComponentModel.IContainer
	Public WithEvents tvwFolders As System.Windows.Forms.TreeView
	Public WithEvents cmdCancel As System.Windows.Forms.Button
	Public WithEvents cmdOK As System.Windows.Forms.Button
	Public WithEvents Label1 As System.Windows.Forms.Label
	' NOTE: The following procedure is required by the Windows Form Designer
	' It can be modified using the Windows Form Designer.
	' Do not modify it using the code editor.
	<System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmBrowseFolders))
        Me.ToolTip1 = New System.Windows.Forms.ToolTip(Me.components)
        Me.imlSmallDynamicIcons = New System.Windows.Forms.ImageList(Me.components)
        Me.imlSmallStaticIcons = New System.Windows.Forms.ImageList(Me.components)
        Me.tvwFolders = New System.Windows.Forms.TreeView
        Me.cmdCancel = New System.Windows.Forms.Button
        Me.cmdOK = New System.Windows.Forms.Button
        Me.Label1 = New System.Windows.Forms.Label
        Me.SuspendLayout()
        '
        'imlSmallDynamicIcons
        '
        Me.imlSmallDynamicIcons.ColorDepth = System.Windows.Forms.ColorDepth.Depth32Bit
        Me.imlSmallDynamicIcons.ImageSize = New System.Drawing.Size(16, 16)
        Me.imlSmallDynamicIcons.Tag = "ImageList"
        Me.imlSmallDynamicIcons.TransparentColor = System.Drawing.Color.Transparent
        '
        'imlSmallStaticIcons
        '
        Me.imlSmallStaticIcons.ImageStream = CType(resources.GetObject("imlSmallStaticIcons.ImageStream"), System.Windows.Forms.ImageListStreamer)
        Me.imlSmallStaticIcons.TransparentColor = System.Drawing.Color.Transparent
        Me.imlSmallStaticIcons.Images.SetKeyName(0, "FolderGreyscale.ico")
        Me.imlSmallStaticIcons.Images.SetKeyName(1, "OpenFolderGreyscale.ico")
        Me.imlSmallStaticIcons.Images.SetKeyName(2, "RecordFolderGreyscale.ico")
        Me.imlSmallStaticIcons.Images.SetKeyName(3, "RecordFolderOpenGreyscale.ico")
        Me.imlSmallStaticIcons.Images.SetKeyName(4, "RecordSeriesGreyscale.ico")
        Me.imlSmallStaticIcons.Images.SetKeyName(5, "RecordSeriesOpenGreyscale.ico")
        Me.imlSmallStaticIcons.Images.SetKeyName(6, "Shortcut.bmp")
        Me.imlSmallStaticIcons.Images.SetKeyName(7, "Folder.ico")
        Me.imlSmallStaticIcons.Images.SetKeyName(8, "OpenFolder.ico")
        Me.imlSmallStaticIcons.Images.SetKeyName(9, "RecordFolder.ico")
        Me.imlSmallStaticIcons.Images.SetKeyName(10, "RecordFolderOpen.ico")
        Me.imlSmallStaticIcons.Images.SetKeyName(11, "RecordSeries.ico")
        Me.imlSmallStaticIcons.Images.SetKeyName(12, "RecordSeriesOpen.ico")
        '
        'tvwFolders
        '
        Me.tvwFolders.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
                    Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right, System.Windows.Forms.AnchorStyles)
        Me.tvwFolders.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.tvwFolders.Indent = 18
        Me.tvwFolders.Location = New System.Drawing.Point(10, 36)
        Me.tvwFolders.Name = "tvwFolders"
        Me.tvwFolders.RightToLeftLayout = True
        Me.tvwFolders.Size = New System.Drawing.Size(340, 221)
        Me.tvwFolders.TabIndex = 0
        '
        'cmdCancel
        '
        Me.cmdCancel.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cmdCancel.BackColor = System.Drawing.SystemColors.Control
        Me.cmdCancel.Cursor = System.Windows.Forms.Cursors.Default
        Me.cmdCancel.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.cmdCancel.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.cmdCancel.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.cmdCancel.ForeColor = System.Drawing.SystemColors.ControlText
        Me.cmdCancel.Location = New System.Drawing.Point(265, 267)
        Me.cmdCancel.Name = "cmdCancel"
        Me.cmdCancel.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.cmdCancel.Size = New System.Drawing.Size(83, 22)
        Me.cmdCancel.TabIndex = 2
        Me.cmdCancel.Text = "Cancel"
        Me.cmdCancel.UseVisualStyleBackColor = False
        '
        'cmdOK
        '
        Me.cmdOK.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cmdOK.BackColor = System.Drawing.SystemColors.Control
        Me.cmdOK.Cursor = System.Windows.Forms.Cursors.Default
        Me.cmdOK.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.cmdOK.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.cmdOK.ForeColor = System.Drawing.SystemColors.ControlText
        Me.cmdOK.Location = New System.Drawing.Point(174, 267)
        Me.cmdOK.Name = "cmdOK"
        Me.cmdOK.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.cmdOK.Size = New System.Drawing.Size(83, 22)
        Me.cmdOK.TabIndex = 1
        Me.cmdOK.Text = "OK"
        Me.cmdOK.UseVisualStyleBackColor = False
        '
        'Label1
        '
        Me.Label1.BackColor = System.Drawing.SystemColors.Control
        Me.Label1.Cursor = System.Windows.Forms.Cursors.Default
        Me.Label1.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label1.ForeColor = System.Drawing.SystemColors.ControlText
        Me.Label1.Location = New System.Drawing.Point(10, 11)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(326, 22)
        Me.Label1.TabIndex = 3
        Me.Label1.Text = "Browse Folders"
        '
        'frmBrowseFolders
        '
        Me.AcceptButton = Me.cmdOK
        Me.AutoScaleDimensions = New System.Drawing.SizeF(8.0!, 16.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackColor = System.Drawing.SystemColors.Control
        Me.CancelButton = Me.cmdCancel
        Me.ClientSize = New System.Drawing.Size(362, 304)
        Me.Controls.Add(Me.tvwFolders)
        Me.Controls.Add(Me.cmdCancel)
        Me.Controls.Add(Me.cmdOK)
        Me.Controls.Add(Me.Label1)
        Me.Cursor = System.Windows.Forms.Cursors.Default
        Me.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Location = New System.Drawing.Point(319, 211)
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "frmBrowseFolders"
        Me.RightToLeftLayout = True
        Me.ShowIcon = False
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "Browse For Folder"
        Me.ResumeLayout(False)

    End Sub
	Protected WithEvents ToolTip1 As System.Windows.Forms.ToolTip
	Protected WithEvents imlSmallDynamicIcons As System.Windows.Forms.ImageList
	Protected WithEvents imlSmallStaticIcons As System.Windows.Forms.ImageList
#End Region 
End Class
