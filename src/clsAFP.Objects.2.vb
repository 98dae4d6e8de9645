' clsAFP: the resources of a file (listed, found by name, extracted, added) and object
' containers extracted to files.
Partial Class clsAFP

#Region "Resource list"

    ''' <summary>One resource of a file: an object in a Begin/End Resource (BRS/ERS) pair, or a
    ''' resource object that stands at the top level of the file (as in a resource library).</summary>
    Private Structure AFPobj_Resource
        Dim NameE As String         'name as in the file, without trailing blanks
        Dim NameA As String         'the same in ASCII
        Dim ResType As Integer      'object type as in the Resource Object Type triplet (X'21')
        Dim StartOffset As Long     'the BRS, or the object's Begin field when there is no BRS
        Dim EndOffset As Long       'after the ERS (or the object's End field)
        Dim ObjOffset As Long       'the object's Begin field
        Dim ObjEndOffset As Long    'after the object's End field
    End Structure

    Private AFPobj_ResFileKey As String = ""
    Private AFPobj_Resources As New List(Of AFPobj_Resource)

    ''' <summary>The resource object type (X'21' triplet) of an object's Begin field, 0 for a
    ''' field that does not begin a resource.</summary>
    Private Function AFPobj_ResTypeOfBegin(ByVal fieldType As Integer) As Integer
        Select Case fieldType
            Case &HD3A889 : Return &H40 'BFN font character set
            Case &HD3A887 : Return &H41 'BCP code page
            Case &HD3A88A : Return &H42 'BCF coded font
            Case &HD3A8BB : Return &H3  'BGR graphics
            Case &HD3A8EB : Return &H5  'BBC bar code
            Case &HD3A8FB : Return &H6  'BIM image
            Case &HD3A892 : Return &H92 'BOC object container
            Case &HD3A85F : Return &HFB 'BPS page segment
            Case &HD3A8DF : Return &HFC 'BMO overlay
            Case &HD3A8CD : Return &HFE 'BFM form map
        End Select
        Return 0
    End Function

    ''' <summary>A key that changes when the file is written again.</summary>
    Private Function AFPobj_FileKey(ByVal afpFileName As String) As String
        Try
            Dim fi As New System.IO.FileInfo(afpFileName)
            Return fi.FullName & "|" & fi.Length & "|" & fi.LastWriteTimeUtc.Ticks
        Catch ex As Exception
            Return afpFileName
        End Try
    End Function

    ''' <summary>Lists the resources of the open file from its start.</summary>
    Private Sub AFPobj_ScanResources(ByVal fNum As Long, ByRef retResources As List(Of AFPobj_Resource))
        Dim fileSize As Long = FileNum_GetFileSize(fNum)
        Dim pos As Long = 1
        Dim fr As AFPobj_FieldRef
        Dim nextOffset As Long
        Dim res As New AFPobj_Resource
        Dim inBRS As Boolean = False, inObject As Boolean = False
        Dim depth As Integer = 0     'open Begin fields outside BRS (BRG not counted)
        Dim objDepth As Integer = 0  'open Begin fields of the current resource object
        retResources = New List(Of AFPobj_Resource)
        Do While AFPobj_Field(fNum, pos, fileSize, fr.FieldType, fr.Length, nextOffset)
            fr.Offset = pos
            If fr.FieldType = &HD3A8CE And Not inObject Then 'BRS
                Dim fieldBytes() As Byte = AFPobj_FieldBytes(fNum, fr)
                Dim typeStr As String = ""
                res = New AFPobj_Resource
                AFP_GetBRinfo_Bytes(fieldBytes, fr.Length, res.NameE, typeStr, res.ResType)
                res.NameE = AFPobj_TrimName(res.NameE)
                res.StartOffset = pos
                inBRS = True
            ElseIf fr.FieldType = &HD3A9CE And inBRS Then 'ERS
                res.EndOffset = nextOffset
                If res.ObjOffset = 0 Then res.ObjOffset = pos
                If res.ObjEndOffset = 0 Then res.ObjEndOffset = pos
                res.NameA = AFP_ebcdic2ascii_String(res.NameE)
                retResources.Add(res)
                inBRS = False
                inObject = False
                objDepth = 0
            ElseIf inObject Or (inBRS And AFPobj_IsBegin(fr.FieldType)) Then
                If Not inObject Then
                    ' The object in the BRS gives the type and name the BRS lacks.
                    Dim fieldBytes() As Byte = AFPobj_FieldBytes(fNum, fr)
                    inObject = True
                    res.ObjOffset = pos
                    If res.ResType = 0 Then res.ResType = AFPobj_ResTypeOfBegin(fr.FieldType)
                    If res.NameE = "" Then res.NameE = AFPobj_TrimName(AFPobj_FieldName(fieldBytes))
                End If
                If AFPobj_IsBegin(fr.FieldType) Then objDepth = objDepth + 1
                If AFPobj_IsEnd(fr.FieldType) Then objDepth = objDepth - 1
                If objDepth <= 0 Then
                    res.ObjEndOffset = nextOffset
                    inObject = False
                    If Not inBRS Then
                        res.EndOffset = nextOffset
                        res.NameA = AFP_ebcdic2ascii_String(res.NameE)
                        retResources.Add(res)
                    End If
                End If
            ElseIf Not inBRS Then
                If AFPobj_IsBegin(fr.FieldType) And fr.FieldType <> &HD3A8C6 Then
                    If depth = 0 AndAlso AFPobj_ResTypeOfBegin(fr.FieldType) <> 0 Then
                        ' A resource object at the top level, without BRS.
                        Dim fieldBytes() As Byte = AFPobj_FieldBytes(fNum, fr)
                        res = New AFPobj_Resource
                        res.NameE = AFPobj_TrimName(AFPobj_FieldName(fieldBytes))
                        res.ResType = AFPobj_ResTypeOfBegin(fr.FieldType)
                        res.StartOffset = pos
                        res.ObjOffset = pos
                        inObject = True
                        objDepth = 1
                    Else
                        depth = depth + 1
                    End If
                ElseIf AFPobj_IsEnd(fr.FieldType) And fr.FieldType <> &HD3A9C6 Then
                    If depth > 0 Then depth = depth - 1
                End If
            End If
            pos = nextOffset
        Loop
    End Sub

    ''' <summary>The resource list of the file, scanned again only when the file changed.</summary>
    Private Function AFPobj_GetResources(ByVal afpFileName As String, ByVal openFileNumber As Long) As List(Of AFPobj_Resource)
        Dim key As String = AFPobj_FileKey(afpFileName)
        If key = AFPobj_ResFileKey Then Return AFPobj_Resources
        Dim fNum As Long
        Dim found As List(Of AFPobj_Resource) = Nothing
        If Not FileNum_OpenBINARY_ReadOnly_IfNeeded(afpFileName, openFileNumber, fNum) Then Return New List(Of AFPobj_Resource)
        Try
            AFPobj_ScanResources(fNum, found)
        Finally
            If openFileNumber < 1 Then FileNum_Close(fNum)
        End Try
        AFPobj_Resources = found
        AFPobj_ResFileKey = key
        Return found
    End Function

    ''' <summary>The names (ASCII, without trailing blanks) of the resources of the file: those in
    ''' its resource groups and resource objects at its top level, in file order.</summary>
    Public Sub AFPread_GetFileResourceArray(ByVal afpFileName As String, ByRef retResourceNames() As String, ByRef retResourceCount As Integer, Optional ByVal openFileNumber As Long = -1)
        AFPobj_ResFileKey = ""
        Dim found As List(Of AFPobj_Resource) = AFPobj_GetResources(afpFileName, openFileNumber)
        retResourceCount = found.Count
        ReDim retResourceNames(Math.Max(found.Count, 1) - 1)
        For i As Integer = 0 To found.Count - 1
            retResourceNames(i) = found(i).NameA
        Next
    End Sub

    ''' <summary>Takes the resource list another clsAFP has read, so this one need not scan the
    ''' same file again.</summary>
    Public Sub SetFileResourceArray_FromObject(ByVal objAFP As clsAFP)
        If objAFP Is Nothing Then Exit Sub
        AFPobj_Resources = New List(Of AFPobj_Resource)(objAFP.AFPobj_Resources)
        AFPobj_ResFileKey = objAFP.AFPobj_ResFileKey
    End Sub

    ''' <summary>Finds a resource by its ASCII name: first in the file, then in the folders of
    ''' ExternalResourcePaths (separated by ';'), in a file named after the resource (any
    ''' extension). resTypeWanted 0 takes any type.</summary>
    Private Function AFPobj_FindResource(ByVal afpFileName As String, ByVal resNameA As String, ByRef retResourceFile As String, ByRef retResource As AFPobj_Resource, ByVal ExternalResourcePaths As String, ByVal matchCase As Boolean, ByVal resTypeWanted As Integer) As Boolean
        Dim compareMode As CompareMethod = If(matchCase, CompareMethod.Binary, CompareMethod.Text)
        resNameA = Trim(resNameA)
        If resNameA = "" Then Return False
        For Each res As AFPobj_Resource In AFPobj_GetResources(afpFileName, -1)
            If StrComp(Trim(res.NameA), resNameA, compareMode) = 0 And (resTypeWanted = 0 Or res.ResType = resTypeWanted) Then
                retResourceFile = afpFileName
                retResource = res
                Return True
            End If
        Next
        For Each resDir As String In Split(ExternalResourcePaths, ";")
            resDir = Trim(resDir)
            If resDir = "" OrElse Not System.IO.Directory.Exists(resDir) Then Continue For
            For Each resFile As String In System.IO.Directory.GetFiles(resDir)
                If StrComp(System.IO.Path.GetFileNameWithoutExtension(resFile), resNameA, compareMode) <> 0 And StrComp(System.IO.Path.GetFileName(resFile), resNameA, compareMode) <> 0 Then Continue For
                ' The library file's own resources: the one of that name, else the first of the type.
                Dim libAFP As New clsAFP
                Dim fileRes As List(Of AFPobj_Resource) = libAFP.AFPobj_GetResources(resFile, -1)
                Dim pick As Integer = -1
                For i As Integer = fileRes.Count - 1 To 0 Step -1
                    If resTypeWanted = 0 Or fileRes(i).ResType = resTypeWanted Then
                        If pick = -1 Or StrComp(Trim(fileRes(i).NameA), resNameA, compareMode) = 0 Then pick = i
                    End If
                Next
                If pick >= 0 Then
                    retResourceFile = resFile
                    retResource = fileRes(pick)
                    Return True
                End If
            Next
        Next
        Return False
    End Function

    ''' <summary>Finds the resource of the ASCII name (see AFPobj_FindResource): the file it is in,
    ''' the offset of its Begin field and its resource type. matchCase False compares names
    ''' ignoring case. Returns False (file "", offset 0) when it is not found.</summary>
    Public Function AFPread_GetResourceInfo_ASCII(ByVal afpFileName As String, ByVal resNameASCII As String, ByRef retResourceFile As String, ByRef retResourceOffset As Long, ByRef retResourceType As Integer, ByVal ExternalResourcePaths As String, ByVal matchCase As Boolean, ByVal resTypeWanted As Integer) As Boolean
        Dim res As New AFPobj_Resource
        retResourceFile = ""
        retResourceOffset = 0
        If Not AFPobj_FindResource(afpFileName, resNameASCII, retResourceFile, res, ExternalResourcePaths, matchCase, resTypeWanted) Then Return False
        retResourceOffset = res.ObjOffset
        retResourceType = res.ResType
        Return True
    End Function

    ''' <summary>AFPread_GetResourceInfo_ASCII for a name in EBCDIC, as a field gives it.</summary>
    Public Function AFPread_GetResourceInfo_EBCDIC(ByVal afpFileName As String, ByVal resNameEBCDIC As String, ByRef retResourceFile As String, ByRef retResourceOffset As Long, ByRef retResourceType As Integer, ByVal ExternalResourcePaths As String, ByVal matchCase As Boolean, ByVal resTypeWanted As Integer) As Boolean
        Return AFPread_GetResourceInfo_ASCII(afpFileName, AFP_ebcdic2ascii_String(AFPobj_TrimName(resNameEBCDIC)), retResourceFile, retResourceOffset, retResourceType, ExternalResourcePaths, matchCase, resTypeWanted)
    End Function

#End Region

#Region "Extraction and file edits"

    Private Function AFPobj_ReadRange(ByVal fileName As String, ByVal firstOffset As Long, ByVal afterOffset As Long) As Byte()
        Dim fNum As Long
        Dim rangeBytes(CInt(Math.Max(afterOffset - firstOffset, 0)) - 1) As Byte
        If rangeBytes.Length = 0 Then Return rangeBytes
        If Not FileNum_OpenBINARY_ReadOnly_IfNeeded(fileName, -1, fNum) Then Return Nothing
        Try
            FileNum_Binary_GetBytes(fNum, firstOffset, rangeBytes.Length, rangeBytes)
        Finally
            FileNum_Close(fNum)
        End Try
        Return rangeBytes
    End Function

    ''' <summary>Writes the resource of the ASCII name (found as AFPread_GetResourceInfo_ASCII
    ''' finds it, ignoring case) to outFileName, made anew, or, with appendToOpenFile, at the end
    ''' of the open file outFileNumber. withBRS keeps the Begin/End Resource fields around the
    ''' object when the file has them.</summary>
    Public Function AFPread_ExtractResource(ByVal afpFileName As String, ByVal resNameASCII As String, ByVal withBRS As Boolean, ByVal outFileName As String, ByVal ExternalResourcePaths As String, ByRef outFileNumber As Long, ByVal appendToOpenFile As Boolean, ByVal resTypeWanted As Integer) As Boolean
        Dim res As New AFPobj_Resource
        Dim resFile As String = ""
        If Not AFPobj_FindResource(afpFileName, resNameASCII, resFile, res, ExternalResourcePaths, False, resTypeWanted) Then Return False
        Dim resBytes() As Byte
        If withBRS Then
            resBytes = AFPobj_ReadRange(resFile, res.StartOffset, res.EndOffset)
        Else
            resBytes = AFPobj_ReadRange(resFile, res.ObjOffset, res.ObjEndOffset)
        End If
        If resBytes Is Nothing OrElse resBytes.Length = 0 Then Return False
        If Not appendToOpenFile Then Return AFPfile_WriteBytesToNewFile(outFileName, resBytes)
        If outFileNumber <= 0 Then Return False
        Try
            Return FileNum_Binary_PutBytes(outFileNumber, FileNum_GetFileSize(outFileNumber) + 1, resBytes)
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>Writes the data of the object container (BOC) at bocOffset, its Object Container
    ''' Data fields joined, to outFileName. False when no BOC is there or it has no end.</summary>
    Public Function AFPfile_ExtractBOCtoFile(ByVal afpFileName As String, ByVal bocOffset As Long, ByVal outFileName As String) As Boolean
        Dim fNum As Long
        Dim fields As List(Of AFPobj_FieldRef) = Nothing
        Dim nextOffset As Long
        Dim objData As New List(Of Byte)
        If Not FileNum_OpenBINARY_ReadOnly_IfNeeded(afpFileName, -1, fNum) Then Return False
        Try
            If Not AFPobj_ReadObject(fNum, bocOffset, fields, nextOffset) OrElse fields(0).FieldType <> &HD3A892 Then Return False
            For Each fr As AFPobj_FieldRef In fields
                If fr.FieldType = &HD3EE92 Then 'OCD
                    Dim fieldBytes() As Byte = AFPobj_FieldBytes(fNum, fr)
                    Dim partBytes(0) As Byte, partLength As Integer
                    AFP_GetOCDinfo_Bytes(fieldBytes, fr.Length, partBytes, partLength)
                    For i As Integer = 0 To Math.Min(partLength, partBytes.Length) - 1
                        objData.Add(partBytes(i))
                    Next
                End If
            Next
        Finally
            FileNum_Close(fNum)
        End Try
        Return AFPfile_WriteBytesToNewFile(outFileName, objData.ToArray)
    End Function

    ''' <summary>Writes fileBytes to outFileName, made anew (an empty array leaves it empty).
    ''' False when the file cannot be made or written.</summary>
    Private Function AFPfile_WriteBytesToNewFile(ByVal outFileName As String, ByVal fileBytes() As Byte) As Boolean
        Try
            Dim outNum As Long
            If Not FileNum_OpenOUTPUT(outFileName, outNum) Then Return False
            If fileBytes.Length > 0 Then FileNum_Binary_PutBytes(outNum, 1, fileBytes)
            FileNum_Close(outNum)
        Catch ex As Exception
            Return False
        End Try
        Return True
    End Function

    ''' <summary>A BRS or ERS of the name (8 EBCDIC bytes) and, for a BRS, the type.</summary>
    Private Function AFPobj_BuildBRSorERS(ByVal fieldType As Integer, ByVal nameE As String, ByVal resType As Integer) As Byte()
        ' BRS: name, 2 reserved bytes, Resource Object Type triplet (X'21', 10 bytes); ERS: name.
        Dim fieldData(If(fieldType = &HD3A8CE, 19, 7)) As Byte
        Dim nameBytes() As Byte = AFPobj_StringToBytes(Left(nameE & New String(Chr(&H40), 8), 8))
        Array.Copy(nameBytes, fieldData, 8)
        If fieldType = &HD3A8CE Then
            fieldData(10) = 10
            fieldData(11) = &H21
            fieldData(12) = CByte(resType And &HFF)
        End If
        Return AFP_BuildField_Bytes(fieldType, fieldData)
    End Function

    ''' <summary>Writes outFileName (an existing, empty file) as the AFP file with the resources of
    ''' the given files put in a resource group before the field at insertOffset (1-based). Each
    ''' file may hold resource objects, BRS/ERS pairs or a resource group; an object without BRS
    ''' gets one with its name and type. False, and nothing written, when a file holds no
    ''' resource.</summary>
    Public Function AFPfile_AddResources(ByVal afpFileName As String, ByVal insertOffset As Long, ByRef resourceFileNames() As String, ByVal resourceFileCount As Integer, ByVal outFileName As String) As Boolean
        Dim groupBytes As New List(Of Byte)
        If insertOffset < 1 Or resourceFileCount < 1 Then Return False
        Try
            groupBytes.AddRange(AFPobj_StringToBytes(AFP_BuildBRGstring("")))
            For i As Integer = 0 To resourceFileCount - 1
                Dim libAFP As New clsAFP
                Dim fileRes As List(Of AFPobj_Resource) = libAFP.AFPobj_GetResources(resourceFileNames(i), -1)
                If fileRes.Count = 0 Then Return False
                For Each res As AFPobj_Resource In fileRes
                    If res.StartOffset <> res.ObjOffset Then
                        groupBytes.AddRange(AFPobj_ReadRange(resourceFileNames(i), res.StartOffset, res.EndOffset))
                    Else
                        groupBytes.AddRange(AFPobj_BuildBRSorERS(&HD3A8CE, res.NameE, res.ResType))
                        groupBytes.AddRange(AFPobj_ReadRange(resourceFileNames(i), res.ObjOffset, res.ObjEndOffset))
                        groupBytes.AddRange(AFPobj_BuildBRSorERS(&HD3A9CE, res.NameE, 0))
                    End If
                Next
            Next
            groupBytes.AddRange(AFPobj_StringToBytes(AFP_BuildERGstring("")))
            FileNum_CopyFileWithInsert(afpFileName, insertOffset, groupBytes.ToArray, outFileName)
        Catch ex As Exception
            Return False
        End Try
        Return True
    End Function

    ''' <summary>True when the resource whose Begin field (or BRS) is at afpFileOffset is a
    ''' TrueType/OpenType font or font collection in an object container; retResourceName is then
    ''' its name in ASCII.</summary>
    Public Function AFPread_Field_IsTTFobjectResource(ByVal afpFileName As String, ByVal afpFileOffset As Long, ByRef retResourceName As String, Optional ByVal openFileNumber As Long = -1) As Boolean
        Dim fNum As Long
        Dim fields As List(Of AFPobj_FieldRef) = Nothing
        Dim nextOffset As Long
        Dim isTTF As Boolean = False
        If Not FileNum_OpenBINARY_ReadOnly_IfNeeded(afpFileName, openFileNumber, fNum) Then Return False
        Try
            AFPobj_ReadObject(fNum, afpFileOffset, fields, nextOffset)
            If fields.Count > 0 AndAlso fields(0).FieldType = &HD3A892 Then
                Dim fieldBytes() As Byte = AFPobj_FieldBytes(fNum, fields(0))
                Dim bocName As String = "", comment As String = "", bocDate As String = "", bocTime As String = ""
                Dim byteCount As Integer, typeOID As String = ""
                AFP_GetBOCinfo_Bytes(fieldBytes, fields(0).Length, bocName, comment, bocDate, bocTime, byteCount, typeOID)
                ' Registered object types 51 (TrueType/OpenType font) and 53 (collection).
                If typeOID = "06072B120004010133" Or typeOID = "06072B120004010135" Then
                    isTTF = True
                    retResourceName = Trim(AFP_ebcdic2ascii_String(AFPobj_TrimName(bocName)))
                End If
            End If
        Finally
            If openFileNumber < 1 Then FileNum_Close(fNum)
        End Try
        Return isTTF
    End Function

#End Region

End Class
