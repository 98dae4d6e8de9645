' Fills the main form's field-info panel from the selected row's text boxes, refreshes the
' status-strip labels and rebuilds the Recent Files menu. Field info reads the text and tags of
' the size, type and description boxes of one visible row. The panel shows AFPexp_TopFieldNum plus
' that row as the field index. Each recent-file menu item keeps its full path in Tag, and a click
' passes that path to AFPexp_OpenFile. Two structures hold a font and its per-character metrics.
Option Strict Off
Option Explicit On

Imports Microsoft.VisualBasic.Compatibility

Partial Module modAFPexplorer

#Region "Font Manipulator"
    ''' <summary>
    ''' Per-character record. Offset is a Long while the other metrics are Integers, and
    ''' charIsInvalid lets a character stay in the array while being flagged.
    ''' </summary>
    Public Structure AFPexp_AFPchar
        Dim aSpace As Integer
        Dim bSpace As Integer
        Dim cSpace As Integer
        Dim BLoffset As Integer
        Dim Increment As Integer
        Dim Offset As Long
        Dim BitsPerRow As Integer
        Dim NumRows As Integer
        Dim NumCols As Integer
        Dim CharName As String
        Dim Ascender As Integer
        Dim Descender As Integer
        Dim charIsInvalid As Boolean
    End Structure
    ''' <summary>
    ''' Font record. fntChars starts as Nothing, so code that fills it must ReDim it, presumably to
    ''' fntNumChars entries.
    ''' </summary>
    Public Structure AFPexp_AFPfont
        Dim fntResNameEBC As String
        Dim fntResNameASC As String
        Dim fntFaceName As String
        Dim fntPointSize As Double
        Dim fntNumChars As Integer
        Dim fntDPIx As Integer
        Dim fntDPIy As Integer
        Dim defCharName As String
        Dim defCharCodePoint As Integer
        Dim SpcCharName As String
        Dim SpcCharCodePoint As Integer
        Dim ULpos As Integer
        Dim ULwidth As Integer
        Dim maxWidth As Integer
        Dim maxHeight As Integer
        Dim fntChars() As AFPexp_AFPchar
    End Structure
#End Region

#Region "AFP Explorer State Variables"
#End Region

#Region "AFPexp Field Editor"
    ''' <summary>
    ''' txboxIndex is a row in the control arrays aFStext, aFTtext and aFDtext, which must all hold
    ''' that index.
    ''' </summary>
    Public Sub AFPexp_UpdateFieldInfo(ByVal txboxIndex As Integer)
        Dim thisType As Integer
        Dim thisId As Integer
        Dim thisSeq As Integer
        Dim sId As String
        Dim sSeq As String
        Dim sType As String

        ' With no file loaded, every panel field is blanked.
        If Len(AFPexp_FileName) = 0 Then
            My.Forms.frmMain.fiTextSize.Text = ""
            My.Forms.frmMain.fiTextOffset.Text = ""
            My.Forms.frmMain.fiTextType.Text = ""
            My.Forms.frmMain.fiTextCode.Text = ""
            My.Forms.frmMain.fiTextCode2.Text = ""
            My.Forms.frmMain.fiTextOnPage.Text = ""
            My.Forms.frmMain.fiLabelDesc.Text = ""
            My.Forms.frmMain.fiTextChained.Text = ""
            My.Forms.frmMain.fiTextIndex.Text = ""

        Else
            ' Mid drops the first character, and Val reads the leading number, so " 1234" shows as
            ' "1,234".
            My.Forms.frmMain.fiTextSize.Text = Format(Val(Mid(My.Forms.frmMain.aFStext(txboxIndex).Text, 2)), "###,###,##0")
            ' The size tag starts with a 1-based position, shown 0-based: tag "101" gives "100".
            ' Val stops at the first non-numeric text, so the TRUE flag tested below does not
            ' change the number.
            My.Forms.frmMain.fiTextOffset.Text = Format(Val(My.Forms.frmMain.aFStext(txboxIndex).Tag) - 1, "###,###,##0")
            My.Forms.frmMain.fiTextType.Text = Mid(My.Forms.frmMain.aFTtext(txboxIndex).Text, 2)
            ' Adds the row to the top field number, so row 3 under top field 500 shows 503.
            My.Forms.frmMain.fiTextIndex.Text = Format(AFPexp_TopFieldNum + txboxIndex, "###,###,##0")

            If Len(My.Forms.frmMain.aFTtext(txboxIndex).Tag) = 0 Then
                My.Forms.frmMain.fiTextCode.Text = ""
                My.Forms.frmMain.fiTextCode2.Text = ""
            Else
                Select Case AFPexp_FileTypeString
                    Case "AFP"
                        ' The first three tag characters are type, id and sequence. Each is shown
                        ' as its Asc code in decimal and in hex.
                        thisType = Asc(Mid(My.Forms.frmMain.aFTtext(txboxIndex).Tag, 1, 1))
                        thisId = Asc(Mid(My.Forms.frmMain.aFTtext(txboxIndex).Tag, 2, 1))
                        thisSeq = Asc(Mid(My.Forms.frmMain.aFTtext(txboxIndex).Tag, 3, 1))
                        sType = Hex(thisType)
                        sId = Hex(thisId)
                        sSeq = Hex(thisSeq)
                        ' Hex has no leading zero, so 10 becomes "A" and is padded to "0A" to keep
                        ' two digits per byte.
                        If Len(sType) = 1 Then sType = "0" & sType
                        If Len(sId) = 1 Then sId = "0" & sId
                        If Len(sSeq) = 1 Then sSeq = "0" & sSeq

                        My.Forms.frmMain.fiTextCode.Text = thisType & " " & thisId & " " & thisSeq
                        My.Forms.frmMain.fiTextCode2.Text = sType & " " & sId & " " & sSeq

                        ' InStr ignores case here and returns a position. Any nonzero result
                        ' counts as True under Option Strict Off.
                        If InStr(My.Forms.frmMain.aFStext(txboxIndex).Tag.ToString, "TRUE", CompareMethod.Text) Then
                            My.Forms.frmMain.fiTextChained.Text = "YES"
                        Else
                            My.Forms.frmMain.fiTextChained.Text = "NO"
                        End If

                    ' IPDS tags hold only id and sequence. fiTextChained is set only in the AFP
                    ' branch, so for other types it keeps its earlier value.
                    Case "IPDS"
                        thisId = Asc(Mid(My.Forms.frmMain.aFTtext(txboxIndex).Tag, 1, 1))
                        thisSeq = Asc(Mid(My.Forms.frmMain.aFTtext(txboxIndex).Tag, 2, 1))
                        sId = Hex(thisId)
                        sSeq = Hex(thisSeq)
                        If Len(sId) = 1 Then sId = "0" & sId
                        If Len(sSeq) = 1 Then sSeq = "0" & sSeq
                        My.Forms.frmMain.fiTextCode.Text = thisId & " " & thisSeq
                        My.Forms.frmMain.fiTextCode2.Text = sId & " " & sSeq

                    ' PCL and DMF tags are shown as they are, with no hex form.
                    Case "PCL"
                        My.Forms.frmMain.fiTextCode.Text = My.Forms.frmMain.aFTtext(txboxIndex).Tag
                        My.Forms.frmMain.fiTextCode2.Text = ""

                    Case "DMF"
                        My.Forms.frmMain.fiTextCode.Text = My.Forms.frmMain.aFTtext(txboxIndex).Tag
                        My.Forms.frmMain.fiTextCode2.Text = ""

                End Select

            End If

            ' The page number is looked up from the same position held in the size tag.
            My.Forms.frmMain.fiTextOnPage.Text = AFPexp_FindFieldPageNumber(Val(My.Forms.frmMain.aFStext(txboxIndex).Tag))
            My.Forms.frmMain.fiLabelDesc.Text = My.Forms.frmMain.aFDtext(txboxIndex).Tag
        End If
    End Sub
#End Region

#Region "AFP file info in status strip"
    Public Sub AFPexp_UpdateFileInfo()
        If AFPexp_IsCounting Then
            ' The percentage is bytes loaded over file size: 512 of 2048 gives "25% - Loading...".
            My.Forms.frmMain.fnText.Text = Format(AFPexp_BytesLoaded / AFPexp_FileSize * 100, "##0") & "% - Loading..."
        Else
            My.Forms.frmMain.fnText.Text = AFPexp_FileTitle
        End If

        My.Forms.frmMain.Label4.Text = " Pages:  " & Format(AFPexp_FilePageCount, "###,###,##0")
        My.Forms.frmMain.Label7.Text = " Fields:  " & Format(AFPexp_FileFieldCount, "###,###,##0")
        My.Forms.frmMain.Label5.Text = " Documents:  " & Format(AFPexp_FileDocumentCount, "###,###,##0")
        ' Refresh repaints at once, so the labels update even while a long load keeps the form
        ' busy.
        My.Forms.frmMain.Refresh()
    End Sub
#End Region

#Region "Most-Recently-Used File list"
    ''' <summary>
    ''' One handler serves every recent-file item. The path comes from the clicked item's Tag, not
    ''' from its label.
    ''' </summary>
    Private Sub AFPexp_Handlers_OpenRecent(sender As Object, e As EventArgs)
        Dim mnuItem As ToolStripItem = sender
        Dim fname As String

        fname = mnuItem.Tag.ToString

        AFPexp_OpenFile(fname)

    End Sub
    Public Sub AFPexp_UpdateMRUList()
        Dim i As Integer
        Dim j As Integer
        Dim mnuNext As ToolStripItem
        Dim fname As String
        Dim mnuLabel As String
        Dim endChar As String

        ' Reloads the saved list, then clears the menu so repeated calls don't duplicate items.
        Form_RestoreMRUList("AFPexplorer", AFPexp_MRUfileNames, AFPexp_MaxMRU)
        My.Forms.frmMain.mnuRecentFiles.DropDownItems.Clear()
        For i = 0 To AFPexp_MaxMRU - 1
            If AFPexp_MRUfileNames(i) <> "" Then
                ' Only the part after the last backslash is shown. A path with no backslash makes
                ' InStrRev return 0, so the whole string is used.
                fname = Mid(AFPexp_MRUfileNames(i), InStrRev(AFPexp_MRUfileNames(i), "\") + 1)
                ' Str gives a leading space that Trim removes. j counts only non-empty entries, so
                ' numbering has no gaps.
                mnuLabel = Trim(Str(j + 1))
                endChar = Right(mnuLabel, 1)
                ' Puts "&" before the last digit: "1" becomes "&1" and "12" becomes "1&2", so the
                ' final digit is the menu accelerator.
                Mid(mnuLabel, Len(mnuLabel), 1) = "&"
                mnuLabel = mnuLabel & endChar

                mnuNext = My.Forms.frmMain.mnuRecentFiles.DropDownItems.Add(mnuLabel & "   " & fname)
                mnuNext.Visible = True
                mnuNext.Tag = AFPexp_MRUfileNames(i)
                ' Each new item gets the handler. The items cleared above are dropped with their
                ' handlers.
                AddHandler mnuNext.Click, AddressOf AFPexp_Handlers_OpenRecent
                j = j + 1
            End If
        Next
    End Sub
#End Region


End Module
