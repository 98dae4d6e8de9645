#Region " TITLE COMMENTS"

' PURPOSE: Central location for commonly used CmDlg functions
' DESCRIPTION: Functions requiring only minor tweaking to dimention/set values, such as font, color, files select.
Option Explicit On

#End Region

Imports System.IO
Imports System.Runtime.InteropServices

''' <summary>
''' Shared helpers for the standard dialogs, the recent-file lists kept in user settings,
''' drag-and-drop of files, Ctrl+wheel text zoom and file-type registration.
''' </summary>
Friend Module modCmDlgDLL
    Private Declare Sub SHChangeNotify Lib "shell32.dll" (ByVal wEventId As Int32, ByVal uFlags As Int32, ByVal dwItem1 As IntPtr, ByVal dwItem2 As IntPtr)
    ''' <summary>
    ''' Call only when the drop carries FileDrop data, as checked in DragDrop_Files_HandleDragEnter.
    ''' Without it GetData returns Nothing and the sort fails.
    ''' </summary>
    Public Sub DragDrop_Files_HandleDrop_GetFiles(ByRef fArray() As String, ByRef fCount As Integer, ByVal e As DragEventArgs)

        'DESC: Extract array of dropped files via DragDrop event.
        ReDim fArray(0)
        fCount = 0

        fArray = e.Data.GetData(DataFormats.FileDrop)
        ' Files arrive sorted by path, not in the order the shell supplied them.
        Array.Sort(fArray) 'oldsch ord.

        fCount = fArray.Length

    End Sub
    Public Sub DragDrop_Files_HandleDragEnter(ByVal e As DragEventArgs)

        'DESC: Handle typical DragEnter code for Files.
        If e.Data.GetDataPresent(DataFormats.FileDrop) Then
            ' Copy is the only effect offered for files. Anything else is refused so the cursor
            ' shows no-drop.
            e.Effect = DragDropEffects.Copy
        Else
            e.Effect = DragDropEffects.None
        End If

    End Sub


    Public Sub RecentFiles_AddItem(ByVal groupName As String, ByVal maxItems As Integer, ByVal ctlComboBox As ComboBox, ByVal itemToAdd As String)

        'DESC: Add 'itemToAdd' to a recent-files combobox list.

        Dim lCount As Integer
        Dim strTemp As String
        Dim lIndex As Integer
        Dim X As Exception

        strTemp = ctlComboBox.Text

        'check for exact duplicates, its irrelavent.
        For lIndex = ctlComboBox.Items.Count - 1 To 0 Step -1
            ' Case-insensitive match, so re-adding "c:\A.pdf" when "C:\a.pdf" is listed removes
            ' the old entry and puts the new spelling at the top.
            If UCase(ctlComboBox.GetItemText(ctlComboBox.Items(lIndex))) = UCase(itemToAdd) Then
                ctlComboBox.Items.RemoveAt(lIndex)
            End If
        Next lIndex

        ' Every match was just removed, so this insert always happens and the newest item is index
        ' 0.
        If Not ctlComboBox.Items.Contains(itemToAdd) Then
            ctlComboBox.Items.Insert(0, itemToAdd)
        End If

        ' Oldest entries are removed from the bottom until the count is at most maxItems.
        Do While True
            If ctlComboBox.Items.Count > maxItems Then
                ctlComboBox.Items.RemoveAt(ctlComboBox.Items.Count - 1)
            Else
                Exit Do
            End If
        Loop
        Try
            ' DeleteSetting raises an error when the section does not exist yet, as on first use,
            ' so it is ignored. Clearing first stops stale keys above the new count from
            ' surviving.
            DeleteSetting("PDFproc", groupName)
        Catch X
        End Try
        For lCount = 0 To ctlComboBox.Items.Count - 1
            ' Keys are "0", "1", … in list order, which is the order RecentFiles_PopulateComboBox
            ' reads them back.
            SaveSetting("PDFproc", groupName, lCount, ctlComboBox.GetItemText(ctlComboBox.Items(lCount)))
        Next lCount

        ctlComboBox.SelectedIndex = 0

    End Sub
    Public Sub RecentFiles_PopulateComboBox(ByVal groupName As String, ByVal maxItems As Integer, ByVal ctlComboBox As ComboBox)

        'DESC: Populate recent list function.
        Dim lCount As Integer
        Dim strTemp As String

        ctlComboBox.Items.Clear()
        ' Only keys 0 to maxItems-1 are read. Empty or missing values are skipped, and exact
        ' duplicates are added once.
        For lCount = 0 To maxItems - 1
            strTemp = GetSetting("PDFproc", groupName, lCount, "")
            If strTemp <> "" Then
                If Not ctlComboBox.Items.Contains(strTemp) Then
                    ctlComboBox.Items.Add(strTemp)
                End If
            End If
        Next lCount

    End Sub
    Public Sub ComboBox_DropDown_HandleAutoSize(ByVal ctlComboBox As ComboBox)

        'DESC: Since the combobox is non resizable manually, need to add dropdown handling code
        'to enable the manual resizing of the dropdown list based on largest string contained in the list.
        '       from: http://www.vbforums.com/showthread.php?233019-Combobox-DropDown-event-and-handling-width-for-list-too-large-for-combobox
        '       Place this in the combobox DropDown() event handler.

        'VB.NET doesn't automatically adjust the DropDownList width like the old VB6 does so:
        'Need to calculate the largest string in the list and use its dimensions via TextRenderer.MeasureText() to set the combobox width.

        Dim objLstVal As Object
        Dim intWidth As Integer
        Dim intMaxWidth As Integer

        For Each objLstVal In ctlComboBox.Items

            intWidth = TextRenderer.MeasureText(ctlComboBox.GetItemText(objLstVal), ctlComboBox.Font).Width

            If intWidth > intMaxWidth Then intMaxWidth = intWidth

        Next

        ' With no items, or only zero-width text, the list falls back to the combobox's own width.
        If intMaxWidth = 0 Then intMaxWidth = ctlComboBox.Width
        ctlComboBox.DropDownWidth = intMaxWidth

    End Sub
    Public Sub MouseWheel_HandleTextSize(ByVal ctlToAdjust As Control, ByVal e As MouseEventArgs, Optional sizeInc As Double = 1)

        'DESC: Allows the handling textsize for the specified control via the mousewheel.
        Dim textSize As Single
        Dim ctlListView As ListView

        'Below: ADDED for using mousewheel to adjust the TextSize of the selected control.

        If My.Computer.Keyboard.CtrlKeyDown Then
            textSize = ctlToAdjust.Font.Size
            If e.Delta > 0 Then
                textSize = textSize + CSng(sizeInc)
            Else
                ' Shrinking happens only while the size is above 5 points. With a step of 1 it
                ' stops at 5 (6 to 5, then no change).
                If textSize > 5 Then
                    textSize = textSize - CSng(sizeInc)
                End If
            End If
            ' Only the family and size carry over, so the new font is in regular style.
            ctlToAdjust.Font = New Font(ctlToAdjust.Font.FontFamily, textSize)
            If TypeOf ctlToAdjust Is ListView Then
                ctlListView = ctlToAdjust
            End If
        End If

    End Sub

    Public Function CmDlgDLL_ShowColor(ByVal ownerForm As Form, ByRef retColor As Color, Optional ByVal Just256 As Boolean = False, Optional ByVal defaultColorSection As Integer = -1) As Boolean

        'DESC: Show ColorDialog form to user for selection of a FontColor.

        Dim dlgColor As System.Windows.Forms.ColorDialog
        Dim DgResult As System.Windows.Forms.DialogResult
        Dim retValue As Boolean

        dlgColor = New ColorDialog
        retValue = False

        dlgColor.SolidColorOnly = Just256
        ' An ARGB of -1 is &HFFFFFFFF, which is opaque white.
        dlgColor.Color = Color.FromArgb(defaultColorSection)
        dlgColor.ShowHelp = True
        DgResult = dlgColor.ShowDialog(ownerForm)
        ' Any result other than Cancel counts as a selection.
        If DgResult <> DialogResult.Cancel Then
            retColor = dlgColor.Color
            retValue = True
        Else
            ' On cancel the caller's color is overwritten with the default, not left as it was.
            retColor = Color.FromArgb(defaultColorSection)
        End If

        'Get Rid of The Color Common Control.
        dlgColor.Dispose()
        Return retValue
    End Function
    Public Function CmDlgDLL_ShowFont(ByVal ownerForm As Form, ByRef retFontName As String, ByRef retFontSize As Double, ByRef retBold As Boolean, ByRef retItalic As Boolean, ByRef retUnderLine As Boolean, ByRef retStrike As Boolean, ByRef retColor As Integer, Optional ByVal disableStyleSelection As Boolean = False) As Boolean

        'DESC: Show fontDialog form to the user for selection of a Font,Size, together with various styles Bold, Italic, Underline, Strikethru, also the FontColor.
        Dim dlgFont As System.Windows.Forms.FontDialog
        Dim DgResult As System.Windows.Forms.DialogResult
        Dim retValue As Boolean
        Dim fStyles As FontStyle
        Dim fname As String

        dlgFont = New FontDialog
        dlgFont.FontMustExist = True
        ' The dialog is preset only when a positive size is given. Underline and strikeout are
        ' never preset, only returned.
        If retFontSize > 0 Then
            fStyles = FontStyle.Regular 'no format
            If retBold Then fStyles = fStyles Or FontStyle.Bold
            If retItalic Then fStyles = fStyles Or FontStyle.Italic
            fname = retFontName
            If fname = "" Then fname = "Arial"
            dlgFont.Font = New Font(fname, CSng(retFontSize), fStyles)
        End If
        ' ShowEffects also governs the underline, strikeout and color choices. When it is hidden,
        ' the returned color is the dialog's default.
        dlgFont.ShowEffects = Not disableStyleSelection
        dlgFont.ShowHelp = True
        retValue = False 'Default False unless change otherwise.
        DgResult = dlgFont.ShowDialog(ownerForm)

        If DgResult <> DialogResult.Cancel Then
            retFontName = dlgFont.Font.Name
            retFontSize = dlgFont.Font.Size
            retBold = dlgFont.Font.Bold
            retItalic = dlgFont.Font.Italic
            retUnderLine = dlgFont.Font.Underline
            retStrike = dlgFont.Font.Strikeout
            ' The color is returned as a packed ARGB integer, which Color.FromArgb turns back into
            ' a Color.
            retColor = dlgFont.Color.ToArgb
            retValue = True
        End If

        'Get Rid of The Font Common Control.
        dlgFont.Dispose()
        Return retValue
    End Function
    Public Function CmDlgDLL_ShowOpen_SingleFile(ByVal sFileType As String, ByVal sFilePattern As String, ByVal ownerForm As Form, ByVal sDefaultPath As String, Optional ByVal sDialogTitle As String = "Select a file...") As String

        'DESC: Desc: Shows the open dialog to get a single file via retSel path
        Dim dlgOpen As System.Windows.Forms.OpenFileDialog
        Dim sPattern As String
        Dim DgResult As System.Windows.Forms.DialogResult
        Dim retValue As String

        dlgOpen = New OpenFileDialog

        'May have to handle improperly formed file pattern list.
        ' VB6 File filter format
        '       Description     1 | Search Pattern(s)   |
        sPattern = sFileType & "|" & sFilePattern
        'VB.Net format removes the trailing "|", characters, but if the user types in the search pattern then it may be present.
        If Microsoft.VisualBasic.Right(sFilePattern, 1) = "|" Then
            'Strip it off the search pattern.
            ' 1 | *.jpg | *.gif | <-- Bug causing the "|" omission problem in VB.Net, causing the pattern to be truncated. 
            ' 1 | *.jpg | *.gif
            sFilePattern = Microsoft.VisualBasic.Left(sFilePattern, Len(sFilePattern) - 1)
            sPattern = sFileType & "|" & sFilePattern
        End If

        dlgOpen.AddExtension = True
        dlgOpen.AutoUpgradeEnabled = True
        dlgOpen.CheckFileExists = True
        dlgOpen.CheckPathExists = True
        dlgOpen.FilterIndex = 0
        dlgOpen.Filter = sPattern
        dlgOpen.InitialDirectory = sDefaultPath
        dlgOpen.Multiselect = False
        dlgOpen.ShowReadOnly = False
        dlgOpen.Title = sDialogTitle
        dlgOpen.ShowHelp = True
        DgResult = dlgOpen.ShowDialog(ownerForm)
        retValue = ""
        If DgResult <> DialogResult.Cancel Then
            retValue = dlgOpen.FileName
        End If

        'Get Rid of The Common Control.
        dlgOpen.Dispose()
        Return retValue
    End Function

    Public Function CmDlgDLL_ShowOpen(ByVal sFileType As String, ByVal sFilePattern As String, ByVal ownerForm As Form, ByRef retSelPath As String, ByRef retSelFileNames() As String, ByRef retSelFileCount As Integer, ByVal MultiSelect As Boolean, ByVal sDefaultPath As String) As Boolean

        'DESC: Desc: Shows the open dialog and returns the sel path & filenames if multiselect = True
        'RETN: selPath String    ->  returns the data path containing the "*.mdb" files
        'RETN: selFilePaths()    ->  returns the currently selected filenames.
        'RETN: Integer           ->  number of selected files in the "filePaths()" array.

        'EG:  sFileType = "PhotoLight Database (*.mdb)   sFilePattern = "*.mdb" <--- Format for request of all *.mdb Files.
        Dim dlgOpen As System.Windows.Forms.OpenFileDialog
        Dim sPattern As String
        Dim DgResult As System.Windows.Forms.DialogResult
        Dim sPathPos As Integer
        Dim retValue As Boolean  'return True if files selected. False if cancelled.

        dlgOpen = New OpenFileDialog
        ' On cancel the caller gets one empty element, a count of 0 and an unchanged retSelPath,
        ' so the Boolean result is what decides.
        ReDim retSelFileNames(0)
        retSelFileCount = 0

        ' VB6 File filter format
        '       Description     1 | Search Pattern(s)   |
        sPattern = sFileType & "|" & sFilePattern
        'VB.Net format removes the trailing "|", characters, but if the user types in the search pattern then it may be present.
        If Microsoft.VisualBasic.Right(sFilePattern, 1) = "|" Then
            'Strip it off the search pattern.
            ' 1 | *.jpg | *.gif | <-- Bug causing the "|" omission problem in VB.Net, causing the pattern to be truncated. 
            ' 1 | *.jpg | *.gif
            sFilePattern = Microsoft.VisualBasic.Left(sFilePattern, Len(sFilePattern) - 1)
            sPattern = sFileType & "|" & sFilePattern
        End If

        dlgOpen.AddExtension = True
        dlgOpen.AutoUpgradeEnabled = True
        dlgOpen.CheckFileExists = True
        dlgOpen.CheckPathExists = True
        dlgOpen.FilterIndex = 0
        dlgOpen.Filter = sPattern
        dlgOpen.InitialDirectory = sDefaultPath
        dlgOpen.Multiselect = MultiSelect
        dlgOpen.ShowReadOnly = False
        dlgOpen.ShowHelp = True
        DgResult = dlgOpen.ShowDialog(ownerForm)
        retValue = False
        If DgResult <> DialogResult.Cancel Then
            ' The folder is the text before the last path separator ("\" on Windows). For "C:\docs\a.pdf" the "\" is at
            ' position 8, so Left(…, 7) gives "C:\docs". For "C:\a.pdf" it gives "C:", which
            ' becomes "C:\" on the next line.
            sPathPos = InStrRev(dlgOpen.FileName, IO.Path.DirectorySeparatorChar)
            retSelPath = Microsoft.VisualBasic.Left(dlgOpen.FileName, sPathPos - 1)
            If Microsoft.VisualBasic.Right(retSelPath, 1) = ":" Then retSelPath = retSelPath & "\" 'Handle path's like <C:> by adding the path <\>
            ' SafeFileNames holds names only, without folders, so callers join them with
            ' retSelPath. They are sorted by name, not in the order they were picked.
            retSelFileNames = dlgOpen.SafeFileNames()
            retSelFileCount = dlgOpen.SafeFileNames().Length
            Array.Sort(retSelFileNames)
            retValue = True
        End If

        dlgOpen.Dispose()
        Return retValue
    End Function

    Public Function CmDlgDLL_ShowOpenEx_SingleFile(ByRef sFileTypeArray() As String, ByRef sFilePatternArray() As String, ByVal ownerForm As Form, ByVal sDefaultPath As String) As String

        'DESC: Desc: Shows the open dialog to get a single file via retSel path
        'Used for showing an extended Filter list to the user.
        '   EG 1:  Dim sTypeArray() As String = {"Word Documents", "Excel Files", "Powerpoint Presentation", "Access Databases", "Text Documents", "Adobe PDF", "All Files"}
        '          Dim sFilterArray() As String = {"*.doc", "*.xls", "*ppt", "*.mdb", "*.txt", "*.pdf", "*.*"}
        'RETN: String: selectedPath & file-name
        'SEND: fileTypeArray(0...n)
        'SEND: filterTypeArray(0...n)
        '---------------------------------------------------------------

        Dim dlgOpen As System.Windows.Forms.OpenFileDialog
        'DESC; Renamed dlgOpen from fileDlg due to returning of a single file from dialog.
        Dim DgResult As System.Windows.Forms.DialogResult
        Dim sPattern As String
        Dim i, x As Integer
        Dim retFileName As String      'File Name.

        'Extended Open File Dialog Setup
        '*********************************
        dlgOpen = New OpenFileDialog
        sPattern = ""

        'Create FileTypeArray & FilterTypeArray list for this OpenDlg box.
        For i = 0 To sFileTypeArray.Length - 1
            If sFileTypeArray(i) <> "" Then
                'Check for File-ext in filterType & strip if found.
                x = InStr(sFileTypeArray(i), "(")
                If x > 0 Then
                    sFileTypeArray(i) = Microsoft.VisualBasic.Left(sFileTypeArray(i), x - 1)
                End If
                sFileTypeArray(i) = Trim(sFileTypeArray(i))
                sFileTypeArray(i) = sFileTypeArray(i) & " (" & sFilePatternArray(i) & ")"
                sPattern = sPattern & sFileTypeArray(i) & "|" & sFilePatternArray(i) & "|"
            End If
        Next
        'VB.Net format removes the trailing "|", characters, but if the user types in the search pattern then it may be present.
        If Microsoft.VisualBasic.Right(sPattern, 1) = "|" Then
            'Strip it off the search pattern.
            ' 1 | *.jpg | *.gif | <-- Bug causing the "|" omission problem in VB.Net, causing the pattern to be truncated. 
            ' 1 | *.jpg | *.gif
            sPattern = Microsoft.VisualBasic.Left(sPattern, Len(sPattern) - 1)
        End If

        'Open the Dialog Form for single select file Only.
        dlgOpen.AddExtension = True
        dlgOpen.AutoUpgradeEnabled = True
        dlgOpen.CheckFileExists = True
        dlgOpen.CheckPathExists = True
        dlgOpen.FilterIndex = 0
        dlgOpen.Filter = sPattern
        dlgOpen.InitialDirectory = sDefaultPath
        dlgOpen.Multiselect = False
        dlgOpen.ShowReadOnly = False
        dlgOpen.ShowHelp = True
        DgResult = dlgOpen.ShowDialog(ownerForm)
        retFileName = ""
        If DgResult <> DialogResult.Cancel Then
            retFileName = dlgOpen.FileName
        End If

        'Get Rid of The Common Control.
        dlgOpen.Dispose()
        Return retFileName
    End Function
    Public Function CmDlgDLL_ShowOpenEx(ByRef sFileTypeArray() As String, ByRef sFilePatternArray() As String, ByVal ownerForm As Form, ByRef retSelPath As String, ByRef retSelFileNames() As String, ByRef retSelFileCount As Integer, ByVal MultiSelect As Boolean, ByVal sDefaultPath As String) As Boolean

        'DESC: Desc: Shows the OpenEx dialog, which includes full file name extensions, and can be used for user file type selections.
        'RETN: selPath String    ->  returns the data path containing the "*.mdb" files
        'RETN: selFilePaths()    ->  returns the currently selected filenames.
        'RETN: Integer           ->  number of selected files in the "filePaths()" array.

        'EG:  sFileType = "PhotoLight Database (*.mdb)   sFilePattern = "*.mdb" <--- Format for request of all *.mdb Files.
        Dim dlgOpen As System.Windows.Forms.OpenFileDialog
        'DESC; Renamed dlgOpen from fileDlg due to returning of a single file from dialog.
        Dim sPattern As String
        Dim DgResult As System.Windows.Forms.DialogResult
        Dim i, x As Integer
        Dim sPathPos As Integer
        Dim retValue As Boolean  'return True if files selected. False if cancelled.

        ' On cancel, one empty element, a count of 0 and an unchanged retSelPath.
        ReDim retSelFileNames(0)
        retSelFileCount = 0

        'Extended Open File Dialog Setup
        '*********************************
        dlgOpen = New OpenFileDialog
        sPattern = ""

        'Create FileTypeArray & FilterTypeArray list for this OpenDlg box.
        For i = 0 To sFileTypeArray.Length - 1
            If sFileTypeArray(i) <> "" Then
                'Check for File-ext in filterType & strip if found.
                x = InStr(sFileTypeArray(i), "(")
                If x > 0 Then
                    sFileTypeArray(i) = Microsoft.VisualBasic.Left(sFileTypeArray(i), x - 1)
                End If
                sFileTypeArray(i) = Trim(sFileTypeArray(i))
                sFileTypeArray(i) = sFileTypeArray(i) & " (" & sFilePatternArray(i) & ")"
                sPattern = sPattern & sFileTypeArray(i) & "|" & sFilePatternArray(i) & "|"
            End If
        Next
        'VB.Net format removes the trailing "|", characters, but if the user types in the search pattern then it may be present.
        If Microsoft.VisualBasic.Right(sPattern, 1) = "|" Then
            'Strip it off the search pattern.
            ' 1 | *.jpg | *.gif | <-- Bug causing the "|" omission problem in VB.Net, causing the pattern to be truncated. 
            ' 1 | *.jpg | *.gif
            sPattern = Microsoft.VisualBasic.Left(sPattern, Len(sPattern) - 1)
        End If

        'Open the Dialog Form
        dlgOpen.AddExtension = True
        dlgOpen.CheckFileExists = True
        dlgOpen.CheckPathExists = True
        dlgOpen.FilterIndex = 0
        dlgOpen.Filter = sPattern
        dlgOpen.InitialDirectory = sDefaultPath
        dlgOpen.Multiselect = MultiSelect
        dlgOpen.ShowReadOnly = False  ' Disable Readonly option.
        dlgOpen.ShowHelp = True
        'Note: if multiselect T-> then after showing the dialog, you'll need to multiselect through the list to get all the files.
        DgResult = dlgOpen.ShowDialog(ownerForm)
        retValue = False
        If DgResult <> DialogResult.Cancel Then
            ' Splits the path the same way as CmDlgDLL_ShowOpen: "C:\docs\a.pdf" gives "C:\docs",
            ' and a drive root gives "C:\".
            sPathPos = InStrRev(dlgOpen.FileName, "\")
            retSelPath = Microsoft.VisualBasic.Left(dlgOpen.FileName, sPathPos - 1)
            If Microsoft.VisualBasic.Right(retSelPath, 1) = ":" Then retSelPath = retSelPath & "\" 'Handle path's like <C:> by adding the path <\>
            retSelFileNames = dlgOpen.SafeFileNames()
            retSelFileCount = dlgOpen.SafeFileNames().Length
            Array.Sort(retSelFileNames)
            retValue = True
        End If

        'Get Rid of The Common Control.
        dlgOpen.Dispose()
        Return retValue
    End Function

    Public Function CmDlgDLL_ShowOpenFolder(ByVal ownerForm As Form, ByVal titleText As String, Optional ByVal selectedPath As String = "") As String

        'DESC: Shows the FolderSelect dialog to user, via FolderBrowserDialog() class.
        Dim dialog As System.Windows.Forms.FolderBrowserDialog
        Dim DgResult As System.Windows.Forms.DialogResult
        Dim retFolder As String     'String containing the selected folder.

        dialog = New FolderBrowserDialog
        dialog.ShowNewFolderButton = True
        dialog.Description = titleText
        ' An empty path lets the dialog choose its own starting folder.
        dialog.SelectedPath = selectedPath
        DgResult = dialog.ShowDialog(ownerForm)
        retFolder = ""
        If DgResult <> DialogResult.Cancel Then
            retFolder = dialog.SelectedPath
        End If

        'Get Rid of The Common Control.
        dialog.Dispose()
        Return retFolder
    End Function

    Public Function CmDlgDLL_ShowSave(ByVal sFileType As String, ByVal sFilePattern As String, ByVal ownerForm As Form, ByVal sDefaultPath As String, ByVal sDefaultFileName As String, ByVal showOverwritePrompt As Boolean, Optional ByVal sTitle As String = "Save As...") As String

        'DESC: ShowDialog, prompt user for file name for creation of new file.
        Dim dlgSave As System.Windows.Forms.SaveFileDialog
        Dim sPattern As String
        Dim DgResult As System.Windows.Forms.DialogResult
        Dim retSelFileName As String  'Returns the full file-name path as selected.

        dlgSave = New SaveFileDialog
        ' VB6 File filter format
        '       Description     1 | Search Pattern(s)   |
        sPattern = sFileType & "|" & sFilePattern
        'VB.Net format removes the trailing "|", characters, but if the user types in the search pattern then it may be present.
        If Microsoft.VisualBasic.Right(sFilePattern, 1) = "|" Then
            'Strip it off the search pattern.
            ' 1 | *.jpg | *.gif | <-- Bug causing the "|" omission problem in VB.Net, causing the pattern to be truncated. 
            ' 1 | *.jpg | *.gif
            sFilePattern = Microsoft.VisualBasic.Left(sFilePattern, Len(sFilePattern) - 1)
            sPattern = sFileType & "|" & sFilePattern
        End If
        'Concatente the path & fileName.
        If sDefaultPath <> "" And sDefaultFileName <> "" Then
            sDefaultFileName = System.IO.Path.Combine(sDefaultPath, sDefaultFileName)
        End If

        dlgSave.Title = sTitle
        dlgSave.AddExtension = True
        dlgSave.AutoUpgradeEnabled = True
        dlgSave.CheckPathExists = True
        dlgSave.FilterIndex = 0
        dlgSave.OverwritePrompt = showOverwritePrompt
        dlgSave.FileName = sDefaultFileName
        dlgSave.Filter = sPattern
        dlgSave.InitialDirectory = sDefaultPath
        dlgSave.ShowHelp = True
        dlgSave.CreatePrompt = False

        DgResult = dlgSave.ShowDialog(ownerForm)
        retSelFileName = ""
        If DgResult <> DialogResult.Cancel Then
            retSelFileName = dlgSave.FileName
        End If

        dlgSave.Dispose()
        Return retSelFileName
    End Function

    Public Function FileAssocation_Create(ByVal fileXtn As String, ByVal ftypeDesc As String, ByVal exePath As String) As Boolean

        'DESC: Register via the registry a fileAssoc between the <fileXtn> and <exePath>
        'EG: fileXtn is the appliccation file-xtn, thus assoc a fileXtn with the application.
        'Returns true or false operation passed or not

        'ONLY ADMINISTRATOR USERS CAN RUN THIS.
        Dim asscCmd As String
        Dim ftypeCmd As String

        ' Spaces become underscores, so "My Doc Type" is registered as "My_Doc_Type".
        ftypeDesc = Replace(ftypeDesc, " ", "_")
        'Keep batch metacharacters out of the generated commands.
        For Each badChar As String In {"""", "&", "|", "<", ">", "^", "%"}
            fileXtn = Replace(fileXtn, badChar, "")
            ftypeDesc = Replace(ftypeDesc, badChar, "")
        Next
        exePath = Replace(exePath, """", "")
        asscCmd = "assoc " & fileXtn & "=""" & ftypeDesc & """" & vbCrLf
        ' In a batch file "%%1" runs as "%1", which is the text ftype stores as the placeholder
        ' for the path of the file being opened.
        ftypeCmd = "ftype """ & ftypeDesc & """=""" & exePath & """ ""%%1""" & vbCrLf
        Dim cmdScript As String = ""
        cmdScript = cmdScript & asscCmd
        cmdScript = cmdScript & ftypeCmd
        ' GetTempFileName creates an empty file, and the script goes in a second file with ".bat"
        ' added, so both are deleted at the end.
        Dim filepath As String = System.IO.Path.GetTempFileName()
        Dim batFilePath As String = filepath & ".bat"


        System.IO.File.WriteAllText(batFilePath, cmdScript)

        Dim cmdPro As New Process
        ' The "runas" verb shows the elevation prompt, which is needed because assoc and ftype
        ' change machine-wide settings. If the prompt is declined, Start raises an exception to
        ' the caller.
        cmdPro.StartInfo.Verb = "runas" ' Indicate that the process should be elevated
        cmdPro.StartInfo.FileName = batFilePath
        Try
            cmdPro.Start()
        Catch
            cmdPro.Dispose()
            System.IO.File.Delete(batFilePath)
            System.IO.File.Delete(filepath)
            Throw
        End Try
        ' Polling with DoEvents keeps the owner form painting while the script runs. If HasExited
        ' cannot be read, the wait ends early.
        While True
            Try
                If cmdPro.HasExited Then
                    Exit While
                End If
            Catch ex As Exception
                Exit While
            End Try
            My.Application.DoEvents()
        End While

        ' This tells the shell that associations changed, so icons and open commands refresh
        ' without logging off. Both item pointers are unused for this event and are passed as
        ' zero.
        Const SHCNE_ASSOCCHANGED As Int32 = &H8000000
        Dim ptr As IntPtr = IntPtr.Zero
        SHChangeNotify(SHCNE_ASSOCCHANGED, 0, ptr, ptr)

        ' Cleanup failures are ignored so the registration still reports success.
        Try
            System.IO.File.Delete(batFilePath)
            System.IO.File.Delete(filepath)
        Catch ex As Exception

        End Try

        cmdPro.Dispose()

        ' True means the script was started and waited on. The exit code of the script is never
        ' read.
        Return True
    End Function

End Module
