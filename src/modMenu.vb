' Wraps two ways of building and showing context menus: raw Win32 menu handles driven through
' user32 calls, and WinForms ContextMenuStrip objects. The handle functions create a menu and
' append items whose IDs come from the item count. They look items up by position, ID or text,
' change item state, and show the menu with hPopUpMenu_Show, which returns the chosen command ID
' directly. Structures the API needs are passed as zero-filled byte arrays sized by the UDT
' constants and decoded with RtlMoveMemory. The WinForms path records the clicked item in one
' module field, which netMenu_ShowPopup clears before showing and reads after the strip closes.
Imports System.Environment
Imports System
Imports System.Runtime.InteropServices

Module modMenu

    ''' <summary>
    ''' Copies raw bytes into an Integer; used to pull 32-bit fields out of the byte arrays that
    ''' stand in for API structures.
    ''' </summary>
    Private Declare Sub CopyMemory_FromBYTEtoINT32 Lib "kernel32" Alias "RtlMoveMemory" (ByRef lpvDest As Integer, ByRef lpvSource As Byte, ByVal cbCopy As Integer)

    ''' <summary>
    ''' Byte sizes of POINT (two 32-bit coordinates) and RECT (four); UDT_InitPOINTAPI and
    ''' UDT_InitRECT use them to size zero-filled buffers.
    ''' </summary>
    Private Const POINTAPI_UDTsize = 8
    Private Const RECT_UDTsize = 16

    Private Const TPM_LEFTBUTTON = &H0, TPM_RIGHTBUTTON = &H2

    Private Const TPM_LEFTALIGN = &H0, TPM_CENTERALIGN = &H4, TPM_RIGHTALIGN = &H8
    ''' <summary>
    ''' TPM_RETURNCMD makes TrackPopupMenu return the chosen item ID instead of posting WM_COMMAND
    ''' to the owner window.
    ''' </summary>
    Private Const TPM_RETURNCMD = &H100, WM_COMMAND = &H111

    Private Const MF_INSERT = &H0, MF_CHANGE = &H80, MF_APPEND = &H100, MF_DELETE = &H200, MF_REMOVE = &H1000
    Private Const MF_BYCOMMAND = &H0, MF_BYPOSITION = &H400, MF_SEPARATOR = &H800
    Private Const MF_ENABLED = &H0, MF_GRAYED = &H1, MF_DISABLED = &H2
    Private Const MF_UNCHECKED = &H0, MF_CHECKED = &H8, MF_USECHECKBITMAPS = &H200
    Private Const MF_STRING = &H0, MF_BITMAP = &H4, MF_OWNERDRAW = &H100, MF_POPUP = &H10
    Private Const MF_MENUBARBREAK = &H20, MF_MENUBREAK = &H40
    Private Const MF_UNHILITE = &H0, MF_HILITE = &H80
    Private Const MF_SYSMENU = &H2000, MF_HELP = &H4000, MF_MOUSESELECT = &H8000

    ' general
    Private Declare Function SetForegroundWindow Lib "user32" (ByVal hWnd As Integer) As Integer
    Private Declare Function PostMessage Lib "user32" Alias "PostMessageA" (ByVal hWnd As Integer, ByVal wMsg As Integer, ByVal wParam As Integer, ByVal lParam As Integer) As Integer

    ' menu-create
    Private Declare Function CreatePopupMenu Lib "user32" () As Integer
    Private Declare Function CreateMenu Lib "user32" () As Integer

    ' menu-destroy
    Private Declare Function DestroyMenu Lib "user32" (ByVal hMenu As Integer) As Integer

    ' menu-get info
    Private Declare Function IsMenu Lib "user32" (ByVal hMenu As Integer) As Integer
    Private Declare Function GetMenu Lib "user32" (ByVal hWnd As Integer) As Integer

    ' menu-modify
    Private Declare Function ModifyMenu_Str Lib "user32" Alias "ModifyMenuA" (ByVal hMenu As Integer, ByVal nPosition As Integer, ByVal wFlags As Integer, ByVal wIDNewItem As Integer, ByVal lpString As String) As Integer
    Private Declare Function ModifyMenu_Lng Lib "user32" Alias "ModifyMenuA" (ByVal hMenu As Integer, ByVal nPosition As Integer, ByVal wFlags As Integer, ByVal wIDNewItem As Integer, ByVal lpString As Integer) As Integer

    ' menu-item-insert
    Private Declare Function AppendMenu_Str Lib "user32" Alias "AppendMenuA" (ByVal hMenu As Integer, ByVal wFlags As Integer, ByVal wIDNewItem As Integer, ByVal lpNewItem As String) As Integer
    Private Declare Function InsertMenu Lib "user32" Alias "InsertMenuA" (ByVal hMenu As Integer, ByVal nPosition As Integer, ByVal wFlags As Integer, ByVal wIDNewItem As Integer, ByVal lpNewItem As String) As Integer

    ' menu-item-delete
    Private Declare Function DeleteMenu Lib "user32" (ByVal hMenu As Integer, ByVal nPosition As Integer, ByVal wFlags As Integer) As Integer

    ' menu-item-modify
    Private Declare Function SetMenuItemBitmaps Lib "user32" (ByVal hMenu As Integer, ByVal nPosition As Integer, ByVal wFlags As Integer, ByVal hBitmapUnchecked As Integer, ByVal hBitmapChecked As Integer) As Integer
    Private Declare Function CheckMenuRadioItem Lib "user32" (ByVal hMenu As Integer, ByVal un1 As Integer, ByVal un2 As Integer, ByVal un3 As Integer, ByVal un4 As Integer) As Integer
    Private Declare Function CheckMenuItem Lib "user32" (ByVal hMenu As Integer, ByVal wIDCheckItem As Integer, ByVal wCheck As Integer) As Integer
    Private Declare Function HiliteMenuItem Lib "user32" (ByVal hWnd As Integer, ByVal hMenu As Integer, ByVal wIDHiliteItem As Integer, ByVal wHilite As Integer) As Integer
    Private Declare Function EnableMenuItem Lib "user32" (ByVal hMenu As Integer, ByVal wIDEnableItem As Integer, ByVal wEnable As Integer) As Integer
    Private Declare Function SetMenuDefaultItem Lib "user32" (ByVal hMenu As Integer, ByVal uItem As Integer, ByVal fByPos As Integer) As Integer

    ' menu-item-get
    Private Declare Function GetSubMenu Lib "user32" (ByVal hMenu As Integer, ByVal nPos As Integer) As Integer
    Private Declare Function GetMenuItemID Lib "user32" (ByVal hMenu As Integer, ByVal nPos As Integer) As Integer
    Private Declare Function GetMenuState Lib "user32" (ByVal hMenu As Integer, ByVal wID As Integer, ByVal wFlags As Integer) As Integer
    Private Declare Function GetMenuString Lib "user32" Alias "GetMenuStringA" (ByVal hMenu As Integer, ByVal wIDItem As Integer, ByVal lpString As String, ByVal nMaxCount As Integer, ByVal wFlag As Integer) As Integer
    Private Declare Function GetMenuItemCount Lib "user32" (ByVal hMenu As Integer) As Integer

    ' menu-item-tracking
    Private Declare Function TrackPopupMenu_NoUDT Lib "user32" Alias "TrackPopupMenu" (ByVal hMenu As Integer, ByVal wFlags As Integer, ByVal X As Integer, ByVal Y As Integer, ByVal nReserved As Integer, ByVal hWnd As Integer, ByRef lprc As Byte) As Integer

    ''' <summary>
    ''' Takes the first byte of the buffer by reference, so the API writes the POINT into the array
    ''' starting there.
    ''' </summary>
    Private Declare Function GetCursorPos_NoUDT Lib "user32" Alias "GetCursorPos" (ByRef lpPoint As Byte) As Integer

    ' MENU: POPUP
    '----------------------------------------------------------------------------

Public Sub hMenu_ClickItem_ByPos(ByVal hWnd As Integer, ByVal hMenu As Integer, ByVal itemPos As Integer)

Dim mnuID As Integer
Dim RetVal As Integer

    ' Position is translated to the item's command ID first; for a submenu entry or an
    ' out-of-range position GetMenuItemID gives -1.
    mnuID = GetMenuItemID(hMenu, itemPos)
    ' PostMessage queues WM_COMMAND and returns at once, so the owner's handler runs later as if
    ' the user had clicked; wParam carries the ID with a zero high word, lParam the menu handle.
    RetVal = PostMessage(hWnd, WM_COMMAND, mnuID, hMenu)

End Sub

Public Sub hMenu_ClickItem_ByID(ByVal hWnd As Integer, ByVal hMenu As Integer, ByVal itemID As Integer)

Dim RetVal As Integer

    RetVal = PostMessage(hWnd, WM_COMMAND, itemID, hMenu)

End Sub

Public Function hMenu_Create(ByVal makePopupMenu As Boolean) As Integer

    ' CreateMenu gives a menu-bar handle, CreatePopupMenu one suited to submenus and
    ' hPopUpMenu_Show.
    If makePopupMenu = False Then
        hMenu_Create = CreateMenu()
    Else
        hMenu_Create = CreatePopupMenu()
    End If

End Function

Public Function hMenu_DeleteItem_ByPos(ByVal hMenu As Integer, ByVal itemPos As Integer) As Integer
    hMenu_DeleteItem_ByPos = DeleteMenu(hMenu, itemPos, MF_BYPOSITION)
End Function

Public Function hMenu_DeleteItem_ByID(ByVal hMenu As Integer, ByVal itemID As Integer) As Integer
    hMenu_DeleteItem_ByID = DeleteMenu(hMenu, itemID, MF_BYCOMMAND)
End Function

Public Function hMenu_Destroy(ByVal hMenu As Integer) As Boolean

Dim RetVal As Integer

    ' A zero handle counts as already destroyed.
    If hMenu = 0 Then Return True

    ' Removes the item at position 0 until DeleteMenu fails on the empty menu; DeleteMenu also
    ' destroys any submenu attached to a removed item.
    Do
        RetVal = DeleteMenu(hMenu, 0, MF_BYPOSITION)
    Loop While RetVal <> 0

    RetVal = DestroyMenu(hMenu)
    hMenu_Destroy = Not (RetVal = 0)

End Function

Public Function hMenu_Exists(ByVal hMenu As Integer) As Boolean

Dim RetVal As Integer

    RetVal = IsMenu(hMenu)
    hMenu_Exists = Not (RetVal = 0)

End Function

Public Function hMenu_GetMenuFromWindow(ByVal hWnd As Integer) As Integer
    hMenu_GetMenuFromWindow = GetMenu(hWnd)
End Function

Public Sub hMenu_InsertSubMenu(ByVal hMenu As Integer, ByVal hMenuPosition As Integer, ByVal hSubMenu As Integer, ByVal subMenuTitle As String)
    ' MF_POPUP makes the ID argument the submenu handle, so hSubMenu is attached under
    ' subMenuTitle at position hMenuPosition and is destroyed along with hMenu.
    InsertMenu(hMenu, hMenuPosition, MF_POPUP Or MF_BYPOSITION, hSubMenu, subMenuTitle & vbNullChar)
End Sub

Private Sub UDT_InitRECT(ByRef udtBytes() As Byte)
    ' ReDim leaves all 16 bytes zero, which serves as an empty RECT.
    ReDim udtBytes(RECT_UDTsize - 1) ' bytes 0..
End Sub

Private Sub UDT_InitPOINTAPI(ByRef udtBytes() As Byte)
    ReDim udtBytes(POINTAPI_UDTsize - 1) ' bytes 0..
End Sub
' -MENU: POPUP


' MENU: ITEMS
'----------------------------------------------------------------------------

Public Function hMenu_AddMenuItem(ByVal hMenu As Integer, ByVal mnuText As String, ByRef retMnuID As Integer, Optional ByVal startID As Integer = 0) As Boolean

Dim mnuOptions As Integer
Dim mnuCount As Integer
Dim RetVal As Integer

    ' The count before appending is both the new item's position and the base for its ID.
    mnuCount = GetMenuItemCount(hMenu)
    mnuOptions = MF_BYPOSITION

    If mnuText = "-" Then mnuOptions = mnuOptions Or MF_SEPARATOR 'IKKE &
    ' ID is count + 1 + startID, e.g. a menu with 2 items and startID 100 gives the new item ID
    ' 103; a text of "-" adds a separator instead of a string item.
    RetVal = AppendMenu_Str(hMenu, mnuOptions, mnuCount + 1 + startID, mnuText & vbNullChar) 'IKKE &

    If RetVal <> 0 Then
        ' Reads the ID back from the new item's position rather than relying on the computed
        ' value.
        retMnuID = GetMenuItemID(hMenu, mnuCount)
        hMenu_AddMenuItem = True
    Else
        retMnuID = -1
        hMenu_AddMenuItem = False
    End If

End Function

Public Function hMenu_GetItemText_ByID(ByVal hMenu As Integer, ByVal mnuItemID As Integer) As String

Dim RetVal As Integer
Dim buff As String

    ' GetMenuString returns the number of characters copied, so Left$ drops the null padding and
    ' texts longer than the 250-char buffer come back truncated.
    buff = New String(vbNullChar, 250)
    RetVal = GetMenuString(hMenu, mnuItemID, buff, Len(buff), MF_BYCOMMAND)

    ' Zero covers both an empty text and a missing item, and both yield "".
    If RetVal > 0 Then
        hMenu_GetItemText_ByID = Left$(buff, RetVal)
    Else
        hMenu_GetItemText_ByID = ""
    End If

End Function

Public Function hMenu_GetItemText_ByPos(ByVal hMenu As Integer, ByVal mnuItemPos As Integer) As String

Dim RetVal As Integer
Dim buff As String

    buff = New String(vbNullChar, 250)
    RetVal = GetMenuString(hMenu, mnuItemPos, buff, Len(buff), MF_BYPOSITION)

    If RetVal > 0 Then
        hMenu_GetItemText_ByPos = Left$(buff, RetVal)
    Else
        hMenu_GetItemText_ByPos = ""
    End If

End Function

Public Function hMenu_ModifyMenuItem_ByID(ByVal hMenu As Integer, ByVal mnuItemID As Integer, ByVal mnuDisabled As Boolean, ByVal mnuDisabledAndGrayed As Boolean, ByVal mnuChecked As Boolean, ByVal mnuCheckedWithBullet As Boolean, ByVal mnuDefaultBold As Boolean) As Boolean

Dim mnuText As String
Dim mnuOptions As Integer
Dim RetVal As Integer

    ' ModifyMenu replaces the whole item, so the current text is read first and written back with
    ' the new flags.
    mnuText = hMenu_GetItemText_ByID(hMenu, mnuItemID)
    ' Starting from 0 means every flag not requested is cleared: the item becomes enabled,
    ' unchecked and a plain string.
    mnuOptions = 0

    If mnuDisabledAndGrayed = True Then
        mnuOptions = mnuOptions Or MF_GRAYED
    End If
    If mnuDisabled = True Then
        mnuOptions = mnuOptions Or MF_DISABLED
    End If
    If mnuChecked = True Then
        mnuOptions = mnuOptions Or MF_CHECKED
    End If

    ' Passing mnuItemID as both the item to change and its new ID keeps the ID unchanged.
    RetVal = ModifyMenu_Str(hMenu, mnuItemID, mnuOptions, mnuItemID, mnuText)

    If mnuCheckedWithBullet = True Then
        ' With first, last and checked item all equal, only this item gets the radio bullet.
        RetVal = CheckMenuRadioItem(hMenu, mnuItemID, mnuItemID, mnuItemID, MF_BYCOMMAND)
    End If
    If mnuDefaultBold = True Then
        RetVal = SetMenuDefaultItem(hMenu, mnuItemID, MF_BYCOMMAND)
    End If

    ' The result reflects only the last API call made: SetMenuDefaultItem if requested, else
    ' CheckMenuRadioItem if requested, else ModifyMenu.
    hMenu_ModifyMenuItem_ByID = Not (RetVal = 0)

End Function

Public Function hMenu_SetItemText_ByID(ByVal hMenu As Integer, ByVal mnuItemID As Integer, ByVal mnuText As String) As Boolean

Dim RetVal As Integer

    ' MF_STRING is 0, so the call also means enabled and unchecked, and any checked or disabled
    ' state of the item is dropped along with the old text.
    RetVal = ModifyMenu_Str(hMenu, mnuItemID, MF_STRING, mnuItemID, mnuText & vbNullChar)
    hMenu_SetItemText_ByID = Not (RetVal = 0)

End Function
' -MENU: ITEMS


' MENU: ITEM TRACKING
'----------------------------------------------------------------------------

Public Function hPopUpMenu_Show(ByVal ownerFormHWND As Integer, ByVal hMenu As Integer, ByRef selMnuItemID As Integer, ByRef selMnuItemText As String, Optional ByVal mnuOriginX As Integer = -1, Optional ByVal mnuOriginY As Integer = -1) As Boolean

Dim RetVal As Integer
Dim udtPOINTAPI(0) As Byte

    ' The owner must be foreground, or the popup may stay open after a click elsewhere.
    Call SetForegroundWindow(ownerFormHWND)

    ' Only -1 for both coordinates means open at the mouse pointer; a single -1 is used as a real
    ' coordinate.
    If mnuOriginX = -1 And mnuOriginY = -1 Then
        UDT_InitPOINTAPI(udtPOINTAPI)
        Call GetCursorPos_NoUDT(udtPOINTAPI(0))
        ' Decodes X from bytes 0-3 and Y from bytes 4-7 of the POINT buffer.
        UDT_GetPOINTAPI_Info(udtPOINTAPI, mnuOriginX, mnuOriginY)
    End If

    ' With TPM_RETURNCMD the call blocks until the menu closes and returns the chosen ID, or 0
    ' when nothing is chosen; TPM_RIGHTBUTTON lets either mouse button pick an item.
    Dim trackflag As Integer = TPM_RETURNCMD Or TPM_RIGHTBUTTON
    Dim udtRECT(0) As Byte
    UDT_InitRECT(udtRECT)
    RetVal = TrackPopupMenu_NoUDT(hMenu, trackflag, mnuOriginX, mnuOriginY, 0, ownerFormHWND, udtRECT(0))
    
      
    ' A return of 0 means the menu was dismissed; the outputs then become -1 and an empty string.
    If RetVal > 0 Then
        selMnuItemID = RetVal
        selMnuItemText = hMenu_GetItemText_ByID(hMenu, RetVal)
        hPopUpMenu_Show = True
    Else
        selMnuItemID = -1
        selMnuItemText = ""
        hPopUpMenu_Show = False
    End If
    
    ' Message 0 (WM_NULL) wakes the owner's queue so the menu's dismissal is processed.
    Call PostMessage(ownerFormHWND, 0, 0, 0)

End Function
' -MENU: ITEM TRACKING


' MENU: HELPER FUNCTIONS
'----------------------------------------------------------------------------

Public Function hMenu_IsItemEnabled_ByPos(ByVal hMenu As Integer, ByVal itemPos As Integer) As Boolean

Dim mnuState As Integer

    mnuState = GetMenuState(hMenu, itemPos, MF_BYPOSITION)
    ' Only the MF_DISABLED bit is tested; for an unknown item GetMenuState returns -1, whose bits
    ' include it, so the result is False.
    If (mnuState And MF_DISABLED) <> 0 Then
        hMenu_IsItemEnabled_ByPos = False
    Else
        hMenu_IsItemEnabled_ByPos = True
    End If

End Function

Public Function hMenu_IsItemEnabled_ByID(ByVal hMenu As Integer, ByVal itemID As Integer) As Boolean

Dim mnuState As Integer

    mnuState = GetMenuState(hMenu, itemID, MF_BYCOMMAND)
    If (mnuState And MF_DISABLED) <> 0 Then
        hMenu_IsItemEnabled_ByID = False
    Else
        hMenu_IsItemEnabled_ByID = True
    End If

End Function

Public Function hMenu_GetSubMenuHWND_ByPos(ByVal hMenu As Integer, ByVal itemPos As Integer) As Integer
    hMenu_GetSubMenuHWND_ByPos = GetSubMenu(hMenu, itemPos)
End Function

Public Function hMenu_FindItemPos_ByText(ByVal hMenu As Integer, ByVal itemText As String) As Integer

Dim menuCount As Integer
Dim i As Integer
Dim mnuText As String
Dim TabPos As Integer
Dim found As Integer

    ' first remove the & character
    itemText = Replace(itemText, "&", "")
    
    menuCount = GetMenuItemCount(hMenu)
    found = -1 ' return value initialization
    
    For i = 0 To menuCount - 1
        ' get item text, remove trailing stuff after TAB
        mnuText = hMenu_GetItemText_ByPos(hMenu, i)
        ' Text after a tab is the shortcut label; e.g. "&Open" & vbTab & "Ctrl+O" compares as
        ' "Open".
        TabPos = InStr(1, mnuText, vbTab)
        
        If TabPos > 0 Then mnuText = Left$(mnuText, TabPos - 1)
        
        ' remove the & characters
        mnuText = Replace(mnuText, "&", "")
        
        ' Case-insensitive compare; the first matching position wins, and -1 is returned if none
        ' matches.
        If StrComp(mnuText, itemText, vbTextCompare) = 0 Then
            found = i
            Exit For
        End If
    
    Next

    hMenu_FindItemPos_ByText = found

End Function

Public Function hMenu_GetItemCount(ByVal hMenu As Integer) As Integer
    hMenu_GetItemCount = GetMenuItemCount(hMenu)
End Function

Public Function hMenu_GetItemID_ByPos(ByVal hMenu As Integer, ByVal itemPos As Integer) As Integer
    hMenu_GetItemID_ByPos = GetMenuItemID(hMenu, itemPos)
End Function

Private Sub UDT_GetPOINTAPI_Info(ByRef udtBytes() As Byte, ByRef udtX As Integer, ByRef udtY As Integer)
    ' RtlMoveMemory copies 4 bytes from each offset straight into the Integer.
    CopyMemory_FromBYTEtoINT32(udtX, udtBytes(0), 4)
    CopyMemory_FromBYTEtoINT32(udtY, udtBytes(4), 4)
End Sub
' -MENU: HELPER FUNCTIONS


Private netMenu_RetItem As System.Windows.Forms.ToolStripMenuItem


''' <summary>
''' Click handler hooked onto items added by netMenu_AddMenuItem; it stores the clicked item in
''' netMenu_RetItem, which netMenu_ShowPopup reads after the menu closes. The field is shared by
''' every strip, so it holds whichever item was clicked last.
''' </summary>
Private Sub netMenu_EventHandler(ByVal sender As Object, ByVal e As EventArgs)

Dim item As ToolStripMenuItem

    item = CType(sender, ToolStripMenuItem)
    netMenu_RetItem = item

End Sub


Public Function netMenu_CreatePopup(ByVal makePopupMenu As Boolean) As ContextMenuStrip

Return New ContextMenuStrip

End Function

Public Function netMenu_AddMenuItem(ByRef netMenu As ContextMenuStrip, ByVal mnuText As String, ByRef retMnu As ToolStripItem) As Boolean

    ' Items.Add with a click handler creates a ToolStripMenuItem wired to netMenu_EventHandler,
    ' which is how netMenu_ShowPopup learns the selection.
    retMnu = netMenu.Items.Add(mnuText, Nothing, AddressOf netMenu_EventHandler)
    netMenu_AddMenuItem = Not (retMnu Is Nothing)

End Function


Public Function netMenu_DeleteMenuItem_ByText(ByRef netMenu As ContextMenuStrip, ByVal mnuText As String) As Boolean


Dim i As Integer
Dim mnu As ToolStripItem


    ' Walks backwards so RemoveAt does not shift items not yet visited; every exact,
    ' case-sensitive text match is removed.
    For i = netMenu.Items.Count - 1 To 0 Step -1

        mnu = netMenu.Items(i)

        If mnu.Text = mnuText Then
            netMenu.Items.RemoveAt(i)
            ' True once any item is removed; with no match the function returns its default False.
            netMenu_DeleteMenuItem_ByText = True
        End If

    Next


End Function

Public Sub netMenu_Destroy(ByRef netMenu As ContextMenuStrip)

    netMenu.Dispose()
    ' ByRef lets this clear the caller's variable after disposal.
    netMenu = Nothing

End Sub

Public Sub netMenu_InsertSubMenu(ByRef netMenu As ContextMenuStrip, ByVal menuPosition As Integer, ByRef subMenu As ToolStripMenuItem)

    ' This code attaches no click handler to the inserted item, so clicks on it are not recorded
    ' in netMenu_RetItem.
    netMenu.Items.Insert(menuPosition, subMenu)

End Sub

Public Function netMenu_ModifyMenuItem_ByID(ByRef netMenu As ContextMenuStrip, ByRef mnuItem As ToolStripMenuItem, ByVal mnuDisabled As Boolean, ByVal mnuDisabledAndGrayed As Boolean, ByVal mnuChecked As Boolean, ByVal mnuCheckedWithBullet As Boolean, ByVal mnuDefaultBold As Boolean) As Boolean

    If mnuItem Is Nothing Then

        ' A missing item is created and handed back through ByRef, but it is not added to netMenu
        ' here.
        mnuItem = New ToolStripMenuItem()

    End If

    mnuItem.Enabled = Not mnuDisabled

    If mnuDisabledAndGrayed = True Then

        ' Graying is shown only by the gray ForeColor; the enabled state still follows mnuDisabled
        ' alone.
        mnuItem.Enabled = Not mnuDisabled
        mnuItem.ForeColor = System.Drawing.Color.Gray

    End If

    If mnuDefaultBold = True Then

        ' Builds a bold copy of the item's current font.
        mnuItem.Font = New System.Drawing.Font(mnuItem.Font, Drawing.FontStyle.Bold)

    End If

    mnuItem.Checked = mnuChecked

End Function

Public Function netMenu_SetItemText_ByID(ByRef netMenu As ContextMenuStrip, ByRef mnuItem As ToolStripMenuItem, ByVal mnuText As String) As Boolean

    mnuItem.Text = mnuText

End Function


Public Sub netMenu_ShowPopup(ByRef netMenu As ContextMenuStrip, ByRef selMnuItem As ToolStripItem, ByRef selMnuItemText As String, Optional ByVal mnuOriginX As Integer = -1, Optional ByVal mnuOriginY As Integer = -1)

    ' Both -1 means show at the pointer's screen position.
    If mnuOriginX = -1 And mnuOriginY = -1 Then

        mnuOriginX = Windows.Forms.Cursor.Position.X
        mnuOriginY = Windows.Forms.Cursor.Position.Y

    End If

    ' Cleared first so a selection from an earlier show is not returned.
    netMenu_RetItem = Nothing

    netMenu.Show(New System.Drawing.Point(mnuOriginX, mnuOriginY))

    ' Pumps messages every 100 ms until the strip hides, so this call waits like a modal menu;
    ' click handlers run inside DoEvents.
    Do

        Application.DoEvents()
        System.Threading.Thread.Sleep(100)

    Loop Until netMenu.Visible = False

    ' Nothing here means the menu closed without a recorded click.
    selMnuItem = netMenu_RetItem

    If selMnuItem Is Nothing Then
        selMnuItemText = ""
    Else
        selMnuItemText = selMnuItem.Text
    End If


End Sub


End Module
