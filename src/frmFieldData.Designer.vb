<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> Partial Class frmFieldData
#Region "Windows Form Designer generated code "
	<System.Diagnostics.DebuggerNonUserCode()> Public Sub New()
		MyBase.New()
		'This call is required by the Windows Form Designer.
		InitializeComponent()
	End Sub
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
	Public ToolTip1 As System.Windows.Forms.ToolTip
	Public WithEvents Label2 As System.Windows.Forms.Label
	Public WithEvents invisLabel As System.Windows.Forms.Label
	Public WithEvents mnuContents_Copy As System.Windows.Forms.ToolStripMenuItem
	Public WithEvents mnuContents As System.Windows.Forms.ToolStripMenuItem
	Public WithEvents mnuView_Binary As System.Windows.Forms.ToolStripMenuItem
	Public WithEvents mnuView_Hex As System.Windows.Forms.ToolStripMenuItem
	Public WithEvents mnuView_ASCII As System.Windows.Forms.ToolStripMenuItem
	Public WithEvents mnuView_EBCDIC As System.Windows.Forms.ToolStripMenuItem
	Public WithEvents mnuView_ByteValues As System.Windows.Forms.ToolStripMenuItem
	Public WithEvents mnuView_Sep0 As System.Windows.Forms.ToolStripSeparator
	Public WithEvents mnuView_RowLength As System.Windows.Forms.ToolStripMenuItem
	Public WithEvents mnuView_Sep1 As System.Windows.Forms.ToolStripSeparator
	Public WithEvents mnuView_ChooseFont As System.Windows.Forms.ToolStripMenuItem
	Public WithEvents mnuView_Sep2 As System.Windows.Forms.ToolStripSeparator
	Public WithEvents mnuView As System.Windows.Forms.ToolStripMenuItem
	Public WithEvents MainMenu1 As System.Windows.Forms.MenuStrip
	'NOTE: The following procedure is required by the Windows Form Designer
	'It can be modified using the Windows Form Designer.
	'Do not modify it using the code editor.
	<System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Me.ToolTip1 = New System.Windows.Forms.ToolTip(Me.components)
        Me.Label2 = New System.Windows.Forms.Label()
        Me.invisLabel = New System.Windows.Forms.Label()
        Me.MainMenu1 = New System.Windows.Forms.MenuStrip()
        Me.mnuContents = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuContents_Copy = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuView = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuView_Binary = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuView_Hex = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuView_ASCII = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuView_EBCDIC = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuView_ByteValues = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuView_Sep0 = New System.Windows.Forms.ToolStripSeparator()
        Me.mnuView_RowLength = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuView_Sep1 = New System.Windows.Forms.ToolStripSeparator()
        Me.mnuView_ChooseFont = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuView_Sep2 = New System.Windows.Forms.ToolStripSeparator()
        Me.DataGridView1 = New System.Windows.Forms.DataGridView()
        Me.GoToOffsetToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.MainMenu1.SuspendLayout()
        CType(Me.DataGridView1, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'Label2
        '
        Me.Label2.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.Label2.BackColor = System.Drawing.SystemColors.Control
        Me.Label2.Cursor = System.Windows.Forms.Cursors.Default
        Me.Label2.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label2.ForeColor = System.Drawing.SystemColors.ControlText
        Me.Label2.Location = New System.Drawing.Point(5, 233)
        Me.Label2.Name = "Label2"
        Me.Label2.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.Label2.Size = New System.Drawing.Size(436, 16)
        Me.Label2.TabIndex = 4
        Me.Label2.Text = "Double-Click on a byte to edit the value."
        '
        'invisLabel
        '
        Me.invisLabel.AutoSize = True
        Me.invisLabel.BackColor = System.Drawing.SystemColors.Control
        Me.invisLabel.Cursor = System.Windows.Forms.Cursors.Default
        Me.invisLabel.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.invisLabel.ForeColor = System.Drawing.SystemColors.ControlText
        Me.invisLabel.Location = New System.Drawing.Point(447, 29)
        Me.invisLabel.Name = "invisLabel"
        Me.invisLabel.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.invisLabel.Size = New System.Drawing.Size(55, 14)
        Me.invisLabel.TabIndex = 3
        Me.invisLabel.Text = "invisLabel"
        '
        'MainMenu1
        '
        Me.MainMenu1.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnuContents, Me.mnuView})
        Me.MainMenu1.Location = New System.Drawing.Point(0, 0)
        Me.MainMenu1.Name = "MainMenu1"
        Me.MainMenu1.Size = New System.Drawing.Size(505, 24)
        Me.MainMenu1.TabIndex = 5
        '
        'mnuContents
        '
        Me.mnuContents.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnuContents_Copy, Me.GoToOffsetToolStripMenuItem})
        Me.mnuContents.Name = "mnuContents"
        Me.mnuContents.Size = New System.Drawing.Size(67, 20)
        Me.mnuContents.Text = "&Contents"
        '
        'mnuContents_Copy
        '
        Me.mnuContents_Copy.Name = "mnuContents_Copy"
        Me.mnuContents_Copy.Size = New System.Drawing.Size(153, 22)
        Me.mnuContents_Copy.Text = "Copy Selection"
        '
        'mnuView
        '
        Me.mnuView.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnuView_Binary, Me.mnuView_Hex, Me.mnuView_ASCII, Me.mnuView_EBCDIC, Me.mnuView_ByteValues, Me.mnuView_Sep0, Me.mnuView_RowLength, Me.mnuView_Sep1, Me.mnuView_ChooseFont, Me.mnuView_Sep2})
        Me.mnuView.Name = "mnuView"
        Me.mnuView.Size = New System.Drawing.Size(44, 20)
        Me.mnuView.Text = "&View"
        '
        'mnuView_Binary
        '
        Me.mnuView_Binary.Name = "mnuView_Binary"
        Me.mnuView_Binary.Size = New System.Drawing.Size(183, 22)
        Me.mnuView_Binary.Text = "&Binary"
        '
        'mnuView_Hex
        '
        Me.mnuView_Hex.Checked = True
        Me.mnuView_Hex.CheckState = System.Windows.Forms.CheckState.Checked
        Me.mnuView_Hex.Name = "mnuView_Hex"
        Me.mnuView_Hex.Size = New System.Drawing.Size(183, 22)
        Me.mnuView_Hex.Text = "&Hex"
        '
        'mnuView_ASCII
        '
        Me.mnuView_ASCII.Name = "mnuView_ASCII"
        Me.mnuView_ASCII.Size = New System.Drawing.Size(183, 22)
        Me.mnuView_ASCII.Text = "&ASCII"
        '
        'mnuView_EBCDIC
        '
        Me.mnuView_EBCDIC.Name = "mnuView_EBCDIC"
        Me.mnuView_EBCDIC.Size = New System.Drawing.Size(183, 22)
        Me.mnuView_EBCDIC.Text = "&EBCDIC"
        '
        'mnuView_ByteValues
        '
        Me.mnuView_ByteValues.Name = "mnuView_ByteValues"
        Me.mnuView_ByteValues.Size = New System.Drawing.Size(183, 22)
        Me.mnuView_ByteValues.Text = "Byte &Values"
        '
        'mnuView_Sep0
        '
        Me.mnuView_Sep0.Name = "mnuView_Sep0"
        Me.mnuView_Sep0.Size = New System.Drawing.Size(180, 6)
        '
        'mnuView_RowLength
        '
        Me.mnuView_RowLength.Name = "mnuView_RowLength"
        Me.mnuView_RowLength.Size = New System.Drawing.Size(183, 22)
        Me.mnuView_RowLength.Text = "Adjust Row &Length..."
        '
        'mnuView_Sep1
        '
        Me.mnuView_Sep1.Name = "mnuView_Sep1"
        Me.mnuView_Sep1.Size = New System.Drawing.Size(180, 6)
        '
        'mnuView_ChooseFont
        '
        Me.mnuView_ChooseFont.Name = "mnuView_ChooseFont"
        Me.mnuView_ChooseFont.Size = New System.Drawing.Size(183, 22)
        Me.mnuView_ChooseFont.Text = "Choose &Font..."
        '
        'mnuView_Sep2
        '
        Me.mnuView_Sep2.Name = "mnuView_Sep2"
        Me.mnuView_Sep2.Size = New System.Drawing.Size(180, 6)
        '
        'DataGridView1
        '
        Me.DataGridView1.AllowUserToAddRows = False
        Me.DataGridView1.AllowUserToDeleteRows = False
        Me.DataGridView1.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.DataGridView1.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize
        Me.DataGridView1.Location = New System.Drawing.Point(11, 37)
        Me.DataGridView1.Name = "DataGridView1"
        Me.DataGridView1.ReadOnly = True
        Me.DataGridView1.Size = New System.Drawing.Size(482, 179)
        Me.DataGridView1.TabIndex = 6
        '
        'GoToOffsetToolStripMenuItem
        '
        Me.GoToOffsetToolStripMenuItem.Name = "GoToOffsetToolStripMenuItem"
        Me.GoToOffsetToolStripMenuItem.Size = New System.Drawing.Size(243, 22)
        Me.GoToOffsetToolStripMenuItem.Text = "Go to Offset (from start of file)..."
        '
        'frmFieldData
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackColor = System.Drawing.SystemColors.Control
        Me.ClientSize = New System.Drawing.Size(505, 252)
        Me.Controls.Add(Me.DataGridView1)
        Me.Controls.Add(Me.Label2)
        Me.Controls.Add(Me.invisLabel)
        Me.Controls.Add(Me.MainMenu1)
        Me.Cursor = System.Windows.Forms.Cursors.Default
        Me.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.SizableToolWindow
        Me.KeyPreview = True
        Me.Location = New System.Drawing.Point(137, 350)
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "frmFieldData"
        Me.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.Manual
        Me.Text = "Field Data"
        Me.MainMenu1.ResumeLayout(False)
        Me.MainMenu1.PerformLayout()
        CType(Me.DataGridView1, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents DataGridView1 As DataGridView
    Friend WithEvents GoToOffsetToolStripMenuItem As ToolStripMenuItem
#End Region
End Class
