Option Strict Off
Option Explicit On
Imports Microsoft.VisualBasic.Compatibility
Imports System.Environment
Imports VB = Microsoft.VisualBasic
Imports System.Math
Imports System.IO
Imports System.IO.Compression

Partial Module modAFPexplorer

    '===================================================================================================================
    ' Module    : modAFPexplorer
    ' Purpose   : Main module for AFPexplorer application
    ' Platform  : AnyCPU
    ' Notes     :
    ' History   : 02/95 Created
    '===================================================================================================================

    ' MODULE VARIABLE DECLARATIONS
    '=================================================================================

    '-------------------------------------------------------------------------------------------------------------------
    ' Procedure : AFPexp_GetFileModifiedDateTime
    ' Purpose   : Returns the AFPexp date time string
    ' Notes     :
    ' History   : 02/96, Created
    '-------------------------------------------------------------------------------------------------------------------
    Public Function AFPexp_GetFileModifiedDateTime(aFileName As String) As String

        Dim tmpString As String, tmpDate As String, tmpTime As String, tmpMonth As Integer, tmpDay As Integer, tmpYear As Integer
        Dim currMonthStr As String, currDayStr As String
        Dim sPos As Integer

        tmpDate = File_GetDateModified(aFileName)
        tmpTime = File_GetTimeModified(aFileName)

        ' Convert date string to valid order
        tmpDate = Replace(tmpDate, "/", "-")

        ' The date is read as month, day, year, split at the first two separators.
        sPos = InStr(tmpDate, "-")
        tmpMonth = Val(Left(tmpDate, sPos - 1))

        tmpString = Mid(tmpDate, sPos + 1)
        sPos = InStr(tmpString, "-")
        tmpDay = Val(Left(tmpString, sPos - 1))

        tmpString = Mid(tmpString, sPos + 1)
        tmpYear = Val(tmpString)

        currMonthStr = ""
        ' A month outside 1 to 12 leaves the name empty, so the result starts with a space and the
        ' day.
        Select Case tmpMonth
            Case 1 : currMonthStr = "January"
            Case 2 : currMonthStr = "February"
            Case 3 : currMonthStr = "March"
            Case 4 : currMonthStr = "April"
            Case 5 : currMonthStr = "May"
            Case 6 : currMonthStr = "June"
            Case 7 : currMonthStr = "July"
            Case 8 : currMonthStr = "August"
            Case 9 : currMonthStr = "September"
            Case 10 : currMonthStr = "October"
            Case 11 : currMonthStr = "November"
            Case 12 : currMonthStr = "December"
        End Select

        currMonthStr = currMonthStr & " " & tmpDay

        ' Only 1, 2, 3, 21, 22, 23 and 31 get other suffixes, so 11, 12 and 13 take "th".
        currDayStr = "th, "
        Select Case tmpDay
            Case 1 : currDayStr = "st, "
            Case 21 : currDayStr = "st, "
            Case 31 : currDayStr = "st, "
            Case 2 : currDayStr = "nd, "
            Case 22 : currDayStr = "nd, "
            Case 3 : currDayStr = "rd, "
            Case 23 : currDayStr = "rd, "
        End Select

        currMonthStr = currMonthStr & currDayStr & tmpYear & ", " & tmpTime

        Return currMonthStr

    End Function

    '-------------------------------------------------------------------------------------------------------------------
    ' Procedure : AFPexp_CloseFile
    ' Purpose   : Closes current open file
    ' Notes     :
    ' History   : 02/96, Created
    '-------------------------------------------------------------------------------------------------------------------
    Public Sub AFPexp_CloseFile()
        Dim i As Short

        ' Release selected line (but not FDtext field)
        AFPexp_UnsetCurrField(AFPexp_SelLine, AFPexp_SelColumn)

        ' Close file, if open
        If AFPexp_FileNumber <> 0 Then
            FileNum_Close(AFPexp_FileNumber)
            ' 0 marks that no file is open, and the check above relies on that value.
            AFPexp_FileNumber = 0
        End If

        ' Reset global variables
        AFPexp_FileFieldOffsets100 = Nothing
        ' These tables are Nothing until the next file load fills them, and UBound on a Nothing
        ' array throws.
        AFPexp_FilePageOffsets = Nothing
        AFPexp_FileDocumentOffsets = Nothing
        AFPexp_FileFieldIndents = Nothing
        AFPexp_FileTypeString = ""
        AFPexp_FileFieldCount = 0
        AFPexp_FilePageCount = 0
        AFPexp_FileDocumentCount = 0
        AFPexp_FileSize = 0
        AFPexp_BytesLoaded = 0
        AFPexp_FileName = ""
        AFPexp_FileTitle = ""

        AFPexp_TopFieldNum = 0
        AFPexp_IsCounting = False
        AFPexp_IsScrolling = False
        AFPexp_MouseScrolling = False
        AFPexp_KeyScrolling = False
        ' -1 marks no selected line or column. These are reset only after AFPexp_UnsetCurrField
        ' above has used the old values.
        AFPexp_SelLine = -1
        AFPexp_SelColumn = -1

        ' Show current status to user
        frmMain.Text = "AFPexplorer"

        ' Clear file info
        AFPexp_UpdateFileInfo()
        AFPexp_UpdateFieldInfo(-1)

        ' The scroll position marker returns to the top of the scroll bar.
        frmMain.ScrollPosLabel.Top = frmMain.scrollLabel.Top
        frmMain.btnRender.Visible = False

        ' Clear scroll display
        If AFPexp_IsDoingCmdLineExport = False Then
            ' In command-line export mode the text box arrays are never built, because
            ' AFPexp_Initialize ends before creating them.
            For i = 0 To frmMain.aFTtext.Length - 1
                frmMain.aFTtext(i).Text = ""
                frmMain.aFTtext(i).Tag = ""
                frmMain.aFStext(i).Text = ""
                frmMain.aFStext(i).Tag = ""
                frmMain.aFDtext(i).Text = ""
                frmMain.aFDtext(i).Tag = ""
            Next i
        End If

    End Sub

    '-------------------------------------------------------------------------------------------------------------------
    ' Procedure : AFPexp_OpenFile
    ' Purpose   : Opens a file, counts its fields, pages and documents, and shows the first fields
    ' Notes     : Offsets are 1-based, as modFileAPI's FileNum functions use them
    '-------------------------------------------------------------------------------------------------------------------
    Public Sub AFPexp_OpenFile(ByVal theFileName As String)
        Dim nextStart As Long
        Dim fieldType As Integer, fieldTypeStr As String = "", fieldLen As Integer, bytesRead As Integer
        Dim fieldParam As String = "", isChained As Boolean
        Dim machineCode As String = "", explanation As String = "", indentChange As Integer, indentLevel As Integer
        Dim pageStart As Long = 1

        AFPexp_CloseFile()

        ' A file that is not AFP, IPDS, PCL or DMF is not opened.
        AFPexp_FileTypeString = AFPexp_GetFileTypeString(theFileName)
        If AFPexp_FileTypeString = "" Then Exit Sub

        ' Opened for editing where possible; otherwise read-only, and the edit menus are disabled.
        AFPexp_FileIsReadOnly = False
        Try
            FileNum_OpenBINARY(theFileName, AFPexp_FileNumber)
        Catch ex As Exception
            AFPexp_FileIsReadOnly = True
            Try
                FileNum_OpenBINARY_ReadOnly(theFileName, AFPexp_FileNumber)
            Catch ex2 As Exception
                AFPexp_FileNumber = 0
                AFPexp_FileTypeString = ""
                If Not AFPexp_IsDoingCmdLineExport Then MsgBox("Unable to open '" & theFileName & "'.", MsgBoxStyle.Exclamation, "AFPexplorer")
                Exit Sub
            End Try
        End Try

        ' The full path, so that the name and its folder hold wherever the program was started.
        theFileName = System.IO.Path.GetFullPath(theFileName)
        AFPexp_FileName = theFileName
        AFPexp_FileTitle = Mid(theFileName, Math.Max(InStrRev(theFileName, "\"), InStrRev(theFileName, "/")) + 1)
        AFPexp_FilePath = Left(theFileName, Len(theFileName) - Len(AFPexp_FileTitle))
        AFPexp_FileSize = FileNum_GetFileSize(AFPexp_FileNumber)

        ReDim AFPexp_FileFieldOffsets100(0)
        ReDim AFPexp_FilePageOffsets(0)
        ReDim AFPexp_FileDocumentOffsets(0)
        ReDim AFPexp_FileFieldIndents(0)
        AFPexp_IsCounting = True
        nextStart = 1
        Do While nextStart <= AFPexp_FileSize
            If Not AFPexp_ReadFileField(AFPexp_FileName, nextStart, fieldType, fieldTypeStr, fieldLen, bytesRead, fieldParam, AFPexp_FileNumber, isChained) Then Exit Do
            If bytesRead < 1 Then Exit Do

            ' Every 100th field offset is kept, for AFPexp_FindFieldNumber and AFPexp_FindFieldOffset.
            If AFPexp_FileFieldCount Mod 100 = 0 Then
                ReDim Preserve AFPexp_FileFieldOffsets100(AFPexp_FileFieldCount \ 100)
                AFPexp_FileFieldOffsets100(AFPexp_FileFieldCount \ 100) = nextStart
            End If

            ' An End field is shown at the level of its Begin field.
            indentChange = 0
            AFPexp_GetFieldExplanation(fieldType, fieldTypeStr, machineCode, explanation, indentChange, nextStart)
            If indentChange < 0 Then indentLevel = Math.Max(0, indentLevel + indentChange)
            ReDim Preserve AFPexp_FileFieldIndents(AFPexp_FileFieldCount)
            AFPexp_FileFieldIndents(AFPexp_FileFieldCount) = Math.Min(indentLevel, 255)
            If indentChange > 0 Then indentLevel = indentLevel + indentChange

            ' A PCL form feed ends its page, which began after the previous form feed (or at the
            ' file's first command).
            If AFPexp_IsPageStart(fieldType, machineCode) Then
                ReDim Preserve AFPexp_FilePageOffsets(AFPexp_FilePageCount)
                AFPexp_FilePageOffsets(AFPexp_FilePageCount) = If(AFPexp_FileTypeString = "PCL", pageStart, nextStart)
                AFPexp_FilePageCount = AFPexp_FilePageCount + 1
                pageStart = nextStart + bytesRead
            End If
            If AFPexp_IsDocumentStart(fieldType, machineCode) Then
                ReDim Preserve AFPexp_FileDocumentOffsets(AFPexp_FileDocumentCount)
                AFPexp_FileDocumentOffsets(AFPexp_FileDocumentCount) = nextStart
                AFPexp_FileDocumentCount = AFPexp_FileDocumentCount + 1
            End If

            AFPexp_FileFieldCount = AFPexp_FileFieldCount + 1
            nextStart = nextStart + bytesRead
            AFPexp_BytesLoaded = nextStart - 1
        Loop
        AFPexp_IsCounting = False

        ' A DMF file lists its pages in its header.
        If AFPexp_FileTypeString = "DMF" Then
            Dim dmfFPs() As Integer = {0}
            modDMF.DMFfile_ReadHeaderInfo(AFPexp_FileName, fieldLen, AFPexp_FilePageOffsets, dmfFPs, AFPexp_FilePageCount, AFPexp_FileNumber)
        End If

        If AFPexp_IsDoingCmdLineExport Then Exit Sub

        frmMain.Text = "AFPexplorer - " & AFPexp_FileTitle
        ' Until a list was saved, its size is the 9 names that AFPexp_Initialize sets.
        If AFPexp_MaxMRU < 1 Then AFPexp_MaxMRU = 9
        ReDim Preserve AFPexp_MRUfileNames(AFPexp_MaxMRU - 1)
        Form_AddMRUitem(AFPexp_MRUfileNames, theFileName)
        Form_SaveMRUList("AFPexplorer", AFPexp_MRUfileNames, AFPexp_MaxMRU)
        AFPexp_UpdateMRUList()
        AFPexp_UpdateFileInfo()

        AFPexp_TopFieldNum = -1
        AFPexp_DisplayFields(0, 1)
        AFPexp_SetCurrField(0, 0)
    End Sub

    Private Function AFPexp_IsPageStart(ByVal fieldType As Integer, ByVal machineCode As String) As Boolean
        Select Case AFPexp_FileTypeString
            Case "AFP" : Return fieldType = &HD3A8AF
            Case "IPDS" : Return fieldType = IPDS_BP
            Case "PCL" : Return machineCode = "PAGE_FF"
        End Select
        Return False
    End Function

    Private Function AFPexp_IsDocumentStart(ByVal fieldType As Integer, ByVal machineCode As String) As Boolean
        Select Case AFPexp_FileTypeString
            Case "AFP" : Return fieldType = &HD3A8A8
            Case "PCL" : Return machineCode = "JOB_Reset"
            Case "DMF" : Return fieldType = -1
        End Select
        Return False
    End Function

    '-------------------------------------------------------------------------------------------------------------------
    ' Procedure : AFPexp_DisplayFields
    ' Purpose   : Fills the field list from field number fieldNum, or from the field at startOffset when fieldNum is -1
    ' Notes     : Row i shows the type (aFTtext, Tag = the type code), the size (aFStext, Tag = the offset and
    '             the chained flag) and the data (aFDtext, Tag = the explanation)
    '-------------------------------------------------------------------------------------------------------------------
    Public Sub AFPexp_DisplayFields(ByVal fieldNum As Integer, Optional ByVal startOffset As Long = -1)
        Dim i As Integer
        Dim offset As Long
        Dim fieldType As Integer, fieldTypeStr As String = "", fieldLen As Integer, bytesRead As Integer
        Dim fieldParam As String = "", isChained As Boolean
        Dim machineCode As String = "", explanation As String = "", indentChange As Integer
        Dim fieldData() As Byte

        If AFPexp_FileName = "" Or AFPexp_FileFieldCount < 1 Or AFPexp_IsDoingCmdLineExport Then Exit Sub

        If fieldNum = -1 Then fieldNum = AFPexp_FindFieldNumber(startOffset)
        If fieldNum > AFPexp_FileFieldCount - 1 Then fieldNum = AFPexp_FileFieldCount - 1
        If fieldNum < 0 Then fieldNum = 0
        If fieldNum = AFPexp_TopFieldNum Then Exit Sub
        If startOffset < 1 Then startOffset = AFPexp_FindFieldOffset(fieldNum)

        ' The rows that fit in the window.
        AFPexp_VisLines = 0
        For i = 0 To AFPexp_MaxLines - 1
            If frmMain.aFTtext(i).Top + frmMain.aFTtext(i).Height > frmMain.Frame1.ClientSize.Height Then Exit For
            AFPexp_VisLines = i + 1
        Next i

        offset = startOffset
        For i = 0 To AFPexp_MaxLines - 1
            If i < AFPexp_VisLines And fieldNum + i < AFPexp_FileFieldCount Then
                AFPexp_ReadFileField(AFPexp_FileName, offset, fieldType, fieldTypeStr, fieldLen, bytesRead, fieldParam, AFPexp_FileNumber, isChained)
                indentChange = 0
                AFPexp_GetFieldExplanation(fieldType, fieldTypeStr, machineCode, explanation, indentChange, offset)
                ReDim fieldData(Math.Max(fieldLen, 1) - 1)
                If fieldLen > 0 Then FileNum_Binary_GetBytes(AFPexp_FileNumber, offset, fieldLen, fieldData)

                frmMain.aFTtext(i).Text = " " & Space(2 * AFPexp_FileFieldIndents(fieldNum + i)) & machineCode
                Select Case AFPexp_FileTypeString
                    Case "AFP" : frmMain.aFTtext(i).Tag = Chr((fieldType >> 16) And &HFF) & Chr((fieldType >> 8) And &HFF) & Chr(fieldType And &HFF)
                    Case "IPDS" : frmMain.aFTtext(i).Tag = Chr((fieldType >> 8) And &HFF) & Chr(fieldType And &HFF)
                    Case "PCL" : frmMain.aFTtext(i).Tag = fieldTypeStr
                    Case Else : frmMain.aFTtext(i).Tag = CStr(fieldType)
                End Select
                frmMain.aFStext(i).Text = " " & CStr(bytesRead)
                frmMain.aFStext(i).Tag = CStr(offset) & " " & CStr(isChained)
                frmMain.aFDtext(i).Text = AFPexp_GetFieldInformation(fieldType, fieldTypeStr, fieldData, fieldLen, fieldParam, frmMain.mnuView_Ebcdic.Checked, isChained)
                frmMain.aFDtext(i).Tag = explanation
                AFPexp_SetFieldColor(machineCode, i)
                offset = offset + bytesRead
            Else
                frmMain.aFTtext(i).Text = "" : frmMain.aFTtext(i).Tag = ""
                frmMain.aFStext(i).Text = "" : frmMain.aFStext(i).Tag = ""
                frmMain.aFDtext(i).Text = "" : frmMain.aFDtext(i).Tag = ""
            End If
        Next i

        AFPexp_TopFieldNum = fieldNum
    End Sub

    '-------------------------------------------------------------------------------------------------------------------
    ' Procedure : AFPexp_SetCurrField / AFPexp_UnsetCurrField
    ' Purpose   : Selects (highlights and focuses) a row and column of the field list and shows its details
    '-------------------------------------------------------------------------------------------------------------------
    Public Sub AFPexp_SetCurrField(ByVal txtIndex As Integer, ByVal txtColumn As Integer)
        If AFPexp_FileName = "" Or AFPexp_FileFieldCount < 1 Or AFPexp_IsDoingCmdLineExport Then Exit Sub
        ' Focusing a row raises its Enter event, which calls back here.
        If AFPexp_IsSettingField Then Exit Sub
        AFPexp_IsSettingField = True

        If txtIndex > AFPexp_VisLines - 1 Then txtIndex = AFPexp_VisLines - 1
        If txtIndex > AFPexp_FileFieldCount - AFPexp_TopFieldNum - 1 Then txtIndex = AFPexp_FileFieldCount - AFPexp_TopFieldNum - 1
        If txtIndex < 0 Then txtIndex = 0
        If txtColumn < 0 Or txtColumn > 2 Then txtColumn = 0

        AFPexp_UnsetCurrField(AFPexp_SelLine, AFPexp_SelColumn)
        AFPexp_SelLine = txtIndex
        AFPexp_SelColumn = txtColumn
        frmMain.aFTtext(txtIndex).BackColor = SystemColors.Highlight
        frmMain.aFStext(txtIndex).BackColor = SystemColors.Highlight
        Select Case txtColumn
            Case 0 : frmMain.aFTtext(txtIndex).Focus()
            Case 1 : frmMain.aFStext(txtIndex).Focus()
            Case 2 : frmMain.aFDtext(txtIndex).Focus()
        End Select

        AFPexp_UpdateFieldInfo(txtIndex)
        Select Case Trim(frmMain.aFTtext(txtIndex).Text)
            Case "BPG", "BIM", "BII", "BMO", "BPS", "BGR", "BBC", "BOC"
                frmMain.btnRender.Visible = (AFPexp_FileTypeString = "AFP")
            Case Else
                frmMain.btnRender.Visible = False
        End Select

        AFPexp_IsSettingField = False
    End Sub

    Public Sub AFPexp_UnsetCurrField(ByVal txtIndex As Integer, ByVal txtColumn As Integer)
        If txtIndex < 0 Or AFPexp_IsDoingCmdLineExport Then Exit Sub
        If txtIndex > UBound(frmMain.aFTtext) Then Exit Sub
        If frmMain.aFTtext(txtIndex) Is Nothing Then Exit Sub
        frmMain.aFTtext(txtIndex).BackColor = frmMain.Label1.BackColor
        frmMain.aFStext(txtIndex).BackColor = frmMain.Label2.BackColor
    End Sub

    '-------------------------------------------------------------------------------------------------------------------
    ' Procedure : ObjRender_AFP_LoadImage
    ' Purpose   : Renders the page or object at afpFileOffset (1-based) into frmRender's picture
    '-------------------------------------------------------------------------------------------------------------------
    Public Sub ObjRender_AFP_LoadImage(ByVal afpFileOffset As Long)
        Dim pgWidth As Integer, pgHeight As Integer, pgDPIx As Integer, pgDPIy As Integer
        Dim objType As Integer, objLen As Integer
        Dim scaledDPIx As Integer, scaledDPIy As Integer

        If AFPexp_FileName = "" Or AFPexp_FileTypeString <> "AFP" Then Exit Sub
        If modConvert_AFP2DC Is Nothing Then modConvert_AFP2DC = New clsConvert_AFP2DC

        modAFP.AFPfile_ReadField(AFPexp_FileName, afpFileOffset, objType, objLen, AFPexp_FileNumber, False)
        modAFP.AFPread_GetPageDimensions(AFPexp_FileName, afpFileOffset, pgWidth, pgHeight, pgDPIx, pgDPIy, , , AFPexp_FileNumber)
        If pgWidth < 1 Or pgHeight < 1 Or pgDPIx < 1 Or pgDPIy < 1 Then Exit Sub

        ' Large pages are drawn at a lower resolution, so the image stays within AFPexp_RenderMaxPixels.
        scaledDPIx = pgDPIx
        scaledDPIy = pgDPIy
        Do While CDbl(pgWidth) * scaledDPIx / pgDPIx * pgHeight * scaledDPIy / pgDPIy > AFPexp_RenderMaxPixels
            scaledDPIx = scaledDPIx \ 2
            scaledDPIy = scaledDPIy \ 2
        Loop
        Dim imgWidth As Integer = CInt(pgWidth * scaledDPIx / pgDPIx)
        Dim imgHeight As Integer = CInt(pgHeight * scaledDPIy / pgDPIy)

        Dim pgImage As New Bitmap(imgWidth, imgHeight, Imaging.PixelFormat.Format24bppRgb)
        modDC.Image_Clear(pgImage, Color.White)
        pgImage.SetResolution(scaledDPIx, scaledDPIy)
        modConvert_AFP2DC.Convert_AFPtoImage(AFPexp_FileName, pgImage, afpFileOffset, imgWidth, imgHeight, scaledDPIx, scaledDPIy, 0, 0, AFPexp_FilePath, objType, -1, AFPexp_FileNumber)

        AFPexp_RenderOffset = afpFileOffset
        AFPexp_RenderTrueDPIx = pgDPIx
        AFPexp_RenderTrueDPIy = pgDPIy
        AFPexp_RenderScaledDPIx = scaledDPIx
        AFPexp_RenderScaledDPIy = scaledDPIy
        AFPexp_RenderSize = New Size(imgWidth, imgHeight)
        AFPexp_RenderZoomPct = 100
        If Not frmRender.PictureBox1.Image Is Nothing Then frmRender.PictureBox1.Image.Dispose()
        frmRender.PictureBox1.Image = pgImage
    End Sub

    '-------------------------------------------------------------------------------------------------------------------
    ' Procedure : AFPfile_AddEmptyField
    ' Purpose   : Writes outFileName as the AFP file with a new, zero-filled field of fieldType and fieldDataLength data
    '             bytes inserted before the field at insertOffset (1-based); with or without the 5A carriage control and
    '             a CR LF after it
    '-------------------------------------------------------------------------------------------------------------------
    Public Function AFPfile_AddEmptyField(ByVal afpFileName As String, ByVal insertOffset As Long, ByVal fieldType As Integer, ByVal fieldDataLength As Integer, ByVal addX5A As Boolean, ByVal addCrLf As Boolean, ByVal outFileName As String) As Boolean
        Dim fieldLength As Integer = 8 + fieldDataLength
        Dim newField As New List(Of Byte)

        If insertOffset < 1 Or fieldDataLength < 0 Or fieldLength > 32767 Then Return False
        newField.AddRange(modAFP.AFP_BuildField_Bytes(fieldType, New Byte(fieldDataLength - 1) {}))
        If Not addX5A Then newField.RemoveAt(0)
        If addCrLf Then newField.AddRange({13, 10})

        Try
            FileNum_CopyFileWithInsert(afpFileName, insertOffset, newField.ToArray(), outFileName)
        Catch ex As Exception
            Return False
        End Try
        Return True
    End Function

    '-------------------------------------------------------------------------------------------------------------------
    ' Procedure : AFPexp_ConvertHexToLong
    ' Purpose   : Converts string containing hex values to a long integer
    ' Notes     :
    ' History   : 02/96, Created
    '-------------------------------------------------------------------------------------------------------------------
    Public Function AFPexp_ConvertHexToLong(inpHexStr As String) As Integer
        Dim tmpFirst As Byte
        Dim tmpSecond As Byte
        Dim tmpByte As Integer
        Dim tmpAscVal As Integer
        Dim inpHexStrLen As Integer
        Dim i, powerCount As Integer
        Dim tmpLong As Integer

        inpHexStr = UCase(inpHexStr)

        inpHexStrLen = Len(inpHexStr)
        powerCount = 0
        tmpLong = 0

        ' Digits are taken in pairs from the right, each pair worth a power of 256. For example,
        ' "0A1B" gives 27 + 10 * 256 = 2587. With an odd length, the leftmost digit is never read,
        ' so "ABC" gives 188.
        For i = inpHexStrLen - 1 To 1 Step -2

            tmpAscVal = Asc(Mid(inpHexStr, i, 1))
            ' After UCase, codes above 64 are letters, and subtracting 55 maps "A" (65) to 10 and
            ' "F" (70) to 15.
            If tmpAscVal > 64 Then
                ' Hex is [a,b,c,d,e,f]
                tmpFirst = tmpAscVal - 55

            Else
                ' Hex is [0..9]
                tmpFirst = Val(Mid(inpHexStr, i, 1))

            End If

            tmpAscVal = Asc(Mid(inpHexStr, i + 1, 1))
            If tmpAscVal > 64 Then
                ' Hex is [a,b,c,d,e,f]
                tmpSecond = tmpAscVal - 55

            Else
                ' Hex is [0..9]
                tmpSecond = Val(Mid(inpHexStr, i + 1, 1))

            End If

            ' Calculate ASCII code from tmpFirst and tmpSecond values
            tmpByte = tmpFirst * 16 + tmpSecond

            ' Add tmpByte to tmpLong
            tmpLong = tmpLong + tmpByte * 256 ^ powerCount
            powerCount = powerCount + 1

        Next i

        ' Return the converted long integer
        AFPexp_ConvertHexToLong = tmpLong

    End Function

    '-------------------------------------------------------------------------------------------------------------------
    ' Procedure : AFPexp_Initialize
    ' Purpose   : Initializes global variables and structures
    ' Notes     :
    ' History   : 02/96, Created
    '-------------------------------------------------------------------------------------------------------------------
    Public Sub AFPexp_Initialize()
        Dim i, j, numTitles, numExports As Integer
        Dim fieldShortDesc As String
        Dim fieldLongDesc As String
        Dim titleDesc() As String
        Dim exportNames() As String
        Dim titleNumber() As Integer

        If My.Application.CommandLineArgs.Count > 1 Then
            If UCase(Trim(My.Application.CommandLineArgs.Item(1))) = "/EXPORTFIELDS" Then
                AFPexp_IsDoingCmdLineExport = True
                j = 0
                fieldShortDesc = ""
                fieldLongDesc = ""

                ' Open file for processing
                AFPexp_OpenFile(My.Application.CommandLineArgs.Item(0))

                ' First build table with all possible field descriptions
                ReDim titleDesc(0)
                numTitles = 0
                For i = &HD30000 To &HD40000
                    Call AFPexp_GetFieldExplanation(i, "", fieldShortDesc, fieldLongDesc, 0, 0)
                    If fieldLongDesc <> "" Then
                        ReDim Preserve titleDesc(numTitles)
                        titleDesc(numTitles) = fieldShortDesc & Chr(9) & "(" & fieldLongDesc & ")" & Space(100) & i
                        numTitles = numTitles + 1
                    End If
                Next i

                ' Then, for each type we want to export, extract values from the AFP file
                ReDim exportNames(0)
                ReDim titleNumber(0)
                numExports = 0
                For j = 0 To numTitles - 1

                    For i = 2 To My.Application.CommandLineArgs.Count - 1 'For each desired structured field
                        ' The tab after the argument matches the name only where it is followed by
                        ' the tab that ends the short description. Exit For adds each title at
                        ' most once, and exports follow title-table order, not argument order.
                        If InStr(1, titleDesc(j), My.Application.CommandLineArgs.Item(i) & Chr(9)) Then 'See if the field is wanted
                            ReDim Preserve exportNames(numExports)
                            ReDim Preserve titleNumber(numExports)
                            titleNumber(numExports) = Val(Trim(Right(titleDesc(j), 20)))
                            exportNames(numExports) = My.Application.CommandLineArgs.Item(i)
                            numExports = numExports + 1
                            Exit For
                        End If
                    Next i

                Next j

                ' Finally, save to the TXT formatted file
                Call AFPexp_SaveAsText(AFPexp_FileName & ".TXT", -1, 999999999, True, True, titleNumber, numExports)

                End
            End If
        End If

        ' -1 marks no top line before any file is loaded. AFPexp_CloseFile resets it to 0 instead.
        AFPexp_TopFieldNum = -1
        AFPexp_IsProcessing = False
        AFPexp_IsCounting = False
        AFPexp_IsScrolling = False
        AFPexp_MouseScrolling = False

        ' Set backColor of current form to color of top window labels
        frmMain.BackColor = frmMain.Label1.BackColor
        frmMain.Frame1.BackColor = frmMain.Label1.BackColor
        frmMain.Frame2.BackColor = frmMain.Label1.BackColor

        ' Get height, spacing for line in AFP window
        AFPexp_NormalLineHeight = frmMain.HLabel3.Height
        ' Spacing is 10% over the line height and is rounded when stored as Integer. For example,
        ' a height of 13 gives 14.3, which is stored as 14.
        AFPexp_NormalLineSpacing = AFPexp_NormalLineHeight * 1.1

        ' Get the number of lines that will fit in the AFP script window
        AFPexp_MaxLines = CInt(System.Windows.Forms.Screen.PrimaryScreen.WorkingArea.Height / AFPexp_NormalLineSpacing) - 1

        ' Initialize text display areas in the AFP window
        ReDim frmMain.aFDtext(AFPexp_MaxLines - 1)
        ReDim frmMain.aFStext(AFPexp_MaxLines - 1)
        ReDim frmMain.aFTtext(AFPexp_MaxLines - 1)

        ' Expand the vertical scroll window
        frmMain.HLabel3.Width = frmMain.Frame1.Width - frmMain.HLabel3.Left - frmMain.scrollLabel.Width

        For i = 0 To AFPexp_MaxLines - 1
            frmMain.aFTtext(i) = New System.Windows.Forms.TextBox()
            With frmMain.aFTtext(i)
                ' Set control properties
                .Multiline = True
                .WordWrap = False
                .ReadOnly = True
                .Width = frmMain.HLabel1.Width
                .Height = AFPexp_NormalLineHeight
                ' Each row sits one line spacing below the previous one, starting just under its
                ' column header label.
                .Top = i * AFPexp_NormalLineSpacing + frmMain.HLabel1.Top + frmMain.HLabel1.Height + 1
                .Left = frmMain.HLabel1.Left
                .Font = New Font("Tahoma", 8, FontStyle.Bold)
                .BackColor = frmMain.Label1.BackColor
                .ForeColor = Color.White
                .Cursor = Cursors.Arrow
                .Visible = True
                .BorderStyle = BorderStyle.None
                ' TabIndex i * 3 + column gives a tab order of FT, FS, FD across each row before
                ' the next row.
                .TabIndex = i * 3 + 0
                ' Name holds the row index as text.
                .Name = i
                .ContextMenuStrip = frmMain.ContextMenuStrip1
                .Anchor = frmMain.HLabel1.Anchor

                ' Add item to control array
                frmMain.Frame1.Controls.Add(frmMain.aFTtext(i))

            End With

            frmMain.aFStext(i) = New System.Windows.Forms.TextBox()
            With frmMain.aFStext(i)
                ' Set control properties
                .Multiline = True
                .WordWrap = False
                .ReadOnly = True
                .Width = frmMain.HLabel2.Width
                .Height = AFPexp_NormalLineHeight
                .Top = i * AFPexp_NormalLineSpacing + frmMain.HLabel2.Top + frmMain.HLabel2.Height + 1
                .Left = frmMain.HLabel2.Left
                .Font = New Font("Tahoma", 8, FontStyle.Regular)
                .BackColor = frmMain.Label2.BackColor
                .ForeColor = Color.White
                .Cursor = Cursors.Arrow
                .Visible = True
                .BorderStyle = BorderStyle.None
                .TabIndex = i * 3 + 1
                .Name = i
                .ContextMenuStrip = frmMain.ContextMenuStrip1
                .Anchor = frmMain.HLabel2.Anchor

                ' Add item to control array
                frmMain.Frame1.Controls.Add(frmMain.aFStext(i))

            End With

            frmMain.aFDtext(i) = New System.Windows.Forms.TextBox()
            With frmMain.aFDtext(i)
                ' Set control properties
                .Multiline = True
                .WordWrap = False
                .ReadOnly = True
                .Width = frmMain.HLabel3.Width
                .Height = AFPexp_NormalLineHeight
                .Top = i * AFPexp_NormalLineSpacing + frmMain.HLabel3.Top + frmMain.HLabel3.Height + 1
                .Left = frmMain.HLabel3.Left
                .Font = New Font("Tahoma", 8, FontStyle.Regular)
                .BackColor = frmMain.Label3.BackColor
                .ForeColor = Color.White
                .Cursor = Cursors.Arrow
                .TabIndex = i * 3 + 2
                .Visible = True
                .BorderStyle = BorderStyle.None
                .Name = i
                .ContextMenuStrip = frmMain.ContextMenuStrip1
                .Anchor = frmMain.HLabel3.Anchor

                ' Add item to control array
                frmMain.Frame1.Controls.Add(frmMain.aFDtext(i))

            End With

            frmMain.aFTtext(i).ScrollBars = ScrollBars.None
            frmMain.aFStext(i).ScrollBars = ScrollBars.None
            frmMain.aFDtext(i).ScrollBars = ScrollBars.None

            ' Set up standard event handlers for textbox objects
            AddHandler frmMain.aFTtext(i).Enter, AddressOf frmMain.HandleEvent_FTtext_Enter
            AddHandler frmMain.aFTtext(i).KeyDown, AddressOf frmMain.HandleEvent_FTtext_KeyDown
            AddHandler frmMain.aFTtext(i).KeyUp, AddressOf frmMain.HandleEvent_FTtext_KeyUp
            AddHandler frmMain.aFTtext(i).MouseDown, AddressOf frmMain.HandleEvent_FTtext_MouseDown
            frmMain.aFTtext(i).AllowDrop = True
            AddHandler frmMain.aFTtext(i).DragEnter, AddressOf frmMain.HandleEvent_FrmMain_DragEnter
            AddHandler frmMain.aFTtext(i).DragDrop, AddressOf frmMain.HandleEvent_FrmMain_DragDrop

            AddHandler frmMain.aFStext(i).Enter, AddressOf frmMain.HandleEvent_FStext_Enter
            AddHandler frmMain.aFStext(i).KeyDown, AddressOf frmMain.HandleEvent_FStext_KeyDown
            AddHandler frmMain.aFStext(i).KeyUp, AddressOf frmMain.HandleEvent_FStext_KeyUp
            AddHandler frmMain.aFStext(i).MouseDown, AddressOf frmMain.HandleEvent_FStext_MouseDown
            frmMain.aFStext(i).AllowDrop = True
            AddHandler frmMain.aFStext(i).DragEnter, AddressOf frmMain.HandleEvent_FrmMain_DragEnter
            AddHandler frmMain.aFStext(i).DragDrop, AddressOf frmMain.HandleEvent_FrmMain_DragDrop

            AddHandler frmMain.aFDtext(i).Enter, AddressOf frmMain.HandleEvent_FDtext_Enter
            AddHandler frmMain.aFDtext(i).KeyDown, AddressOf frmMain.HandleEvent_FDtext_KeyDown
            AddHandler frmMain.aFDtext(i).KeyUp, AddressOf frmMain.HandleEvent_FDtext_KeyUp
            frmMain.aFDtext(i).AllowDrop = True
            AddHandler frmMain.aFDtext(i).DragEnter, AddressOf frmMain.HandleEvent_FrmMain_DragEnter
            AddHandler frmMain.aFDtext(i).DragDrop, AddressOf frmMain.HandleEvent_FrmMain_DragDrop

            ' All three columns share the same wheel handler, so scrolling over any column behaves
            ' alike.
            AddHandler frmMain.aFTtext(i).MouseWheel, AddressOf frmMain.HandleEvent_FTtext_MouseWheel
            AddHandler frmMain.aFStext(i).MouseWheel, AddressOf frmMain.HandleEvent_FTtext_MouseWheel
            AddHandler frmMain.aFDtext(i).MouseWheel, AddressOf frmMain.HandleEvent_FTtext_MouseWheel

        Next i

        ' Set the normal font and scroll window line heights and spacings
        AFPexp_NormalLineHeight = VB6.PixelsToTwipsY(frmMain.HLabel3.Height)
        AFPexp_NormalLineSpacing = AFPexp_NormalLineHeight * 1.1

        ' Set the maximum number of MRU file names allowed
        AFPexp_MaxMRU = 9

        ' Restore the MRU list
        Call Form_RestoreMRUList("AFPexplorer", AFPexp_MRUfileNames, AFPexp_MaxMRU)

        ' Update the file menu MRU list with saved file names
        AFPexp_UpdateMRUList()

        ' Come up invisible...
        frmAbout.Hide()

        ' Position the application window
        Call Form_RestorePosition(frmMain, "AFPexplorer", True, True, True, "")

        ' If a file was specified on the command line, display window and open file
        If My.Application.CommandLineArgs.Count > 0 Then
            frmMain.Show()
            AFPexp_OpenFile(My.Application.CommandLineArgs.Item(0))
        End If

        frmMain.BringToFront()

    End Sub

    '-------------------------------------------------------------------------------------------------------------------
    ' Procedure : AFPexp_FindFieldNumber
    ' Purpose   : Finds the structured field number for the field offset passed
    ' Notes     :
    ' History   : 02/96, Created
    '-------------------------------------------------------------------------------------------------------------------
    Public Function AFPexp_FindFieldNumber(fieldOffset As Long) As Integer
        Dim i, ii As Integer
        Dim fieldLen As Integer
        Dim fndField, lastFieldOffset As Long
        Dim setOffset, fileNumber As Long
        Dim tid As Integer

        ' Start by assuming that the field is last field in the file
        AFPexp_FindFieldNumber = -1

        ' fileNumber carries the open file handle into AFPexp_ReadFileField. It takes the same
        ' argument position that AFPexp_FindFieldOffset fills with the handle, not an offset.
        fileNumber = AFPexp_FileNumber

        ' Since the preceding function tried to load the offset, it must be here
        For i = 0 To UBound(AFPexp_FileFieldOffsets100)

            ' Does the offset value exceed the field offset?
            If AFPexp_FileFieldOffsets100(i) > fieldOffset Then

                ' Yes, the field was found! Set beginning offset for searching
                setOffset = AFPexp_FileFieldOffsets100(i - 1)

                ' Find exact number within the 100-field range. Step 100 checks the next range's
                ' start, which holds the range's last field to its end.
                For ii = 0 To 100

                    ' Are we past the offset yet? The field before is the one holding it
                    If setOffset > fieldOffset Then

                        ' Yes, then return the field number
                        AFPexp_FindFieldNumber = (i - 1) * 100 + (ii - 1)

                        GoTo ExitFindFieldNumber

                    End If

                    ' The field at setOffset is read only for its length, so that setOffset steps
                    ' from one field start to the next.
                    Call AFPexp_ReadFileField(AFPexp_FileName, setOffset, 0, "", tid, fieldLen, "", fileNumber, False)

                    ' Move on to next offset
                    lastFieldOffset = setOffset
                    setOffset = setOffset + fieldLen

                Next ii

                ' Are we past the end of the file yet?
                If setOffset > AFPexp_BytesLoaded Then
                    ' Yes...don't go looking any furthur other than last field read from file, so exit.
                    GoTo ExitFindFieldNumber

                End If

            End If

            ' Not found yet, so store this offset as previous offset
            fndField = AFPexp_FileFieldOffsets100(i)

        Next i

        ' Field wasn't found at a 100-line offset, so check for last group of fields read
        If fieldOffset >= AFPexp_FileFieldOffsets100(UBound(AFPexp_FileFieldOffsets100)) Then

            ' Found here...now find exact number
            setOffset = AFPexp_FileFieldOffsets100(UBound(AFPexp_FileFieldOffsets100))
            For ii = 0 To 100

                ' Are we past the offset yet?
                If setOffset > fieldOffset Then
                    ' Yes, set the return number as last
                    AFPexp_FindFieldNumber = (i - 1) * 100 + (ii - 1)

                    Exit For
                End If

                Call AFPexp_ReadFileField(AFPexp_FileName, setOffset, 0, "", tid, fieldLen, "", fileNumber, False)

                ' Move on to next offset
                lastFieldOffset = setOffset
                setOffset = setOffset + fieldLen

            Next ii

        End If

ExitFindFieldNumber:

    End Function

    '-------------------------------------------------------------------------------------------------------------------
    ' Procedure : AFPexp_FindFieldOffset
    ' Purpose   : Finds the offset for structured field number passed
    ' Notes     :
    ' History   : 02/96, Created
    '-------------------------------------------------------------------------------------------------------------------
    Public Function AFPexp_FindFieldOffset(fieldNum As Integer) As Long
        Dim i As Integer
        Dim tmpRetOffsetIncrement As Integer
        Dim tmpStartNum As Integer
        Dim tmpListOffset As Integer
        Dim tmpFieldOffset As Long
        Dim tmpFileNumber As Long
        Dim tmpRetFieldLen As Integer

        ' With no file open the function returns its default of 0.
        If AFPexp_FileName = "" Then
            Exit Function
        End If

        ' Entry k of AFPexp_FileFieldOffsets100 holds the start of field k*100. For example, field
        ' 250 starts from entry 2 and steps forward over 50 fields.
        tmpStartNum = fieldNum \ 100
        tmpListOffset = fieldNum Mod 100

        tmpFieldOffset = AFPexp_FileFieldOffsets100(tmpStartNum)
        tmpFileNumber = AFPexp_FileNumber

        ' The loop exits on i = tmpListOffset before reading, so exactly tmpListOffset fields are
        ' read. A field number that is a multiple of 100 returns the table entry with no reads.
        For i = 0 To tmpListOffset
            If i = tmpListOffset Then
                Exit For
            End If

            Call AFPexp_ReadFileField(AFPexp_FileName, tmpFieldOffset, 0, "", tmpRetFieldLen, tmpRetOffsetIncrement, "", tmpFileNumber, False)

            tmpFieldOffset = tmpFieldOffset + tmpRetOffsetIncrement

        Next i

        AFPexp_FindFieldOffset = tmpFieldOffset

    End Function

    '-------------------------------------------------------------------------------------------------------------------
    ' Procedure : AFPexp_FindFieldPageNumber
    ' Purpose   : Finds the page number for the field offset passed
    ' Notes     :
    ' History   : 02/96, Created
    '-------------------------------------------------------------------------------------------------------------------
    Public Function AFPexp_FindFieldPageNumber(fieldOffset As Long) As Integer
        Dim i As Integer

        AFPexp_FindFieldPageNumber = 0

        ' The search starts from whichever end of the page table is likely nearer the offset. The
        ' first half of the loaded bytes is searched forward, the rest backward.
        If fieldOffset <= AFPexp_BytesLoaded / 2# Then
            AFPexp_FindFieldPageNumber = AFPexp_FilePageCount
            For i = 0 To AFPexp_FilePageCount - 1
                ' The first page starting after the offset gives i, which is the 1-based number of
                ' the page holding the offset. For example, with page starts 0, 500, 900, offset
                ' 600 gives 2.
                If AFPexp_FilePageOffsets(i) > fieldOffset Then
                    AFPexp_FindFieldPageNumber = i
                    Exit For
                End If
            Next i
        Else
            For i = AFPexp_FilePageCount - 1 To 0 Step -1
                ' The last page starting at or before the offset is 0-based page i, so i + 1 is
                ' its 1-based number. For example, with starts 0, 500, 900, offset 600 stops at i
                ' = 1 and gives 2.
                If AFPexp_FilePageOffsets(i) <= fieldOffset Then
                    AFPexp_FindFieldPageNumber = i + 1
                    Exit For
                End If
            Next i
        End If

    End Function

End Module
