Partial Class frmMain
    Inherits System.Windows.Forms.Form

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmMain))
        Me.ToolTip1 = New System.Windows.Forms.ToolTip(Me.components)
        Me.fnText = New System.Windows.Forms.TextBox()
        Me.Frame1 = New System.Windows.Forms.Panel()
        Me.ScrollPosLabel = New System.Windows.Forms.Label()
        Me.downLabel = New System.Windows.Forms.Label()
        Me.scrollLabel = New System.Windows.Forms.Label()
        Me.upLabel = New System.Windows.Forms.Label()
        Me.HLabel2 = New System.Windows.Forms.Label()
        Me.HLabel1 = New System.Windows.Forms.Label()
        Me.HLabel3 = New System.Windows.Forms.Label()
        Me.Timer_Counting = New System.Windows.Forms.Timer(Me.components)
        Me.Label5 = New System.Windows.Forms.Label()
        Me.Label4 = New System.Windows.Forms.Label()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.MainMenu1 = New System.Windows.Forms.MenuStrip()
        Me.mnuFile = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuFile_Sep1 = New System.Windows.Forms.ToolStripSeparator()
        Me.mnuFile_Open = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuFile_Close = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuFile_SaveAs = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuRecentFiles = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuFile_Sep2 = New System.Windows.Forms.ToolStripSeparator()
        Me.mnuFile_Properties = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuFile_Sep3 = New System.Windows.Forms.ToolStripSeparator()
        Me.mnuFile_Exit = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuFile_Sep4 = New System.Windows.Forms.ToolStripSeparator()
        Me.mnuContents = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuContents_Sep1 = New System.Windows.Forms.ToolStripSeparator()
        Me.mnuContents_FirstPage = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuContents_PrevPage = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuContents_NextPage = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuContents_LastPage = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuContents_Sep2 = New System.Windows.Forms.ToolStripSeparator()
        Me.mnuContents_GoToPage = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuContents_GoToField = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuContents_GoToOffset = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripMenuItem1 = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuContents_Sep3 = New System.Windows.Forms.ToolStripSeparator()
        Me.mnuContents_Find = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuContents_Sep4 = New System.Windows.Forms.ToolStripSeparator()
        Me.mnuContents_Extract = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuContents_Sep5 = New System.Windows.Forms.ToolStripSeparator()
        Me.mnuView = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuView_Sep1 = New System.Windows.Forms.ToolStripSeparator()
        Me.mnuView_Ascii = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuView_Ebcdic = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuView_Hex = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuView_Sep2 = New System.Windows.Forms.ToolStripSeparator()
        Me.mnuView_OnTop = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuView_Sep3 = New System.Windows.Forms.ToolStripSeparator()
        Me.mnuView_FieldData = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuView_Sep4 = New System.Windows.Forms.ToolStripSeparator()
        Me.mnuHelp = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuHelp_Sep1 = New System.Windows.Forms.ToolStripSeparator()
        Me.mnuHelp_About = New System.Windows.Forms.ToolStripMenuItem()
        Me.DonateToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuHelp_Sep2 = New System.Windows.Forms.ToolStripSeparator()
        Me.TimerOLEdrop = New System.Windows.Forms.Timer(Me.components)
        Me.ContextMenuStrip1 = New System.Windows.Forms.ContextMenuStrip(Me.components)
        Me.ViewFieldDataToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.MakeNOPToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.InsertFieldBeforeToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.RenderObjectToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.ViewFontDataToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.AddResourcesToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.ChangeMediumMapToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.ExtractOCDToFileToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuExtractFontToPFMPFBToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.Label7 = New System.Windows.Forms.Label()
        Me.Label6 = New System.Windows.Forms.Label()
        Me.Label11 = New System.Windows.Forms.Label()
        Me.Label12 = New System.Windows.Forms.Label()
        Me.Label13 = New System.Windows.Forms.Label()
        Me.Label14 = New System.Windows.Forms.Label()
        Me.fiLabelDesc = New System.Windows.Forms.Label()
        Me.Label16 = New System.Windows.Forms.Label()
        Me.fiTextSize = New System.Windows.Forms.TextBox()
        Me.fiTextOffset = New System.Windows.Forms.TextBox()
        Me.fiTextType = New System.Windows.Forms.TextBox()
        Me.fiTextCode = New System.Windows.Forms.TextBox()
        Me.fiTextCode2 = New System.Windows.Forms.TextBox()
        Me.fiTextOnPage = New System.Windows.Forms.TextBox()
        Me.Label8 = New System.Windows.Forms.Label()
        Me.fiTextChained = New System.Windows.Forms.TextBox()
        Me.Label9 = New System.Windows.Forms.Label()
        Me.fiTextIndex = New System.Windows.Forms.TextBox()
        Me.btnRender = New System.Windows.Forms.Button()
        Me.Frame2 = New System.Windows.Forms.Panel()
        Me.Frame1.SuspendLayout()
        Me.MainMenu1.SuspendLayout()
        Me.ContextMenuStrip1.SuspendLayout()
        Me.Frame2.SuspendLayout()
        Me.SuspendLayout()
        '
        'fnText
        '
        Me.fnText.AcceptsReturn = True
        Me.fnText.Anchor = CType(((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.fnText.BackColor = System.Drawing.Color.FromArgb(CType(CType(0, Byte), Integer), CType(CType(13, Byte), Integer), CType(CType(51, Byte), Integer))
        Me.fnText.BorderStyle = System.Windows.Forms.BorderStyle.None
        Me.fnText.Cursor = System.Windows.Forms.Cursors.Arrow
        Me.fnText.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.fnText.ForeColor = System.Drawing.Color.Lime
        Me.fnText.Location = New System.Drawing.Point(84, 421)
        Me.fnText.MaxLength = 0
        Me.fnText.Name = "fnText"
        Me.fnText.ReadOnly = True
        Me.fnText.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.fnText.Size = New System.Drawing.Size(296, 16)
        Me.fnText.TabIndex = 27
        '
        'Frame1
        '
        Me.Frame1.AllowDrop = True
        Me.Frame1.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
                    Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.Frame1.BackColor = System.Drawing.Color.FromArgb(CType(CType(0, Byte), Integer), CType(CType(0, Byte), Integer), CType(CType(128, Byte), Integer))
        Me.Frame1.Controls.Add(Me.ScrollPosLabel)
        Me.Frame1.Controls.Add(Me.downLabel)
        Me.Frame1.Controls.Add(Me.scrollLabel)
        Me.Frame1.Controls.Add(Me.upLabel)
        Me.Frame1.Controls.Add(Me.HLabel2)
        Me.Frame1.Controls.Add(Me.HLabel1)
        Me.Frame1.Controls.Add(Me.HLabel3)
        Me.Frame1.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Frame1.ForeColor = System.Drawing.SystemColors.WindowText
        Me.Frame1.Location = New System.Drawing.Point(6, 31)
        Me.Frame1.Name = "Frame1"
        Me.Frame1.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.Frame1.Size = New System.Drawing.Size(625, 380)
        Me.Frame1.TabIndex = 6
        Me.Frame1.Text = "Frame1"
        '
        'ScrollPosLabel
        '
        Me.ScrollPosLabel.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.ScrollPosLabel.BackColor = System.Drawing.Color.Lime
        Me.ScrollPosLabel.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.ScrollPosLabel.Cursor = System.Windows.Forms.Cursors.Arrow
        Me.ScrollPosLabel.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.ScrollPosLabel.ForeColor = System.Drawing.Color.Lime
        Me.ScrollPosLabel.Location = New System.Drawing.Point(609, 114)
        Me.ScrollPosLabel.Name = "ScrollPosLabel"
        Me.ScrollPosLabel.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.ScrollPosLabel.Size = New System.Drawing.Size(14, 8)
        Me.ScrollPosLabel.TabIndex = 32
        '
        'downLabel
        '
        Me.downLabel.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.downLabel.BackColor = System.Drawing.Color.FromArgb(CType(CType(1, Byte), Integer), CType(CType(0, Byte), Integer), CType(CType(30, Byte), Integer))
        Me.downLabel.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.downLabel.Cursor = System.Windows.Forms.Cursors.Arrow
        Me.downLabel.Font = New System.Drawing.Font("Wingdings", 11.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(2, Byte))
        Me.downLabel.ForeColor = System.Drawing.Color.Lime
        Me.downLabel.Location = New System.Drawing.Point(609, 358)
        Me.downLabel.Name = "downLabel"
        Me.downLabel.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.downLabel.Size = New System.Drawing.Size(14, 19)
        Me.downLabel.TabIndex = 31
        Me.downLabel.Text = "ò"
        Me.downLabel.TextAlign = System.Drawing.ContentAlignment.BottomCenter
        '
        'scrollLabel
        '
        Me.scrollLabel.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.scrollLabel.BackColor = System.Drawing.Color.FromArgb(CType(CType(1, Byte), Integer), CType(CType(0, Byte), Integer), CType(CType(30, Byte), Integer))
        Me.scrollLabel.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.scrollLabel.Cursor = System.Windows.Forms.Cursors.Arrow
        Me.scrollLabel.Font = New System.Drawing.Font("Tahoma", 11.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.scrollLabel.ForeColor = System.Drawing.Color.Green
        Me.scrollLabel.Location = New System.Drawing.Point(609, 39)
        Me.scrollLabel.Name = "scrollLabel"
        Me.scrollLabel.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.scrollLabel.Size = New System.Drawing.Size(14, 320)
        Me.scrollLabel.TabIndex = 30
        Me.scrollLabel.TextAlign = System.Drawing.ContentAlignment.TopCenter
        '
        'upLabel
        '
        Me.upLabel.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.upLabel.BackColor = System.Drawing.Color.FromArgb(CType(CType(1, Byte), Integer), CType(CType(0, Byte), Integer), CType(CType(30, Byte), Integer))
        Me.upLabel.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.upLabel.Cursor = System.Windows.Forms.Cursors.Arrow
        Me.upLabel.Font = New System.Drawing.Font("Wingdings", 11.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(2, Byte))
        Me.upLabel.ForeColor = System.Drawing.Color.Lime
        Me.upLabel.Location = New System.Drawing.Point(609, 20)
        Me.upLabel.Name = "upLabel"
        Me.upLabel.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.upLabel.Size = New System.Drawing.Size(14, 19)
        Me.upLabel.TabIndex = 29
        Me.upLabel.Text = "ñ"
        Me.upLabel.TextAlign = System.Drawing.ContentAlignment.TopCenter
        '
        'HLabel2
        '
        Me.HLabel2.BackColor = System.Drawing.Color.FromArgb(CType(CType(1, Byte), Integer), CType(CType(0, Byte), Integer), CType(CType(30, Byte), Integer))
        Me.HLabel2.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.HLabel2.Cursor = System.Windows.Forms.Cursors.Arrow
        Me.HLabel2.Font = New System.Drawing.Font("Arial", 7.8!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.HLabel2.ForeColor = System.Drawing.Color.Lime
        Me.HLabel2.Location = New System.Drawing.Point(99, 0)
        Me.HLabel2.Name = "HLabel2"
        Me.HLabel2.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.HLabel2.Size = New System.Drawing.Size(90, 18)
        Me.HLabel2.TabIndex = 12
        Me.HLabel2.Text = " Field Size"
        '
        'HLabel1
        '
        Me.HLabel1.BackColor = System.Drawing.Color.FromArgb(CType(CType(1, Byte), Integer), CType(CType(0, Byte), Integer), CType(CType(30, Byte), Integer))
        Me.HLabel1.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.HLabel1.Cursor = System.Windows.Forms.Cursors.Arrow
        Me.HLabel1.Font = New System.Drawing.Font("Arial", 7.8!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.HLabel1.ForeColor = System.Drawing.Color.Lime
        Me.HLabel1.Location = New System.Drawing.Point(3, 0)
        Me.HLabel1.Name = "HLabel1"
        Me.HLabel1.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.HLabel1.Size = New System.Drawing.Size(90, 18)
        Me.HLabel1.TabIndex = 11
        Me.HLabel1.Text = " Field Type"
        '
        'HLabel3
        '
        Me.HLabel3.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.HLabel3.BackColor = System.Drawing.Color.FromArgb(CType(CType(1, Byte), Integer), CType(CType(0, Byte), Integer), CType(CType(30, Byte), Integer))
        Me.HLabel3.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.HLabel3.Cursor = System.Windows.Forms.Cursors.Arrow
        Me.HLabel3.Font = New System.Drawing.Font("Arial", 7.8!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.HLabel3.ForeColor = System.Drawing.Color.Lime
        Me.HLabel3.Location = New System.Drawing.Point(195, 0)
        Me.HLabel3.Name = "HLabel3"
        Me.HLabel3.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.HLabel3.Size = New System.Drawing.Size(410, 18)
        Me.HLabel3.TabIndex = 10
        Me.HLabel3.Text = " Field Data"
        '
        'Timer_Counting
        '
        Me.Timer_Counting.Enabled = True
        Me.Timer_Counting.Interval = 480
        '
        'Label5
        '
        Me.Label5.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.Label5.BackColor = System.Drawing.Color.FromArgb(CType(CType(0, Byte), Integer), CType(CType(13, Byte), Integer), CType(CType(51, Byte), Integer))
        Me.Label5.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me.Label5.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label5.ForeColor = System.Drawing.Color.Lime
        Me.Label5.Location = New System.Drawing.Point(511, 419)
        Me.Label5.Name = "Label5"
        Me.Label5.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.Label5.Size = New System.Drawing.Size(124, 19)
        Me.Label5.TabIndex = 4
        Me.Label5.Text = " Documents:"
        '
        'Label4
        '
        Me.Label4.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.Label4.BackColor = System.Drawing.Color.FromArgb(CType(CType(0, Byte), Integer), CType(CType(13, Byte), Integer), CType(CType(51, Byte), Integer))
        Me.Label4.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me.Label4.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label4.ForeColor = System.Drawing.Color.Lime
        Me.Label4.Location = New System.Drawing.Point(385, 419)
        Me.Label4.Name = "Label4"
        Me.Label4.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.Label4.Size = New System.Drawing.Size(124, 19)
        Me.Label4.TabIndex = 3
        Me.Label4.Text = " Pages:"
        '
        'Label3
        '
        Me.Label3.Anchor = CType(((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.Label3.BackColor = System.Drawing.Color.FromArgb(CType(CType(0, Byte), Integer), CType(CType(13, Byte), Integer), CType(CType(51, Byte), Integer))
        Me.Label3.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me.Label3.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label3.ForeColor = System.Drawing.Color.Lime
        Me.Label3.Location = New System.Drawing.Point(3, 419)
        Me.Label3.Name = "Label3"
        Me.Label3.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.Label3.Size = New System.Drawing.Size(380, 19)
        Me.Label3.TabIndex = 2
        Me.Label3.Text = " File Name:"
        '
        'Label2
        '
        Me.Label2.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.Label2.BackColor = System.Drawing.Color.FromArgb(CType(CType(0, Byte), Integer), CType(CType(13, Byte), Integer), CType(CType(51, Byte), Integer))
        Me.Label2.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me.Label2.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label2.ForeColor = System.Drawing.SystemColors.ControlText
        Me.Label2.Location = New System.Drawing.Point(637, 28)
        Me.Label2.Name = "Label2"
        Me.Label2.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.Label2.Size = New System.Drawing.Size(161, 389)
        Me.Label2.TabIndex = 1
        '
        'Label1
        '
        Me.Label1.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
                    Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.Label1.BackColor = System.Drawing.Color.FromArgb(CType(CType(0, Byte), Integer), CType(CType(13, Byte), Integer), CType(CType(51, Byte), Integer))
        Me.Label1.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me.Label1.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label1.ForeColor = System.Drawing.SystemColors.ControlText
        Me.Label1.Location = New System.Drawing.Point(3, 28)
        Me.Label1.Name = "Label1"
        Me.Label1.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.Label1.Size = New System.Drawing.Size(632, 389)
        Me.Label1.TabIndex = 0
        '
        'MainMenu1
        '
        Me.MainMenu1.BackColor = System.Drawing.SystemColors.MenuBar
        Me.MainMenu1.ImageScalingSize = New System.Drawing.Size(20, 20)
        Me.MainMenu1.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnuFile, Me.mnuContents, Me.mnuView, Me.mnuHelp})
        Me.MainMenu1.Location = New System.Drawing.Point(0, 0)
        Me.MainMenu1.Name = "MainMenu1"
        Me.MainMenu1.Size = New System.Drawing.Size(800, 28)
        Me.MainMenu1.TabIndex = 29
        '
        'mnuFile
        '
        Me.mnuFile.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnuFile_Sep1, Me.mnuFile_Open, Me.mnuFile_Close, Me.mnuFile_SaveAs, Me.mnuRecentFiles, Me.mnuFile_Sep2, Me.mnuFile_Properties, Me.mnuFile_Sep3, Me.mnuFile_Exit, Me.mnuFile_Sep4})
        Me.mnuFile.ForeColor = System.Drawing.SystemColors.ControlText
        Me.mnuFile.Name = "mnuFile"
        Me.mnuFile.Size = New System.Drawing.Size(44, 24)
        Me.mnuFile.Text = "&File"
        '
        'mnuFile_Sep1
        '
        Me.mnuFile_Sep1.Name = "mnuFile_Sep1"
        Me.mnuFile_Sep1.Size = New System.Drawing.Size(175, 6)
        '
        'mnuFile_Open
        '
        Me.mnuFile_Open.Image = CType(resources.GetObject("mnuFile_Open.Image"), System.Drawing.Image)
        Me.mnuFile_Open.Name = "mnuFile_Open"
        Me.mnuFile_Open.Size = New System.Drawing.Size(178, 26)
        Me.mnuFile_Open.Text = "&Open"
        '
        'mnuFile_Close
        '
        Me.mnuFile_Close.Image = CType(resources.GetObject("mnuFile_Close.Image"), System.Drawing.Image)
        Me.mnuFile_Close.Name = "mnuFile_Close"
        Me.mnuFile_Close.ShortcutKeys = CType((System.Windows.Forms.Keys.Control Or System.Windows.Forms.Keys.W), System.Windows.Forms.Keys)
        Me.mnuFile_Close.Size = New System.Drawing.Size(178, 26)
        Me.mnuFile_Close.Text = "&Close"
        '
        'mnuFile_SaveAs
        '
        Me.mnuFile_SaveAs.Name = "mnuFile_SaveAs"
        Me.mnuFile_SaveAs.Size = New System.Drawing.Size(178, 26)
        Me.mnuFile_SaveAs.Text = "Save &As..."
        '
        'mnuRecentFiles
        '
        Me.mnuRecentFiles.Name = "mnuRecentFiles"
        Me.mnuRecentFiles.Size = New System.Drawing.Size(178, 26)
        Me.mnuRecentFiles.Text = "Open R&ecent"
        '
        'mnuFile_Sep2
        '
        Me.mnuFile_Sep2.Name = "mnuFile_Sep2"
        Me.mnuFile_Sep2.Size = New System.Drawing.Size(175, 6)
        Me.mnuFile_Sep2.Visible = False
        '
        'mnuFile_Properties
        '
        Me.mnuFile_Properties.Name = "mnuFile_Properties"
        Me.mnuFile_Properties.Size = New System.Drawing.Size(178, 26)
        Me.mnuFile_Properties.Text = "File P&roperties"
        '
        'mnuFile_Sep3
        '
        Me.mnuFile_Sep3.Name = "mnuFile_Sep3"
        Me.mnuFile_Sep3.Size = New System.Drawing.Size(175, 6)
        '
        'mnuFile_Exit
        '
        Me.mnuFile_Exit.Image = CType(resources.GetObject("mnuFile_Exit.Image"), System.Drawing.Image)
        Me.mnuFile_Exit.Name = "mnuFile_Exit"
        Me.mnuFile_Exit.ShortcutKeys = CType((System.Windows.Forms.Keys.Control Or System.Windows.Forms.Keys.Q), System.Windows.Forms.Keys)
        Me.mnuFile_Exit.Size = New System.Drawing.Size(178, 26)
        Me.mnuFile_Exit.Text = "E&xit"
        '
        'mnuFile_Sep4
        '
        Me.mnuFile_Sep4.Name = "mnuFile_Sep4"
        Me.mnuFile_Sep4.Size = New System.Drawing.Size(175, 6)
        '
        'mnuContents
        '
        Me.mnuContents.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnuContents_Sep1, Me.mnuContents_FirstPage, Me.mnuContents_PrevPage, Me.mnuContents_NextPage, Me.mnuContents_LastPage, Me.mnuContents_Sep2, Me.mnuContents_GoToPage, Me.mnuContents_GoToField, Me.mnuContents_GoToOffset, Me.ToolStripMenuItem1, Me.mnuContents_Sep3, Me.mnuContents_Find, Me.mnuContents_Sep4, Me.mnuContents_Extract, Me.mnuContents_Sep5})
        Me.mnuContents.ForeColor = System.Drawing.SystemColors.ControlText
        Me.mnuContents.Name = "mnuContents"
        Me.mnuContents.Size = New System.Drawing.Size(79, 24)
        Me.mnuContents.Text = "&Contents"
        '
        'mnuContents_Sep1
        '
        Me.mnuContents_Sep1.Name = "mnuContents_Sep1"
        Me.mnuContents_Sep1.Size = New System.Drawing.Size(216, 6)
        '
        'mnuContents_FirstPage
        '
        Me.mnuContents_FirstPage.Image = CType(resources.GetObject("mnuContents_FirstPage.Image"), System.Drawing.Image)
        Me.mnuContents_FirstPage.Name = "mnuContents_FirstPage"
        Me.mnuContents_FirstPage.Size = New System.Drawing.Size(219, 26)
        Me.mnuContents_FirstPage.Text = "Fi&rst Page"
        '
        'mnuContents_PrevPage
        '
        Me.mnuContents_PrevPage.Image = CType(resources.GetObject("mnuContents_PrevPage.Image"), System.Drawing.Image)
        Me.mnuContents_PrevPage.Name = "mnuContents_PrevPage"
        Me.mnuContents_PrevPage.Size = New System.Drawing.Size(219, 26)
        Me.mnuContents_PrevPage.Text = "Pre&vious Page"
        '
        'mnuContents_NextPage
        '
        Me.mnuContents_NextPage.Image = CType(resources.GetObject("mnuContents_NextPage.Image"), System.Drawing.Image)
        Me.mnuContents_NextPage.Name = "mnuContents_NextPage"
        Me.mnuContents_NextPage.Size = New System.Drawing.Size(219, 26)
        Me.mnuContents_NextPage.Text = "&Next Page"
        '
        'mnuContents_LastPage
        '
        Me.mnuContents_LastPage.Image = CType(resources.GetObject("mnuContents_LastPage.Image"), System.Drawing.Image)
        Me.mnuContents_LastPage.Name = "mnuContents_LastPage"
        Me.mnuContents_LastPage.Size = New System.Drawing.Size(219, 26)
        Me.mnuContents_LastPage.Text = "&Last Page"
        '
        'mnuContents_Sep2
        '
        Me.mnuContents_Sep2.Name = "mnuContents_Sep2"
        Me.mnuContents_Sep2.Size = New System.Drawing.Size(216, 6)
        '
        'mnuContents_GoToPage
        '
        Me.mnuContents_GoToPage.Image = CType(resources.GetObject("mnuContents_GoToPage.Image"), System.Drawing.Image)
        Me.mnuContents_GoToPage.Name = "mnuContents_GoToPage"
        Me.mnuContents_GoToPage.ShortcutKeys = CType((System.Windows.Forms.Keys.Control Or System.Windows.Forms.Keys.N), System.Windows.Forms.Keys)
        Me.mnuContents_GoToPage.Size = New System.Drawing.Size(219, 26)
        Me.mnuContents_GoToPage.Text = "Go to &Page..."
        '
        'mnuContents_GoToField
        '
        Me.mnuContents_GoToField.Image = CType(resources.GetObject("mnuContents_GoToField.Image"), System.Drawing.Image)
        Me.mnuContents_GoToField.Name = "mnuContents_GoToField"
        Me.mnuContents_GoToField.Size = New System.Drawing.Size(219, 26)
        Me.mnuContents_GoToField.Text = "Go to Fiel&d..."
        '
        'mnuContents_GoToOffset
        '
        Me.mnuContents_GoToOffset.Image = CType(resources.GetObject("mnuContents_GoToOffset.Image"), System.Drawing.Image)
        Me.mnuContents_GoToOffset.Name = "mnuContents_GoToOffset"
        Me.mnuContents_GoToOffset.Size = New System.Drawing.Size(219, 26)
        Me.mnuContents_GoToOffset.Text = "Go to &Offset..."
        '
        'ToolStripMenuItem1
        '
        Me.ToolStripMenuItem1.Image = CType(resources.GetObject("ToolStripMenuItem1.Image"), System.Drawing.Image)
        Me.ToolStripMenuItem1.Name = "ToolStripMenuItem1"
        Me.ToolStripMenuItem1.Size = New System.Drawing.Size(219, 26)
        Me.ToolStripMenuItem1.Text = "Go to R&esource..."
        '
        'mnuContents_Sep3
        '
        Me.mnuContents_Sep3.Name = "mnuContents_Sep3"
        Me.mnuContents_Sep3.Size = New System.Drawing.Size(216, 6)
        '
        'mnuContents_Find
        '
        Me.mnuContents_Find.Image = CType(resources.GetObject("mnuContents_Find.Image"), System.Drawing.Image)
        Me.mnuContents_Find.Name = "mnuContents_Find"
        Me.mnuContents_Find.Size = New System.Drawing.Size(219, 26)
        Me.mnuContents_Find.Text = "&Find..."
        '
        'mnuContents_Sep4
        '
        Me.mnuContents_Sep4.Name = "mnuContents_Sep4"
        Me.mnuContents_Sep4.Size = New System.Drawing.Size(216, 6)
        '
        'mnuContents_Extract
        '
        Me.mnuContents_Extract.Image = CType(resources.GetObject("mnuContents_Extract.Image"), System.Drawing.Image)
        Me.mnuContents_Extract.Name = "mnuContents_Extract"
        Me.mnuContents_Extract.Size = New System.Drawing.Size(219, 26)
        Me.mnuContents_Extract.Text = "E&xtract Resources..."
        '
        'mnuContents_Sep5
        '
        Me.mnuContents_Sep5.Name = "mnuContents_Sep5"
        Me.mnuContents_Sep5.Size = New System.Drawing.Size(216, 6)
        '
        'mnuView
        '
        Me.mnuView.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnuView_Sep1, Me.mnuView_Ascii, Me.mnuView_Ebcdic, Me.mnuView_Hex, Me.mnuView_Sep2, Me.mnuView_OnTop, Me.mnuView_Sep3, Me.mnuView_FieldData, Me.mnuView_Sep4})
        Me.mnuView.ForeColor = System.Drawing.SystemColors.ControlText
        Me.mnuView.Name = "mnuView"
        Me.mnuView.Size = New System.Drawing.Size(53, 24)
        Me.mnuView.Text = "&View"
        '
        'mnuView_Sep1
        '
        Me.mnuView_Sep1.Name = "mnuView_Sep1"
        Me.mnuView_Sep1.Size = New System.Drawing.Size(297, 6)
        '
        'mnuView_Ascii
        '
        Me.mnuView_Ascii.Name = "mnuView_Ascii"
        Me.mnuView_Ascii.ShortcutKeys = CType((System.Windows.Forms.Keys.Control Or System.Windows.Forms.Keys.A), System.Windows.Forms.Keys)
        Me.mnuView_Ascii.Size = New System.Drawing.Size(300, 26)
        Me.mnuView_Ascii.Text = "Data is &ASCII"
        '
        'mnuView_Ebcdic
        '
        Me.mnuView_Ebcdic.Checked = True
        Me.mnuView_Ebcdic.CheckState = System.Windows.Forms.CheckState.Checked
        Me.mnuView_Ebcdic.Name = "mnuView_Ebcdic"
        Me.mnuView_Ebcdic.ShortcutKeys = CType((System.Windows.Forms.Keys.Control Or System.Windows.Forms.Keys.E), System.Windows.Forms.Keys)
        Me.mnuView_Ebcdic.Size = New System.Drawing.Size(300, 26)
        Me.mnuView_Ebcdic.Text = "Data is &EBCDIC"
        '
        'mnuView_Hex
        '
        Me.mnuView_Hex.Name = "mnuView_Hex"
        Me.mnuView_Hex.ShortcutKeys = CType((System.Windows.Forms.Keys.Control Or System.Windows.Forms.Keys.H), System.Windows.Forms.Keys)
        Me.mnuView_Hex.Size = New System.Drawing.Size(300, 26)
        Me.mnuView_Hex.Text = "&HEX"
        '
        'mnuView_Sep2
        '
        Me.mnuView_Sep2.Name = "mnuView_Sep2"
        Me.mnuView_Sep2.Size = New System.Drawing.Size(297, 6)
        '
        'mnuView_OnTop
        '
        Me.mnuView_OnTop.Image = CType(resources.GetObject("mnuView_OnTop.Image"), System.Drawing.Image)
        Me.mnuView_OnTop.Name = "mnuView_OnTop"
        Me.mnuView_OnTop.ShortcutKeys = CType((System.Windows.Forms.Keys.Control Or System.Windows.Forms.Keys.J), System.Windows.Forms.Keys)
        Me.mnuView_OnTop.Size = New System.Drawing.Size(300, 26)
        Me.mnuView_OnTop.Text = "Keep this window &On Top"
        '
        'mnuView_Sep3
        '
        Me.mnuView_Sep3.Name = "mnuView_Sep3"
        Me.mnuView_Sep3.Size = New System.Drawing.Size(297, 6)
        '
        'mnuView_FieldData
        '
        Me.mnuView_FieldData.Image = CType(resources.GetObject("mnuView_FieldData.Image"), System.Drawing.Image)
        Me.mnuView_FieldData.Name = "mnuView_FieldData"
        Me.mnuView_FieldData.Size = New System.Drawing.Size(300, 26)
        Me.mnuView_FieldData.Text = "Field Data..."
        '
        'mnuView_Sep4
        '
        Me.mnuView_Sep4.Name = "mnuView_Sep4"
        Me.mnuView_Sep4.Size = New System.Drawing.Size(297, 6)
        '
        'mnuHelp
        '
        Me.mnuHelp.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnuHelp_Sep1, Me.mnuHelp_About, Me.DonateToolStripMenuItem, Me.mnuHelp_Sep2})
        Me.mnuHelp.ForeColor = System.Drawing.SystemColors.ControlText
        Me.mnuHelp.Name = "mnuHelp"
        Me.mnuHelp.Size = New System.Drawing.Size(53, 24)
        Me.mnuHelp.Text = "&Help"
        '
        'mnuHelp_Sep1
        '
        Me.mnuHelp_Sep1.Name = "mnuHelp_Sep1"
        Me.mnuHelp_Sep1.Size = New System.Drawing.Size(134, 6)
        '
        'mnuHelp_About
        '
        Me.mnuHelp_About.Image = CType(resources.GetObject("mnuHelp_About.Image"), System.Drawing.Image)
        Me.mnuHelp_About.Name = "mnuHelp_About"
        Me.mnuHelp_About.Size = New System.Drawing.Size(137, 26)
        Me.mnuHelp_About.Text = "&About"
        '
        'DonateToolStripMenuItem
        '
        Me.DonateToolStripMenuItem.Image = CType(resources.GetObject("DonateToolStripMenuItem.Image"), System.Drawing.Image)
        Me.DonateToolStripMenuItem.Name = "DonateToolStripMenuItem"
        Me.DonateToolStripMenuItem.Size = New System.Drawing.Size(137, 26)
        Me.DonateToolStripMenuItem.Text = "Donate!"
        Me.DonateToolStripMenuItem.Visible = False
        '
        'mnuHelp_Sep2
        '
        Me.mnuHelp_Sep2.Name = "mnuHelp_Sep2"
        Me.mnuHelp_Sep2.Size = New System.Drawing.Size(134, 6)
        '
        'TimerOLEdrop
        '
        Me.TimerOLEdrop.Enabled = True
        Me.TimerOLEdrop.Interval = 700
        '
        'ContextMenuStrip1
        '
        Me.ContextMenuStrip1.ImageScalingSize = New System.Drawing.Size(20, 20)
        Me.ContextMenuStrip1.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.ViewFieldDataToolStripMenuItem, Me.MakeNOPToolStripMenuItem, Me.InsertFieldBeforeToolStripMenuItem, Me.RenderObjectToolStripMenuItem, Me.ViewFontDataToolStripMenuItem, Me.AddResourcesToolStripMenuItem, Me.ChangeMediumMapToolStripMenuItem, Me.ExtractOCDToFileToolStripMenuItem, Me.mnuExtractFontToPFMPFBToolStripMenuItem})
        Me.ContextMenuStrip1.Name = "ContextMenuStrip1"
        Me.ContextMenuStrip1.Size = New System.Drawing.Size(269, 238)
        '
        'ViewFieldDataToolStripMenuItem
        '
        Me.ViewFieldDataToolStripMenuItem.Image = CType(resources.GetObject("ViewFieldDataToolStripMenuItem.Image"), System.Drawing.Image)
        Me.ViewFieldDataToolStripMenuItem.Name = "ViewFieldDataToolStripMenuItem"
        Me.ViewFieldDataToolStripMenuItem.Size = New System.Drawing.Size(268, 26)
        Me.ViewFieldDataToolStripMenuItem.Text = "&View Field Data"
        '
        'MakeNOPToolStripMenuItem
        '
        Me.MakeNOPToolStripMenuItem.Image = CType(resources.GetObject("MakeNOPToolStripMenuItem.Image"), System.Drawing.Image)
        Me.MakeNOPToolStripMenuItem.Name = "MakeNOPToolStripMenuItem"
        Me.MakeNOPToolStripMenuItem.Size = New System.Drawing.Size(268, 26)
        Me.MakeNOPToolStripMenuItem.Text = "Make N&OP"
        '
        'InsertFieldBeforeToolStripMenuItem
        '
        Me.InsertFieldBeforeToolStripMenuItem.Image = CType(resources.GetObject("InsertFieldBeforeToolStripMenuItem.Image"), System.Drawing.Image)
        Me.InsertFieldBeforeToolStripMenuItem.Name = "InsertFieldBeforeToolStripMenuItem"
        Me.InsertFieldBeforeToolStripMenuItem.Size = New System.Drawing.Size(268, 26)
        Me.InsertFieldBeforeToolStripMenuItem.Text = "&Insert Field Before"
        '
        'RenderObjectToolStripMenuItem
        '
        Me.RenderObjectToolStripMenuItem.Image = CType(resources.GetObject("RenderObjectToolStripMenuItem.Image"), System.Drawing.Image)
        Me.RenderObjectToolStripMenuItem.Name = "RenderObjectToolStripMenuItem"
        Me.RenderObjectToolStripMenuItem.Size = New System.Drawing.Size(268, 26)
        Me.RenderObjectToolStripMenuItem.Text = "&Render Object"
        '
        'ViewFontDataToolStripMenuItem
        '
        Me.ViewFontDataToolStripMenuItem.Image = CType(resources.GetObject("ViewFontDataToolStripMenuItem.Image"), System.Drawing.Image)
        Me.ViewFontDataToolStripMenuItem.Name = "ViewFontDataToolStripMenuItem"
        Me.ViewFontDataToolStripMenuItem.Size = New System.Drawing.Size(268, 26)
        Me.ViewFontDataToolStripMenuItem.Text = "View &Font Data"
        '
        'AddResourcesToolStripMenuItem
        '
        Me.AddResourcesToolStripMenuItem.Image = CType(resources.GetObject("AddResourcesToolStripMenuItem.Image"), System.Drawing.Image)
        Me.AddResourcesToolStripMenuItem.Name = "AddResourcesToolStripMenuItem"
        Me.AddResourcesToolStripMenuItem.Size = New System.Drawing.Size(268, 26)
        Me.AddResourcesToolStripMenuItem.Text = "&Add Resources"
        '
        'ChangeMediumMapToolStripMenuItem
        '
        Me.ChangeMediumMapToolStripMenuItem.Image = CType(resources.GetObject("ChangeMediumMapToolStripMenuItem.Image"), System.Drawing.Image)
        Me.ChangeMediumMapToolStripMenuItem.Name = "ChangeMediumMapToolStripMenuItem"
        Me.ChangeMediumMapToolStripMenuItem.Size = New System.Drawing.Size(268, 26)
        Me.ChangeMediumMapToolStripMenuItem.Text = "&Change MediumMap"
        '
        'ExtractOCDToFileToolStripMenuItem
        '
        Me.ExtractOCDToFileToolStripMenuItem.Image = CType(resources.GetObject("ExtractOCDToFileToolStripMenuItem.Image"), System.Drawing.Image)
        Me.ExtractOCDToFileToolStripMenuItem.Name = "ExtractOCDToFileToolStripMenuItem"
        Me.ExtractOCDToFileToolStripMenuItem.Size = New System.Drawing.Size(268, 26)
        Me.ExtractOCDToFileToolStripMenuItem.Text = "Extract OC&D to file"
        '
        'mnuExtractFontToPFMPFBToolStripMenuItem
        '
        Me.mnuExtractFontToPFMPFBToolStripMenuItem.Image = CType(resources.GetObject("mnuExtractFontToPFMPFBToolStripMenuItem.Image"), System.Drawing.Image)
        Me.mnuExtractFontToPFMPFBToolStripMenuItem.Name = "mnuExtractFontToPFMPFBToolStripMenuItem"
        Me.mnuExtractFontToPFMPFBToolStripMenuItem.Size = New System.Drawing.Size(268, 26)
        Me.mnuExtractFontToPFMPFBToolStripMenuItem.Text = "Extract fo&nt to PFB/PFM/PFA"
        Me.mnuExtractFontToPFMPFBToolStripMenuItem.Visible = False
        '
        'Label7
        '
        Me.Label7.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.Label7.BackColor = System.Drawing.Color.FromArgb(CType(CType(0, Byte), Integer), CType(CType(13, Byte), Integer), CType(CType(51, Byte), Integer))
        Me.Label7.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me.Label7.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label7.ForeColor = System.Drawing.Color.Lime
        Me.Label7.Location = New System.Drawing.Point(637, 419)
        Me.Label7.Name = "Label7"
        Me.Label7.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.Label7.Size = New System.Drawing.Size(161, 19)
        Me.Label7.TabIndex = 5
        Me.Label7.Text = " Fields:"
        '
        'Label6
        '
        Me.Label6.BackColor = System.Drawing.Color.FromArgb(CType(CType(1, Byte), Integer), CType(CType(0, Byte), Integer), CType(CType(30, Byte), Integer))
        Me.Label6.Font = New System.Drawing.Font("Arial", 7.8!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label6.ForeColor = System.Drawing.Color.Lime
        Me.Label6.Location = New System.Drawing.Point(3, 0)
        Me.Label6.Name = "Label6"
        Me.Label6.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.Label6.Size = New System.Drawing.Size(149, 16)
        Me.Label6.TabIndex = 14
        Me.Label6.Text = "Field Information"
        Me.Label6.TextAlign = System.Drawing.ContentAlignment.TopCenter
        '
        'Label11
        '
        Me.Label11.BackColor = System.Drawing.Color.FromArgb(CType(CType(0, Byte), Integer), CType(CType(13, Byte), Integer), CType(CType(51, Byte), Integer))
        Me.Label11.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label11.ForeColor = System.Drawing.Color.Lime
        Me.Label11.Location = New System.Drawing.Point(3, 21)
        Me.Label11.Name = "Label11"
        Me.Label11.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.Label11.Size = New System.Drawing.Size(51, 19)
        Me.Label11.TabIndex = 15
        Me.Label11.Text = "Size:"
        '
        'Label12
        '
        Me.Label12.BackColor = System.Drawing.Color.FromArgb(CType(CType(0, Byte), Integer), CType(CType(13, Byte), Integer), CType(CType(51, Byte), Integer))
        Me.Label12.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label12.ForeColor = System.Drawing.Color.Lime
        Me.Label12.Location = New System.Drawing.Point(2, 43)
        Me.Label12.Name = "Label12"
        Me.Label12.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.Label12.Size = New System.Drawing.Size(51, 19)
        Me.Label12.TabIndex = 16
        Me.Label12.Text = "Offset:"
        '
        'Label13
        '
        Me.Label13.BackColor = System.Drawing.Color.FromArgb(CType(CType(0, Byte), Integer), CType(CType(13, Byte), Integer), CType(CType(51, Byte), Integer))
        Me.Label13.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label13.ForeColor = System.Drawing.Color.Lime
        Me.Label13.Location = New System.Drawing.Point(3, 87)
        Me.Label13.Name = "Label13"
        Me.Label13.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.Label13.Size = New System.Drawing.Size(51, 19)
        Me.Label13.TabIndex = 17
        Me.Label13.Text = "Type:"
        '
        'Label14
        '
        Me.Label14.BackColor = System.Drawing.Color.FromArgb(CType(CType(0, Byte), Integer), CType(CType(13, Byte), Integer), CType(CType(51, Byte), Integer))
        Me.Label14.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label14.ForeColor = System.Drawing.Color.Lime
        Me.Label14.Location = New System.Drawing.Point(3, 109)
        Me.Label14.Name = "Label14"
        Me.Label14.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.Label14.Size = New System.Drawing.Size(51, 19)
        Me.Label14.TabIndex = 18
        Me.Label14.Text = "Code:"
        '
        'fiLabelDesc
        '
        Me.fiLabelDesc.BackColor = System.Drawing.Color.FromArgb(CType(CType(1, Byte), Integer), CType(CType(0, Byte), Integer), CType(CType(30, Byte), Integer))
        Me.fiLabelDesc.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.fiLabelDesc.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.fiLabelDesc.ForeColor = System.Drawing.Color.Lime
        Me.fiLabelDesc.Location = New System.Drawing.Point(3, 286)
        Me.fiLabelDesc.Name = "fiLabelDesc"
        Me.fiLabelDesc.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.fiLabelDesc.Size = New System.Drawing.Size(148, 52)
        Me.fiLabelDesc.TabIndex = 19
        '
        'Label16
        '
        Me.Label16.BackColor = System.Drawing.Color.FromArgb(CType(CType(0, Byte), Integer), CType(CType(13, Byte), Integer), CType(CType(51, Byte), Integer))
        Me.Label16.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label16.ForeColor = System.Drawing.Color.Lime
        Me.Label16.Location = New System.Drawing.Point(4, 253)
        Me.Label16.Name = "Label16"
        Me.Label16.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.Label16.Size = New System.Drawing.Size(68, 19)
        Me.Label16.TabIndex = 26
        Me.Label16.Text = "On Page:"
        '
        'fiTextSize
        '
        Me.fiTextSize.AcceptsReturn = True
        Me.fiTextSize.BackColor = System.Drawing.Color.FromArgb(CType(CType(0, Byte), Integer), CType(CType(13, Byte), Integer), CType(CType(51, Byte), Integer))
        Me.fiTextSize.BorderStyle = System.Windows.Forms.BorderStyle.None
        Me.fiTextSize.Cursor = System.Windows.Forms.Cursors.Arrow
        Me.fiTextSize.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.fiTextSize.ForeColor = System.Drawing.Color.Lime
        Me.fiTextSize.Location = New System.Drawing.Point(60, 21)
        Me.fiTextSize.MaxLength = 0
        Me.fiTextSize.Name = "fiTextSize"
        Me.fiTextSize.ReadOnly = True
        Me.fiTextSize.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.fiTextSize.Size = New System.Drawing.Size(92, 16)
        Me.fiTextSize.TabIndex = 20
        Me.fiTextSize.TextAlign = System.Windows.Forms.HorizontalAlignment.Right
        '
        'fiTextOffset
        '
        Me.fiTextOffset.AcceptsReturn = True
        Me.fiTextOffset.BackColor = System.Drawing.Color.FromArgb(CType(CType(0, Byte), Integer), CType(CType(13, Byte), Integer), CType(CType(51, Byte), Integer))
        Me.fiTextOffset.BorderStyle = System.Windows.Forms.BorderStyle.None
        Me.fiTextOffset.Cursor = System.Windows.Forms.Cursors.Arrow
        Me.fiTextOffset.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.fiTextOffset.ForeColor = System.Drawing.Color.Lime
        Me.fiTextOffset.Location = New System.Drawing.Point(59, 43)
        Me.fiTextOffset.MaxLength = 0
        Me.fiTextOffset.Name = "fiTextOffset"
        Me.fiTextOffset.ReadOnly = True
        Me.fiTextOffset.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.fiTextOffset.Size = New System.Drawing.Size(92, 16)
        Me.fiTextOffset.TabIndex = 21
        Me.fiTextOffset.TextAlign = System.Windows.Forms.HorizontalAlignment.Right
        '
        'fiTextType
        '
        Me.fiTextType.AcceptsReturn = True
        Me.fiTextType.BackColor = System.Drawing.Color.FromArgb(CType(CType(0, Byte), Integer), CType(CType(13, Byte), Integer), CType(CType(51, Byte), Integer))
        Me.fiTextType.BorderStyle = System.Windows.Forms.BorderStyle.None
        Me.fiTextType.Cursor = System.Windows.Forms.Cursors.Arrow
        Me.fiTextType.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.fiTextType.ForeColor = System.Drawing.Color.Lime
        Me.fiTextType.Location = New System.Drawing.Point(60, 87)
        Me.fiTextType.MaxLength = 0
        Me.fiTextType.Name = "fiTextType"
        Me.fiTextType.ReadOnly = True
        Me.fiTextType.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.fiTextType.Size = New System.Drawing.Size(92, 16)
        Me.fiTextType.TabIndex = 22
        Me.fiTextType.TextAlign = System.Windows.Forms.HorizontalAlignment.Right
        '
        'fiTextCode
        '
        Me.fiTextCode.AcceptsReturn = True
        Me.fiTextCode.BackColor = System.Drawing.Color.FromArgb(CType(CType(0, Byte), Integer), CType(CType(13, Byte), Integer), CType(CType(51, Byte), Integer))
        Me.fiTextCode.BorderStyle = System.Windows.Forms.BorderStyle.None
        Me.fiTextCode.Cursor = System.Windows.Forms.Cursors.Arrow
        Me.fiTextCode.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.fiTextCode.ForeColor = System.Drawing.Color.Lime
        Me.fiTextCode.Location = New System.Drawing.Point(60, 109)
        Me.fiTextCode.MaxLength = 0
        Me.fiTextCode.Name = "fiTextCode"
        Me.fiTextCode.ReadOnly = True
        Me.fiTextCode.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.fiTextCode.Size = New System.Drawing.Size(92, 16)
        Me.fiTextCode.TabIndex = 23
        Me.fiTextCode.TextAlign = System.Windows.Forms.HorizontalAlignment.Right
        '
        'fiTextCode2
        '
        Me.fiTextCode2.AcceptsReturn = True
        Me.fiTextCode2.BackColor = System.Drawing.Color.FromArgb(CType(CType(0, Byte), Integer), CType(CType(13, Byte), Integer), CType(CType(51, Byte), Integer))
        Me.fiTextCode2.BorderStyle = System.Windows.Forms.BorderStyle.None
        Me.fiTextCode2.Cursor = System.Windows.Forms.Cursors.Arrow
        Me.fiTextCode2.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.fiTextCode2.ForeColor = System.Drawing.Color.Lime
        Me.fiTextCode2.Location = New System.Drawing.Point(60, 130)
        Me.fiTextCode2.MaxLength = 0
        Me.fiTextCode2.Name = "fiTextCode2"
        Me.fiTextCode2.ReadOnly = True
        Me.fiTextCode2.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.fiTextCode2.Size = New System.Drawing.Size(92, 16)
        Me.fiTextCode2.TabIndex = 24
        Me.fiTextCode2.TextAlign = System.Windows.Forms.HorizontalAlignment.Right
        '
        'fiTextOnPage
        '
        Me.fiTextOnPage.AcceptsReturn = True
        Me.fiTextOnPage.BackColor = System.Drawing.Color.FromArgb(CType(CType(0, Byte), Integer), CType(CType(13, Byte), Integer), CType(CType(51, Byte), Integer))
        Me.fiTextOnPage.BorderStyle = System.Windows.Forms.BorderStyle.None
        Me.fiTextOnPage.Cursor = System.Windows.Forms.Cursors.Arrow
        Me.fiTextOnPage.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.fiTextOnPage.ForeColor = System.Drawing.Color.Lime
        Me.fiTextOnPage.Location = New System.Drawing.Point(78, 253)
        Me.fiTextOnPage.MaxLength = 0
        Me.fiTextOnPage.Name = "fiTextOnPage"
        Me.fiTextOnPage.ReadOnly = True
        Me.fiTextOnPage.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.fiTextOnPage.Size = New System.Drawing.Size(74, 16)
        Me.fiTextOnPage.TabIndex = 25
        Me.fiTextOnPage.TextAlign = System.Windows.Forms.HorizontalAlignment.Right
        '
        'Label8
        '
        Me.Label8.BackColor = System.Drawing.Color.FromArgb(CType(CType(0, Byte), Integer), CType(CType(13, Byte), Integer), CType(CType(51, Byte), Integer))
        Me.Label8.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label8.ForeColor = System.Drawing.Color.Lime
        Me.Label8.Location = New System.Drawing.Point(3, 152)
        Me.Label8.Name = "Label8"
        Me.Label8.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.Label8.Size = New System.Drawing.Size(69, 19)
        Me.Label8.TabIndex = 27
        Me.Label8.Text = "Chained:"
        '
        'fiTextChained
        '
        Me.fiTextChained.AcceptsReturn = True
        Me.fiTextChained.BackColor = System.Drawing.Color.FromArgb(CType(CType(0, Byte), Integer), CType(CType(13, Byte), Integer), CType(CType(51, Byte), Integer))
        Me.fiTextChained.BorderStyle = System.Windows.Forms.BorderStyle.None
        Me.fiTextChained.Cursor = System.Windows.Forms.Cursors.Arrow
        Me.fiTextChained.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.fiTextChained.ForeColor = System.Drawing.Color.Lime
        Me.fiTextChained.Location = New System.Drawing.Point(64, 152)
        Me.fiTextChained.MaxLength = 0
        Me.fiTextChained.Name = "fiTextChained"
        Me.fiTextChained.ReadOnly = True
        Me.fiTextChained.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.fiTextChained.Size = New System.Drawing.Size(87, 16)
        Me.fiTextChained.TabIndex = 28
        Me.fiTextChained.TextAlign = System.Windows.Forms.HorizontalAlignment.Right
        '
        'Label9
        '
        Me.Label9.BackColor = System.Drawing.Color.FromArgb(CType(CType(0, Byte), Integer), CType(CType(13, Byte), Integer), CType(CType(51, Byte), Integer))
        Me.Label9.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label9.ForeColor = System.Drawing.Color.Lime
        Me.Label9.Location = New System.Drawing.Point(3, 65)
        Me.Label9.Name = "Label9"
        Me.Label9.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.Label9.Size = New System.Drawing.Size(51, 19)
        Me.Label9.TabIndex = 29
        Me.Label9.Text = "Index:"
        '
        'fiTextIndex
        '
        Me.fiTextIndex.AcceptsReturn = True
        Me.fiTextIndex.BackColor = System.Drawing.Color.FromArgb(CType(CType(0, Byte), Integer), CType(CType(13, Byte), Integer), CType(CType(51, Byte), Integer))
        Me.fiTextIndex.BorderStyle = System.Windows.Forms.BorderStyle.None
        Me.fiTextIndex.Cursor = System.Windows.Forms.Cursors.Arrow
        Me.fiTextIndex.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.fiTextIndex.ForeColor = System.Drawing.Color.Lime
        Me.fiTextIndex.Location = New System.Drawing.Point(60, 65)
        Me.fiTextIndex.MaxLength = 0
        Me.fiTextIndex.Name = "fiTextIndex"
        Me.fiTextIndex.ReadOnly = True
        Me.fiTextIndex.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.fiTextIndex.Size = New System.Drawing.Size(92, 16)
        Me.fiTextIndex.TabIndex = 30
        Me.fiTextIndex.TextAlign = System.Windows.Forms.HorizontalAlignment.Right
        '
        'btnRender
        '
        Me.btnRender.Font = New System.Drawing.Font("Arial", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.btnRender.Image = CType(resources.GetObject("btnRender.Image"), System.Drawing.Image)
        Me.btnRender.ImageAlign = System.Drawing.ContentAlignment.BottomLeft
        Me.btnRender.Location = New System.Drawing.Point(3, 193)
        Me.btnRender.Name = "btnRender"
        Me.btnRender.Size = New System.Drawing.Size(148, 44)
        Me.btnRender.TabIndex = 31
        Me.btnRender.Text = "Render Object"
        Me.btnRender.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        Me.btnRender.UseVisualStyleBackColor = True
        Me.btnRender.Visible = False
        '
        'Frame2
        '
        Me.Frame2.AllowDrop = True
        Me.Frame2.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.Frame2.BackColor = System.Drawing.Color.FromArgb(CType(CType(0, Byte), Integer), CType(CType(0, Byte), Integer), CType(CType(128, Byte), Integer))
        Me.Frame2.Controls.Add(Me.btnRender)
        Me.Frame2.Controls.Add(Me.fiTextIndex)
        Me.Frame2.Controls.Add(Me.Label9)
        Me.Frame2.Controls.Add(Me.fiTextChained)
        Me.Frame2.Controls.Add(Me.Label8)
        Me.Frame2.Controls.Add(Me.fiTextOnPage)
        Me.Frame2.Controls.Add(Me.fiTextCode2)
        Me.Frame2.Controls.Add(Me.fiTextCode)
        Me.Frame2.Controls.Add(Me.fiTextType)
        Me.Frame2.Controls.Add(Me.fiTextOffset)
        Me.Frame2.Controls.Add(Me.fiTextSize)
        Me.Frame2.Controls.Add(Me.Label16)
        Me.Frame2.Controls.Add(Me.fiLabelDesc)
        Me.Frame2.Controls.Add(Me.Label14)
        Me.Frame2.Controls.Add(Me.Label13)
        Me.Frame2.Controls.Add(Me.Label12)
        Me.Frame2.Controls.Add(Me.Label11)
        Me.Frame2.Controls.Add(Me.Label6)
        Me.Frame2.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Frame2.ForeColor = System.Drawing.SystemColors.WindowText
        Me.Frame2.Location = New System.Drawing.Point(640, 31)
        Me.Frame2.Name = "Frame2"
        Me.Frame2.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.Frame2.Size = New System.Drawing.Size(155, 383)
        Me.Frame2.TabIndex = 13
        Me.Frame2.Text = "Frame1"
        '
        'frmMain
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(8.0!, 17.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackColor = System.Drawing.SystemColors.Control
        Me.ClientSize = New System.Drawing.Size(800, 442)
        Me.Controls.Add(Me.fnText)
        Me.Controls.Add(Me.Frame2)
        Me.Controls.Add(Me.Frame1)
        Me.Controls.Add(Me.Label7)
        Me.Controls.Add(Me.Label5)
        Me.Controls.Add(Me.Label4)
        Me.Controls.Add(Me.Label3)
        Me.Controls.Add(Me.Label2)
        Me.Controls.Add(Me.Label1)
        Me.Controls.Add(Me.MainMenu1)
        Me.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.KeyPreview = True
        Me.Location = New System.Drawing.Point(357, 516)
        Me.MinimumSize = New System.Drawing.Size(623, 410)
        Me.Name = "frmMain"
        Me.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.StartPosition = System.Windows.Forms.FormStartPosition.Manual
        Me.Text = "AFPexplorer"
        Me.Frame1.ResumeLayout(False)
        Me.MainMenu1.ResumeLayout(False)
        Me.MainMenu1.PerformLayout()
        Me.ContextMenuStrip1.ResumeLayout(False)
        Me.Frame2.ResumeLayout(False)
        Me.Frame2.PerformLayout()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

End Class
