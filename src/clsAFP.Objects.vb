' clsAFP: objects, resources, extraction and file edits. These members walk an AFP file
' structured field by structured field from a field's offset (1-based, as modFileAPI's FileNum_
' functions) and gather what a page, image, font, code page or object holds; they list, find and
' extract the resources of a file and add resources to it. Names are handed back as the raw
' characters of the fields (one character per byte, EBCDIC as it stands) unless a member says ASCII.
' This part: the field walker, pages, the resource list, extraction and file edits.
Partial Class clsAFP

#Region "Field walker"

    ''' <summary>Where one structured field stands in the file.</summary>
    Private Structure AFPobj_FieldRef
        Dim FieldType As Integer
        Dim Offset As Long
        Dim Length As Integer
    End Structure

    ''' <summary>Reads the field at afpFileOffset: its type (X'D3A8A8' for BDT), its length with
    ''' the X'5A' when there is one, and the offset of the next field (past a CR LF that follows
    ''' the record, as AFPexp_ReadFileField skips it).</summary>
    Private Function AFPobj_Field(ByVal fileNumber As Long, ByVal afpFileOffset As Long, ByVal fileSize As Long, ByRef retType As Integer, ByRef retLength As Integer, ByRef retNext As Long) As Boolean
        retType = 0
        retLength = 0
        retNext = afpFileOffset
        If afpFileOffset < 1 Or afpFileOffset > fileSize Then Return False
        If Not AFPfile_ReadField("", afpFileOffset, retType, retLength, fileNumber, False) Then Return False
        If retLength < AFPcore_IntroducerLength Or afpFileOffset + retLength - 1 > fileSize Then Return False
        retNext = afpFileOffset + retLength
        If retNext + 1 <= fileSize Then
            Dim lineEnd(1) As Byte
            FileNum_Binary_GetBytes(fileNumber, retNext, 2, lineEnd)
            If lineEnd(0) = 13 And lineEnd(1) = 10 Then retNext = retNext + 2
        End If
        Return True
    End Function

    Private Function AFPobj_FieldBytes(ByVal fileNumber As Long, ByRef fieldRef As AFPobj_FieldRef) As Byte()
        Dim fieldBytes(fieldRef.Length - 1) As Byte
        FileNum_Binary_GetBytes(fileNumber, fieldRef.Offset, fieldRef.Length, fieldBytes)
        Return fieldBytes
    End Function

    Private Function AFPobj_IsBegin(ByVal fieldType As Integer) As Boolean
        Return (fieldType >> 8) = &HD3A8
    End Function

    Private Function AFPobj_IsEnd(ByVal fieldType As Integer) As Boolean
        Return (fieldType >> 8) = &HD3A9
    End Function

    ''' <summary>Reads the object whose Begin field is at afpFileOffset (a BRS there is stepped
    ''' over) to its matching End field. Returns False when no Begin field is there or the end is
    ''' missing; retFields holds what was read.</summary>
    Private Function AFPobj_ReadObject(ByVal fileNumber As Long, ByVal afpFileOffset As Long, ByRef retFields As List(Of AFPobj_FieldRef), ByRef retNext As Long) As Boolean
        Dim fileSize As Long = FileNum_GetFileSize(fileNumber)
        Dim fr As AFPobj_FieldRef
        Dim depth As Integer = 0
        retFields = New List(Of AFPobj_FieldRef)
        retNext = afpFileOffset
        Dim pos As Long = afpFileOffset
        Do
            If Not AFPobj_Field(fileNumber, pos, fileSize, fr.FieldType, fr.Length, retNext) Then Return False
            fr.Offset = pos
            If retFields.Count = 0 Then
                If fr.FieldType = &HD3A8CE Then
                    pos = retNext
                    Continue Do
                End If
                If Not AFPobj_IsBegin(fr.FieldType) Then Return False
            End If
            retFields.Add(fr)
            If AFPobj_IsBegin(fr.FieldType) Then depth = depth + 1
            If AFPobj_IsEnd(fr.FieldType) Then depth = depth - 1
            If depth <= 0 Then Return True
            pos = retNext
        Loop
    End Function

    ''' <summary>The 8-character name at the start of a field's data ("" when the field is
    ''' shorter).</summary>
    Private Function AFPobj_FieldName(ByRef fieldBytes() As Byte) As String
        Dim s As Integer = AFPfield_GetDataStart(fieldBytes)
        If fieldBytes.Length < s + 8 Then Return ""
        Return modDC.ArrayB_GetString(fieldBytes, s, 8)
    End Function

    Private Function AFPobj_StringToBytes(ByVal theString As String) As Byte()
        Dim theBytes(Len(theString) - 1) As Byte
        For i As Integer = 0 To Len(theString) - 1
            theBytes(i) = CByte(Asc(theString.Chars(i)))
        Next
        Return theBytes
    End Function

    ''' <summary>A name without the EBCDIC blanks (X'40'), nulls and X'FF' that pad it.</summary>
    Private Function AFPobj_TrimName(ByVal theName As String) As String
        Return theName.TrimEnd(Chr(&H40), Chr(0), Chr(&HFF))
    End Function

#End Region

#Region "Pages"

    ''' <summary>Size (in its own units) and resolution (units per inch) of the page or object
    ''' whose Begin field is at afpFileOffset: a page or overlay from its PGD; a data object, which
    ''' the renderer draws at its place, from the origin to the far side of its area (OBP and OBD;
    ''' an image without OBD from its IDD; an IM image from IOC, IID and cells); a page segment
    ''' as far as its objects reach. The name is the Begin field's. Returns False (sizes 0) when
    ''' there is none.</summary>
    Public Function AFPread_GetPageDimensions(ByVal afpFileName As String, ByVal afpFileOffset As Long, ByRef retWidth As Integer, ByRef retHeight As Integer, ByRef retDPIx As Integer, ByRef retDPIy As Integer, Optional ByRef retPageName As String = "", Optional ByVal ExternalResourcePaths As String = "", Optional ByVal openFileNumber As Long = -1) As Boolean
        Dim fNum As Long
        Dim found As Boolean = False
        retWidth = 0 : retHeight = 0 : retDPIx = 0 : retDPIy = 0
        If Not FileNum_OpenBINARY_ReadOnly_IfNeeded(afpFileName, openFileNumber, fNum) Then Return False
        Try
            found = AFPobj_GetDimensions(fNum, afpFileOffset, retWidth, retHeight, retDPIx, retDPIy, retPageName)
        Finally
            If openFileNumber < 1 Then FileNum_Close(fNum)
        End Try
        Return found
    End Function

    Private Function AFPobj_GetDimensions(ByVal fNum As Long, ByVal afpFileOffset As Long, ByRef retWidth As Integer, ByRef retHeight As Integer, ByRef retDPIx As Integer, ByRef retDPIy As Integer, ByRef retName As String) As Boolean
        Dim fields As List(Of AFPobj_FieldRef) = Nothing
        Dim nextOffset As Long
        Dim fieldBytes() As Byte
        Dim colorSpace As Integer, descPos As Integer, colorSpaceB As Byte
        Dim components As List(Of Integer) = Nothing
        AFPobj_ReadObject(fNum, afpFileOffset, fields, nextOffset)
        If fields.Count = 0 Then Return False
        fieldBytes = AFPobj_FieldBytes(fNum, fields(0))
        retName = AFPobj_FieldName(fieldBytes)
        Select Case fields(0).FieldType
            Case &HD3A8AF, &HD3A8DF 'BPG, BMO
                For Each fr As AFPobj_FieldRef In fields
                    If fr.FieldType = &HD3A6AF Then 'PGD
                        fieldBytes = AFPobj_FieldBytes(fNum, fr)
                        AFP_GetPGDinfo_Bytes(fieldBytes, retWidth, retHeight, retDPIx, retDPIy, colorSpaceB, components)
                        Return True
                    End If
                Next
            Case &HD3A85F 'BPS: the area that its objects cover
                Dim depth As Integer = 0
                Dim objW As Integer, objH As Integer, objDpiX As Integer, objDpiY As Integer, objName As String = ""
                For i As Integer = 1 To fields.Count - 1
                    If AFPobj_IsBegin(fields(i).FieldType) Then
                        depth = depth + 1
                        If depth = 1 AndAlso AFPobj_GetDimensions(fNum, fields(i).Offset, objW, objH, objDpiX, objDpiY, objName) Then
                            If retDPIx = 0 Then retDPIx = objDpiX : retDPIy = objDpiY
                            retWidth = Math.Max(retWidth, CInt(objW * CDbl(retDPIx) / objDpiX))
                            retHeight = Math.Max(retHeight, CInt(objH * CDbl(retDPIy) / objDpiY))
                        End If
                    ElseIf AFPobj_IsEnd(fields(i).FieldType) Then
                        depth = depth - 1
                    End If
                Next
                Return retDPIx > 0
            Case &HD3A87B 'BII
                Dim x As Integer, y As Integer, objLen As Integer, colorCode As Integer
                Dim desc As String = ""
                AFPobj_GetExtents_BII(fNum, afpFileOffset, retWidth, retHeight, retDPIx, retDPIy, x, y, objLen, desc, colorCode)
                retWidth = retWidth + Math.Max(x, 0)
                retHeight = retHeight + Math.Max(y, 0)
                Return retDPIx > 0
            Case &HD3A8FB, &HD3A8BB, &HD3A8EB, &HD3A892 'BIM, BGR, BBC, BOC
                Dim iddW As Integer, iddH As Integer, iddDpiX As Integer, iddDpiY As Integer, funcSet As Integer
                Dim x As Integer, y As Integer, xRot As Integer, yRot As Integer, cx As Integer, cy As Integer, cxRot As Integer, cyRot As Integer, refSys As Integer
                For Each fr As AFPobj_FieldRef In fields
                    If fr.FieldType = &HD3A66B AndAlso retDPIx = 0 Then 'OBD
                        fieldBytes = AFPobj_FieldBytes(fNum, fr)
                        AFP_GetOBDinfo_Bytes(fieldBytes, fr.Length, retWidth, retHeight, retDPIx, retDPIy, descPos, colorSpace)
                    ElseIf fr.FieldType = &HD3AC6B Then 'OBP
                        fieldBytes = AFPobj_FieldBytes(fNum, fr)
                        AFP_GetOBPinfo_Bytes(fieldBytes, x, y, xRot, yRot, cx, cy, cxRot, cyRot, refSys)
                    ElseIf fr.FieldType = &HD3A6FB Then 'IDD
                        fieldBytes = AFPobj_FieldBytes(fNum, fr)
                        AFP_GetIDDinfo_Bytes(fieldBytes, fr.Length, iddW, iddH, iddDpiX, iddDpiY, funcSet, colorSpaceB, components)
                    End If
                Next
                If (retWidth = 0 Or retWidth = 65535 Or retDPIx = 0) And iddDpiX > 0 Then
                    retWidth = iddW : retHeight = iddH : retDPIx = iddDpiX : retDPIy = iddDpiY
                End If
                retWidth = retWidth + Math.Max(x, 0)
                retHeight = retHeight + Math.Max(y, 0)
                Return retDPIx > 0
        End Select
        Return False
    End Function

    ''' <summary>What AFPread_GetPageDimensions gives, and the medium map of the page: the one its
    ''' BPG names, else the last Invoke Medium Map before it; retBPGmmPageNum is the page's
    ''' number in that medium map when the BPG gives it.</summary>
    Public Function AFPread_GetPageInfo(ByVal afpFileName As String, ByVal afpPageOffset As Long, ByRef afpPageW As Integer, ByRef afpPageH As Integer, ByRef afpPageDPIx As Integer, ByRef afpPageDPIy As Integer, ByRef afpPageName As String, ByVal ExternalResourcePaths As String, ByRef retPageMMname As String, Optional ByVal openFileNumber As Long = -1, Optional ByRef retBPGmmPageNum As Integer = 0) As Boolean
        Dim fNum As Long
        Dim found As Boolean
        retPageMMname = ""
        If Not FileNum_OpenBINARY_ReadOnly_IfNeeded(afpFileName, openFileNumber, fNum) Then Return False
        Try
            found = AFPread_GetPageDimensions(afpFileName, afpPageOffset, afpPageW, afpPageH, afpPageDPIx, afpPageDPIy, afpPageName, ExternalResourcePaths, fNum)
            Dim fileSize As Long = FileNum_GetFileSize(fNum)
            Dim fr As AFPobj_FieldRef
            Dim nextOffset As Long
            If AFPobj_Field(fNum, afpPageOffset, fileSize, fr.FieldType, fr.Length, nextOffset) AndAlso fr.FieldType = &HD3A8AF Then
                fr.Offset = afpPageOffset
                Dim fieldBytes() As Byte = AFPobj_FieldBytes(fNum, fr)
                Dim pageName As String = "", pgpGroup As Integer
                AFP_GetBPGinfo_Bytes(fieldBytes, fr.Length, pageName, retPageMMname, retBPGmmPageNum, pgpGroup)
            End If
            If retPageMMname = "" Then
                ' The last IMM before the page.
                Dim pos As Long = 1
                Do While pos < afpPageOffset AndAlso AFPobj_Field(fNum, pos, fileSize, fr.FieldType, fr.Length, nextOffset)
                    If fr.FieldType = &HD3ABCC Then
                        fr.Offset = pos
                        Dim fieldBytes() As Byte = AFPobj_FieldBytes(fNum, fr)
                        AFP_GetIMMinfo_Bytes(fieldBytes, retPageMMname)
                    End If
                    pos = nextOffset
                Loop
            End If
        Finally
            If openFileNumber < 1 Then FileNum_Close(fNum)
        End Try
        Return found
    End Function

#End Region

End Class
