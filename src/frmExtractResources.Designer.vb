<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmExtractResources
    Inherits System.Windows.Forms.Form

    Private components As System.ComponentModel.IContainer
    Friend WithEvents ListView1 As System.Windows.Forms.ListView
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents Text1 As System.Windows.Forms.TextBox
    Friend WithEvents optPrompt As System.Windows.Forms.RadioButton
    Friend WithEvents optResName As System.Windows.Forms.RadioButton
    Friend WithEvents optResNamePlus As System.Windows.Forms.RadioButton
    Friend WithEvents txtExtension As System.Windows.Forms.TextBox
    Friend WithEvents chkResGroup As System.Windows.Forms.CheckBox
    Friend WithEvents txtResGroup As System.Windows.Forms.TextBox
    Friend WithEvents btnExtract As System.Windows.Forms.Button
    Friend WithEvents btnClose As System.Windows.Forms.Button

    <System.Diagnostics.DebuggerNonUserCode()> Public Sub New()
        MyBase.New()
        InitializeComponent()
    End Sub

    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        Me.ListView1 = New System.Windows.Forms.ListView()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.Text1 = New System.Windows.Forms.TextBox()
        Me.optPrompt = New System.Windows.Forms.RadioButton()
        Me.optResName = New System.Windows.Forms.RadioButton()
        Me.optResNamePlus = New System.Windows.Forms.RadioButton()
        Me.txtExtension = New System.Windows.Forms.TextBox()
        Me.chkResGroup = New System.Windows.Forms.CheckBox()
        Me.txtResGroup = New System.Windows.Forms.TextBox()
        Me.btnExtract = New System.Windows.Forms.Button()
        Me.btnClose = New System.Windows.Forms.Button()
        Me.SuspendLayout()
        Me.ListView1.Columns.Add("Resource", 200)
        Me.ListView1.Columns.Add("Type", 200)
        Me.ListView1.FullRowSelect = True
        Me.ListView1.Location = New System.Drawing.Point(8, 8)
        Me.ListView1.Size = New System.Drawing.Size(420, 200)
        Me.ListView1.View = System.Windows.Forms.View.Details
        Me.Label1.Location = New System.Drawing.Point(8, 216)
        Me.Label1.Size = New System.Drawing.Size(80, 20)
        Me.Label1.Text = "Output folder:"
        Me.Text1.Location = New System.Drawing.Point(90, 216)
        Me.Text1.Size = New System.Drawing.Size(338, 20)
        Me.optPrompt.Location = New System.Drawing.Point(8, 242)
        Me.optPrompt.Size = New System.Drawing.Size(200, 20)
        Me.optPrompt.Text = "Ask for each file name"
        Me.optResName.Checked = True
        Me.optResName.Location = New System.Drawing.Point(8, 264)
        Me.optResName.Size = New System.Drawing.Size(200, 20)
        Me.optResName.Text = "Name files after the resource"
        Me.optResNamePlus.Location = New System.Drawing.Point(8, 286)
        Me.optResNamePlus.Size = New System.Drawing.Size(200, 20)
        Me.optResNamePlus.Text = "Resource name and extension:"
        Me.txtExtension.Location = New System.Drawing.Point(210, 286)
        Me.txtExtension.Size = New System.Drawing.Size(60, 20)
        Me.txtExtension.Text = ".RES"
        Me.chkResGroup.Location = New System.Drawing.Point(8, 312)
        Me.chkResGroup.Size = New System.Drawing.Size(200, 20)
        Me.chkResGroup.Text = "All in one resource group named:"
        Me.txtResGroup.Location = New System.Drawing.Point(210, 312)
        Me.txtResGroup.Size = New System.Drawing.Size(100, 20)
        Me.btnExtract.Location = New System.Drawing.Point(272, 340)
        Me.btnExtract.Size = New System.Drawing.Size(75, 23)
        Me.btnExtract.Text = "Extract"
        Me.btnClose.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.btnClose.Location = New System.Drawing.Point(353, 340)
        Me.btnClose.Size = New System.Drawing.Size(75, 23)
        Me.btnClose.Text = "Close"
        Me.CancelButton = Me.btnClose
        Me.ClientSize = New System.Drawing.Size(436, 372)
        Me.Controls.AddRange(New System.Windows.Forms.Control() {Me.ListView1, Me.Label1, Me.Text1, Me.optPrompt, Me.optResName, Me.optResNamePlus, Me.txtExtension, Me.chkResGroup, Me.txtResGroup, Me.btnExtract, Me.btnClose})
        Me.Font = New System.Drawing.Font("Tahoma", 8.25!)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "frmExtractResources"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "Extract Resources"
        Me.ResumeLayout(False)
        Me.PerformLayout()
    End Sub
End Class
