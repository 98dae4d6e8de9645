Partial Class frmMain
	Inherits System.Windows.Forms.Form
	
	Public WithEvents fnText As System.Windows.Forms.TextBox
	Public WithEvents ScrollPosLabel As System.Windows.Forms.Label
	Public WithEvents downLabel As System.Windows.Forms.Label
	Public WithEvents scrollLabel As System.Windows.Forms.Label
    Public WithEvents upLabel As System.Windows.Forms.Label
    Public WithEvents HLabel2 As System.Windows.Forms.Label
    Public WithEvents HLabel1 As System.Windows.Forms.Label
    Public WithEvents HLabel3 As System.Windows.Forms.Label
    Public WithEvents Frame1 As System.Windows.Forms.Panel
    Public WithEvents Timer_Counting As System.Windows.Forms.Timer

    Public WithEvents Label5 As System.Windows.Forms.Label
    Public WithEvents Label4 As System.Windows.Forms.Label
    Public WithEvents Label3 As System.Windows.Forms.Label
    Public WithEvents Label2 As System.Windows.Forms.Label
    Public WithEvents Label1 As System.Windows.Forms.Label
    Public WithEvents mnuFile_Sep1 As System.Windows.Forms.ToolStripSeparator
    Public WithEvents mnuFile_Open As System.Windows.Forms.ToolStripMenuItem
    Public WithEvents mnuFile_Close As System.Windows.Forms.ToolStripMenuItem
    Public WithEvents mnuFile_SaveAs As System.Windows.Forms.ToolStripMenuItem
    Public WithEvents mnuFile_Sep2 As System.Windows.Forms.ToolStripSeparator
    Public WithEvents mnuFile_Properties As System.Windows.Forms.ToolStripMenuItem
    Public WithEvents mnuFile_Sep3 As System.Windows.Forms.ToolStripSeparator
    Public WithEvents mnuFile_Exit As System.Windows.Forms.ToolStripMenuItem
    Public WithEvents mnuFile_Sep4 As System.Windows.Forms.ToolStripSeparator
    Public WithEvents mnuFile As System.Windows.Forms.ToolStripMenuItem
    Public WithEvents mnuContents_Sep1 As System.Windows.Forms.ToolStripSeparator
    Public WithEvents mnuContents_FirstPage As System.Windows.Forms.ToolStripMenuItem
    Public WithEvents mnuContents_PrevPage As System.Windows.Forms.ToolStripMenuItem
    Public WithEvents mnuContents_NextPage As System.Windows.Forms.ToolStripMenuItem
    Public WithEvents mnuContents_LastPage As System.Windows.Forms.ToolStripMenuItem
    Public WithEvents mnuContents_Sep2 As System.Windows.Forms.ToolStripSeparator
    Public WithEvents mnuContents_GoToPage As System.Windows.Forms.ToolStripMenuItem
    Public WithEvents mnuContents_GoToField As System.Windows.Forms.ToolStripMenuItem
    Public WithEvents mnuContents_GoToOffset As System.Windows.Forms.ToolStripMenuItem
    Public WithEvents mnuContents_Sep3 As System.Windows.Forms.ToolStripSeparator
    Public WithEvents mnuContents_Find As System.Windows.Forms.ToolStripMenuItem
    Public WithEvents mnuContents_Sep4 As System.Windows.Forms.ToolStripSeparator
    Public WithEvents mnuContents_Extract As System.Windows.Forms.ToolStripMenuItem
    Public WithEvents mnuContents_Sep5 As System.Windows.Forms.ToolStripSeparator
    Public WithEvents mnuContents As System.Windows.Forms.ToolStripMenuItem
    Public WithEvents mnuView_Sep1 As System.Windows.Forms.ToolStripSeparator
    Public WithEvents mnuView_Ascii As System.Windows.Forms.ToolStripMenuItem
    Public WithEvents mnuView_Ebcdic As System.Windows.Forms.ToolStripMenuItem
    Public WithEvents mnuView_Hex As System.Windows.Forms.ToolStripMenuItem
    Public WithEvents mnuView_Sep2 As System.Windows.Forms.ToolStripSeparator
    Public WithEvents mnuView_OnTop As System.Windows.Forms.ToolStripMenuItem
    Public WithEvents mnuView_Sep3 As System.Windows.Forms.ToolStripSeparator
    Public WithEvents mnuView_FieldData As System.Windows.Forms.ToolStripMenuItem
    Public WithEvents mnuView_Sep4 As System.Windows.Forms.ToolStripSeparator

End Class
