<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmMain
    Inherits System.Windows.Forms.Form

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    Public ToolTip1 As System.Windows.Forms.ToolTip
    Friend WithEvents TimerOLEdrop As System.Windows.Forms.Timer
    Friend WithEvents ToolStripMenuItem1 As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuRecentFiles As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ContextMenuStrip1 As System.Windows.Forms.ContextMenuStrip
    Friend WithEvents ViewFieldDataToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents MakeNOPToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents InsertFieldBeforeToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents RenderObjectToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ViewFontDataToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents AddResourcesToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ChangeMediumMapToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ExtractOCDToFileToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents btnRender As System.Windows.Forms.Button
    Friend WithEvents DonateToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuExtractFontToPFMPFBToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem

    Public aFDtext(0) As System.Windows.Forms.TextBox
    Public aFStext(0) As System.Windows.Forms.TextBox
    Public aFTtext(0) As System.Windows.Forms.TextBox

    <System.Diagnostics.DebuggerNonUserCode()> _
    Public Sub New()
        MyBase.New()
        InitializeComponent()
    End Sub

    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal Disposing As Boolean)
        If Disposing Then
            If Not components Is Nothing Then
                components.Dispose()
            End If
        End If
        MyBase.Dispose(Disposing)
    End Sub
End Class
