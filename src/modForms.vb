''' <summary>
''' Helpers for WinForms list boxes, text boxes and forms. Some adjust list box selection and
''' scrolling, or append lines to a text box with an optional length cap. Others keep a
''' most-recently-used file list and a form's last position in per-program settings through
''' GetSetting/SaveSetting, under sections named "MRUList" and "[name_]LastPosition".
''' Form_AddMRUitem changes the array in memory, and Form_SaveMRUList and Form_RestoreMRUList move
''' it to and from settings. The drawing helpers paint onto the Graphics from a Paint event and
''' dispose the brushes they create.
''' </summary>
Module modForms
    ''' <summary>
    ''' Clears the current selection first, so afterwards only the first selCount indices in
    ''' selItems are selected; selItems must hold at least selCount entries.
    ''' </summary>
    Public Function ListBox_SetSelectedItemArray(inpListBox As ListBox, ByRef selItems() As Integer, selCount As Integer) As Boolean
        Dim lngI As Integer
        inpListBox.ClearSelected()
        For lngI = 0 To selCount - 1
            inpListBox.SetSelected(selItems(lngI), True)
        Next
        Return True
    End Function
    Public Function ListBox_GetSelectedItemArray(inpLBox As ListBox, ByRef selItems() As Integer, ByRef selCount As Integer) As Boolean
        Dim lngI As Integer
        Dim lngJ As Integer
        ' Resetting to one element means callers get a valid array even when nothing is selected
        ' and selCount comes back 0.
        ReDim selItems(0)
        selCount = inpLBox.SelectedItems.Count
        If selCount = 0 Then
            Return True
        ElseIf selCount = -1 Then
            lngJ = inpLBox.SelectedIndex
            If lngJ > -1 Then
                selCount = 1
                Return True
            Else
                selCount = 0
                Return False
            End If
        End If
        ' Sized to the selection count so that entry k holds the k-th selected index, in the order
        ' SelectedIndices reports them.
        ReDim selItems(selCount - 1)
        For lngI = 0 To selCount - 1
            selItems(lngI) = inpLBox.SelectedIndices(lngI)
        Next
        Return True
    End Function
    Public Function ListBox_GetFirstVisibleIndex(inpLBox As ListBox) As Integer
        Return inpLBox.TopIndex
    End Function
    Public Function ListBox_SetFirstVisibleIndex(inpLBox As ListBox, itemIndex As Integer) As Integer
        inpLBox.TopIndex = itemIndex
    End Function
    ''' <summary>
    ''' Clears first so the list ends with exactly one selected item, even in a multi-select list
    ''' box.
    ''' </summary>
    Public Function ListBox_SetSelectedItem(inpLBox As ListBox, itemIndex As Integer) As Integer
        inpLBox.ClearSelected()
        inpLBox.SetSelected(itemIndex, True)
    End Function
    Public Sub TextBox_SelectAll(ByVal inpTextBox As TextBox, Optional ByVal scrollToBottom As Boolean = False)
        inpTextBox.SelectAll()
        If scrollToBottom Then
            inpTextBox.ScrollToCaret()
        End If
    End Sub
    ''' <summary>
    ''' Appends newText as a new line. A leading CRLF on newText is dropped, since one is already
    ''' added when the box's text does not end in CRLF. When TxtBoxMaxLength is non-zero, older text
    ''' is cut from the front to bring the length down toward that limit.
    ''' </summary>
    Public Sub TextBox_AddLine(ByVal inpTextBox As TextBox, ByVal newText As String, Optional ByVal scrollToBottom As Boolean = True, Optional ByVal TxtBoxMaxLength As Integer = 0)
        Dim txtLen As Integer
        Dim tmpText As String
        Dim lngI As Integer
        Dim newTextLen As Integer
        tmpText = inpTextBox.Text
        txtLen = Len(tmpText)
        If txtLen > 0 Then
            If Right(tmpText, 2) <> vbCrLf Then
                tmpText = tmpText + vbCrLf
                txtLen = txtLen + 2
            End If
        End If
        If Left(newText, 2) = vbCrLf Then newText = Right(newText, Len(newText) - 2)
        newTextLen = Len(newText)
        tmpText = tmpText + newText
        txtLen = Len(tmpText)
        If TxtBoxMaxLength <> 0 Then
            If txtLen > TxtBoxMaxLength Then
                ' InStr is 1-based and looks for the first line break at or after the overflow
                ' point, so the cut falls on a line boundary. For example, with 120 characters, a
                ' limit of 100 and the first CRLF from position 20 at position 25, Right keeps
                ' 120-25-1 = 94 characters, starting just after that CRLF.
                lngI = InStr(txtLen - TxtBoxMaxLength, tmpText, vbCrLf)
                If lngI > 0 Then
                    tmpText = Right(tmpText, txtLen - lngI - 1)
                Else
                    ' With no line break past the overflow point, it falls back to a plain cut to
                    ' the last TxtBoxMaxLength characters.
                    tmpText = Right(tmpText, TxtBoxMaxLength)
                End If
            End If
        End If

        inpTextBox.Text = tmpText
        If scrollToBottom Then
            inpTextBox.SelectionStart = txtLen
            inpTextBox.ScrollToCaret()
        End If
    End Sub
    ''' <summary>
    ''' Moves newFilePath to the front of a fixed-size MRU array, matching paths case-insensitively.
    ''' An existing entry is lifted out and the entries before it shift down one slot. A new path
    ''' pushes the last entry off. For example, {A,B,C,D} plus C gives {C,A,B,D}, and plus E gives
    ''' {E,A,B,C}.
    ''' </summary>
    Public Sub Form_AddMRUitem(ByRef filePathArray() As String, ByVal newFilePath As String)
        Dim arrCount As Integer
        Dim lngI As Integer
        Dim intIndexHit As Integer
        arrCount = UBound(filePathArray) + 1
        newFilePath = Form_GetLongFileName(newFilePath)
        ' The path is normalised first. An empty result means a component could not be found on
        ' disk, and then the list is left unchanged.
        If newFilePath = "" Then Exit Sub
        intIndexHit = -1
        For lngI = 0 To arrCount - 1
            If LCase(filePathArray(lngI)) = LCase(newFilePath) Then
                intIndexHit = lngI
                Exit For
            End If
        Next
        ' A hit at index 0 is already in front, so nothing moves.
        If intIndexHit <> 0 Then
            If intIndexHit = -1 Then intIndexHit = arrCount - 1
            For lngI = intIndexHit To 1 Step -1
                ' Empty slots are not copied down, so a gap left by an empty predecessor keeps its
                ' old value rather than becoming blank.
                If filePathArray(lngI - 1) <> "" Then filePathArray(lngI) = filePathArray(lngI - 1)
            Next
            filePathArray(0) = newFilePath
        End If
    End Sub
    ''' <summary>
    ''' Rebuilds a path from the names Dir$ returns for each growing prefix, giving every component
    ''' as it is named on disk. For example, "C:\Docs\a.txt" becomes "C:" + "\Docs" + "\a.txt". The
    ''' result has no trailing backslash. A component that is not found gives "", and an error from
    ''' Dir$ returns the input as given, without its trailing backslash.
    ''' </summary>
    Private Function Form_GetLongFileName(ByVal ShortPath As String) As String

        Dim outstr As String
        Dim nextbit As String
        Dim prevpos As Integer
        Dim nextpos As Integer
        Dim tmpstr As String

        If Right$(ShortPath, 1) <> "\" Then
            ShortPath = ShortPath & "\"
        End If
        ' The search starts at position 3 so the drive part such as "C:" is kept as the fixed
        ' root. A path with no backslash past that point is returned unchanged.
        prevpos = InStr(3, ShortPath, "\")
        If prevpos = 0 Then
            Form_GetLongFileName = ShortPath
            Exit Function
        End If
        outstr = Left$(ShortPath, prevpos - 1)
        ' For a UNC path, the server and share are both kept as the root, because Dir$ cannot
        ' resolve them one at a time.
        If Left$(outstr, 2) = "\\" Then
            prevpos = InStr(prevpos + 1, ShortPath, "\")
            If prevpos = 0 Then
                Form_GetLongFileName = ShortPath
                Exit Function
            End If
            outstr = Left$(ShortPath, prevpos - 1)
        End If
        Do
            tmpstr = ""
            nextpos = InStr(prevpos + 1, ShortPath, "\")
            If nextpos < 1 Then Exit Do
            tmpstr = Left$(ShortPath, nextpos - 1)
            On Error GoTo eError
            ' The attribute mask includes vbDirectory and hidden/system files, so intermediate
            ' folders and hidden items are matched too.
            nextbit = (Dir$(tmpstr, vbReadOnly Or vbHidden Or vbSystem Or vbDirectory Or vbArchive))
            On Error GoTo 0
            If nextbit = "" Then
                outstr = ""
                Exit Do
            End If

            outstr = outstr & "\" & nextbit
            prevpos = nextpos

        Loop
        Form_GetLongFileName = outstr
        Exit Function

eError:
        If Right$(ShortPath, 1) = "\" Then
            ShortPath = Left$(ShortPath, Len(ShortPath) - 1)
        End If
        Form_GetLongFileName = ShortPath
    End Function
    ''' <summary>
    ''' Integer division of the width the frame adds. For example, width 816 with client width 800
    ''' gives 8.
    ''' </summary>
    Public Function Control_GetBorderWidth(ByVal inpCtrl As Control) As Integer
        Return (inpCtrl.Width - (inpCtrl.ClientRectangle.Width)) \ 2
    End Function
    ''' <summary>
    ''' This is the total non-client height minus one border. With height 639, client height 600 and
    ''' border 8, it gives 31, which is the title bar plus one border thickness.
    ''' </summary>
    Public Function Control_GetTitleBarHeight(ByVal inpCtrl As Control) As Integer
        Dim brdWidth As Integer
        brdWidth = Control_GetBorderWidth(inpCtrl)
        Return inpCtrl.Height - inpCtrl.ClientRectangle.Height - brdWidth
    End Function
    Public Function Form_RestoreMRUList(ByVal programName As String, ByRef filePathArray() As String, ByRef mruListCount As Integer) As Boolean
        Dim lngI As Integer
        Try
            ' Val turns a missing or non-numeric setting into 0, and then the function returns
            ' False and leaves filePathArray untouched.
            mruListCount = Val(GetSetting(programName, "MRUList", "MRUSize", ""))
        Catch ex As Exception
            mruListCount = 0
        End Try
        If mruListCount = 0 Then Return False
        ReDim filePathArray(mruListCount - 1)
        For lngI = 0 To mruListCount - 1
            ' Entries are stored under zero-padded keys, MRU000, MRU001 and so on, matching the
            ' names Form_SaveMRUList writes.
            filePathArray(lngI) = GetSetting(programName, "MRUList", "MRU" & Format(lngI, "000"), "")
        Next
        Return True
    End Function
    ''' <summary>
    ''' Always writes mruListCount slots. Slots past the array's end are written empty so that stale
    ''' entries from a longer list are overwritten. Quotes are stripped and the paths trimmed before
    ''' saving.
    ''' </summary>
    Public Sub Form_SaveMRUList(ByVal programName As String, ByRef filePathArray() As String, Optional ByVal mruListCount As Integer = 4)

        Dim lngI As Integer
        Dim intMRUupperBound As Integer

        intMRUupperBound = UBound(filePathArray)

        Try
            ' If the size cannot be saved, none of the entries are written.
            SaveSetting(programName, "MRUList", "MRUSize", mruListCount)

        Catch ex As Exception
            Exit Sub
        End Try

        For lngI = 0 To mruListCount - 1
            If lngI > intMRUupperBound Then
                SaveSetting(programName, "MRUList", "MRU" & Format(lngI, "000"), "")
            Else
                SaveSetting(programName, "MRUList", "MRU" & Format(lngI, "000"), Trim(Replace(filePathArray(lngI), """", "")))
            End If
        Next
    End Sub
    ''' <summary>
    ''' Returns the index of an item equal to FindString at or after searchStartPos, or -1. Text
    ''' mode ignores case, while other modes require an ordinal (case-sensitive) match.
    ''' </summary>
    Public Function ListBox_FindItem(inpLBox As ListBox, ByVal FindString As String, Optional ByVal searchStartPos As Integer = 0, Optional ByVal compMethod As CompareMethod = CompareMethod.Text) As Integer
        Dim findStrLen As Integer
        Dim itemStrLen As Integer
        Dim curItemPointer As Integer
        Dim i As Integer

        ' FindString and FindStringExact search after the given index, so starting one before
        ' searchStartPos makes that item itself a candidate. A value of -1 searches from the top.
        curItemPointer = searchStartPos - 1

        If compMethod = CompareMethod.Text Then
            findStrLen = Len(FindString)
            Do
                i = inpLBox.FindString(FindString, curItemPointer)
                ' The search wraps to the start of the list, so an index at or before the previous
                ' hit means no further match exists.
                If i <= curItemPointer Then
                    Return -1
                End If
                curItemPointer = i
                itemStrLen = Len(inpLBox.Items.Item(i))
            Loop Until itemStrLen = findStrLen

            Return i
        Else
            Do
                i = inpLBox.FindStringExact(FindString, curItemPointer)
                If i <= curItemPointer Then
                    Return -1
                End If
                curItemPointer = i
            Loop Until String.Equals(inpLBox.GetItemText(inpLBox.Items.Item(i)), FindString, StringComparison.Ordinal)
            Return i
        End If
    End Function
    ''' <summary>
    ''' A minimized form is not saved. The bounds are saved only in the Normal state, so a maximized
    ''' form keeps its last normal bounds while its state is still recorded.
    ''' </summary>
    Public Sub Form_SavePosition(ByVal inpForm As Form, ByVal programName As String, Optional ByVal useFormName As String = "")
        Dim useTop As Integer
        Dim useLeft As Integer
        Dim useHeight As Integer
        Dim useWidth As Integer
        Dim useWindowState As FormWindowState

        useWindowState = inpForm.WindowState
        If useWindowState = FormWindowState.Minimized Then Exit Sub
        useWidth = inpForm.Width
        useHeight = inpForm.Height
        useTop = inpForm.Top
        useLeft = inpForm.Left
        If useFormName <> "" Then
            useFormName = useFormName & "_"
        End If
        If useWindowState = FormWindowState.Normal Then
            SaveSetting(programName, useFormName & "LastPosition", "Left", useLeft)
            SaveSetting(programName, useFormName & "LastPosition", "Top", useTop)
            SaveSetting(programName, useFormName & "LastPosition", "Width", useWidth)
            SaveSetting(programName, useFormName & "LastPosition", "Height", useHeight)
        End If
        SaveSetting(programName, useFormName & "LastPosition", "State", CInt(useWindowState))
    End Sub
    ''' <summary>
    ''' Returns True only when all five values exist, width and height are non-zero, and no error
    ''' was raised while applying them. The first-run path returns False even when it centres the
    ''' form.
    ''' </summary>
    Public Function Form_RestorePosition(ByVal inpForm As Form, ByVal programName As String, Optional ByVal RestoreSize As Boolean = False, Optional ByVal RestoreMaximizedState As Boolean = False, Optional ByVal CenterIfFirstTime As Boolean = False, Optional ByVal useFormName As String = "") As Boolean
        On Error Resume Next
        Dim tmpStr As String
        Dim tmpStr2 As String
        Dim tmpStrW As String
        Dim tmpStrH As String
        Dim tmpStrS As String
        Dim scrWidth As Integer
        Dim scrHeight As Integer
        Dim useTop As Integer
        Dim useLeft As Integer
        Dim useHeight As Integer
        Dim useWidth As Integer

        If useFormName <> "" Then
            useFormName = useFormName & "_"
        End If
        Form_RestorePosition = False
        tmpStr = GetSetting(programName, useFormName & "LastPosition", "Left", "")
        tmpStr2 = GetSetting(programName, useFormName & "LastPosition", "Top", "")
        tmpStrW = GetSetting(programName, useFormName & "LastPosition", "Width", "")
        tmpStrH = GetSetting(programName, useFormName & "LastPosition", "Height", "")
        tmpStrS = GetSetting(programName, useFormName & "LastPosition", "State", "")
        If tmpStr2 = "" Or tmpStr = "" Or tmpStrH = "" Or tmpStrW = "" Or tmpStrS = "" Or tmpStrW = "0" Or tmpStrH = "0" Then
            If CenterIfFirstTime Then
                ' Centres within the working area's size. For example, an area 1920 wide and a
                ' form 800 wide give Left = 960 - 400 = 560.
                inpForm.Left = Screen.FromControl(inpForm).WorkingArea.Width \ 2 - inpForm.Width \ 2
                inpForm.Top = Screen.FromControl(inpForm).WorkingArea.Height \ 2 - inpForm.Height \ 2
            Else
                Form_RestorePosition = False
            End If
        Else
            scrWidth = Screen.FromControl(inpForm).WorkingArea.Width
            scrHeight = Screen.FromControl(inpForm).WorkingArea.Height
            useTop = Val(tmpStr2)
            useLeft = Val(tmpStr)
            useWidth = Val(tmpStrW)
            useHeight = Val(tmpStrH)
            ' The saved position is applied only when its top-left corner lies within 0 to the
            ' working area's size. Otherwise the form stays where it is.
            If useTop >= 0 And useTop <= scrHeight Then
                If useLeft >= 0 And useLeft <= scrWidth Then
                    inpForm.Left = useLeft
                    inpForm.Top = useTop
                End If
            End If
            If RestoreSize Then
                inpForm.Width = useWidth
                inpForm.Height = useHeight
            End If
            ' The value 2 is FormWindowState.Maximized as written by Form_SavePosition's CInt.
            If RestoreMaximizedState And CInt(Val(tmpStrS)) = 2 Then
                inpForm.WindowState = FormWindowState.Maximized
            End If
            ' On Error Resume Next lets failed steps pass silently, so Err is checked here to
            ' report whether any of them failed.
            If Err.Number <> 0 Then
                Form_RestorePosition = False
            Else
                Form_RestorePosition = True
            End If
        End If
    End Function
    Public Sub Control_DrawGradient(ByVal inpCtrl As Control, ByVal eArgs As PaintEventArgs, ByVal startColor As Color, ByVal endColor As Color, Optional ByVal gradientVertical As Boolean = False)
        Dim g As Graphics
        Dim lgBrush As Drawing2D.LinearGradientBrush

        g = eArgs.Graphics
        If Not gradientVertical Then
            ' The gradient runs across the control's full outer width or height from (0,0), while
            ' only the client rectangle is filled.
            lgBrush = New System.Drawing.Drawing2D.LinearGradientBrush(New Point(0, 0), New Point(inpCtrl.Width, 0), startColor, endColor)
        Else
            lgBrush = New System.Drawing.Drawing2D.LinearGradientBrush(New Point(0, 0), New Point(0, inpCtrl.Height), startColor, endColor)
        End If
        g.FillRectangle(lgBrush, inpCtrl.ClientRectangle)
        lgBrush.Dispose()
    End Sub
    Public Sub Control_DrawText(ByVal inpCtrl As Control, ByVal eArgs As PaintEventArgs, ByVal drawFont As Font, ByVal drawText As String, ByVal drawColor As Color, ByVal drawX As Integer, ByVal drawY As Integer)
        Dim g As Graphics
        Dim foreBrush As SolidBrush

        g = eArgs.Graphics
        foreBrush = New SolidBrush(drawColor)
        g.DrawString(drawText, drawFont, foreBrush, drawX, drawY)
        foreBrush.Dispose()
    End Sub
End Module
