<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmSaveAs
    Inherits System.Windows.Forms.Form

    Private components As System.ComponentModel.IContainer
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents Text1 As System.Windows.Forms.TextBox
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents txtStartPage As System.Windows.Forms.TextBox
    Friend WithEvents txtEndPage As System.Windows.Forms.TextBox
    Friend WithEvents chkResources As System.Windows.Forms.CheckBox
    Friend WithEvents chkEbcdic As System.Windows.Forms.CheckBox
    Friend WithEvents btnSave As System.Windows.Forms.Button
    Friend WithEvents btnCancel As System.Windows.Forms.Button

    <System.Diagnostics.DebuggerNonUserCode()> Public Sub New()
        MyBase.New()
        InitializeComponent()
    End Sub

    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.Text1 = New System.Windows.Forms.TextBox()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.txtStartPage = New System.Windows.Forms.TextBox()
        Me.txtEndPage = New System.Windows.Forms.TextBox()
        Me.chkResources = New System.Windows.Forms.CheckBox()
        Me.chkEbcdic = New System.Windows.Forms.CheckBox()
        Me.btnSave = New System.Windows.Forms.Button()
        Me.btnCancel = New System.Windows.Forms.Button()
        Me.SuspendLayout()
        Me.Label1.Location = New System.Drawing.Point(8, 8)
        Me.Label1.Size = New System.Drawing.Size(100, 20)
        Me.Label1.Text = "Save fields as text:"
        Me.Text1.Location = New System.Drawing.Point(110, 8)
        Me.Text1.Size = New System.Drawing.Size(318, 20)
        Me.Label2.Location = New System.Drawing.Point(8, 38)
        Me.Label2.Size = New System.Drawing.Size(100, 20)
        Me.Label2.Text = "Pages (from, to):"
        Me.txtStartPage.Location = New System.Drawing.Point(110, 38)
        Me.txtStartPage.Size = New System.Drawing.Size(60, 20)
        Me.txtEndPage.Location = New System.Drawing.Point(180, 38)
        Me.txtEndPage.Size = New System.Drawing.Size(60, 20)
        Me.chkResources.Location = New System.Drawing.Point(110, 66)
        Me.chkResources.Size = New System.Drawing.Size(200, 20)
        Me.chkResources.Text = "Include resources"
        Me.chkEbcdic.Location = New System.Drawing.Point(110, 90)
        Me.chkEbcdic.Size = New System.Drawing.Size(200, 20)
        Me.chkEbcdic.Text = "Data is EBCDIC"
        Me.btnSave.Location = New System.Drawing.Point(272, 120)
        Me.btnSave.Size = New System.Drawing.Size(75, 23)
        Me.btnSave.Text = "Save"
        Me.btnCancel.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.btnCancel.Location = New System.Drawing.Point(353, 120)
        Me.btnCancel.Size = New System.Drawing.Size(75, 23)
        Me.btnCancel.Text = "Cancel"
        Me.AcceptButton = Me.btnSave
        Me.CancelButton = Me.btnCancel
        Me.ClientSize = New System.Drawing.Size(436, 152)
        Me.Controls.AddRange(New System.Windows.Forms.Control() {Me.Label1, Me.Text1, Me.Label2, Me.txtStartPage, Me.txtEndPage, Me.chkResources, Me.chkEbcdic, Me.btnSave, Me.btnCancel})
        Me.Font = New System.Drawing.Font("Tahoma", 8.25!)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "frmSaveAs"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "Save As"
        Me.ResumeLayout(False)
        Me.PerformLayout()
    End Sub
End Class
