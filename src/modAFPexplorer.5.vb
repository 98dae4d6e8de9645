''' <summary>
''' Works out whether an opened print file is AFP, IPDS, PCL or DMF, then routes field explanation
''' and field-information requests to the matching module. AFPexp_GetFileTypeString only returns the
''' type string and does not store it. The two dispatchers read AFPexp_FileTypeString instead, so
''' the caller must put one of those four strings there before calling them. AFPexp_FileName and
''' AFPexp_FileNumber are shared so that DMF command lookups and resource listing can reread the
''' open file. Hex view overrides the type-specific decoding of field data.
''' </summary>
Module modAFPexplorer

    ''' <summary>
    ''' Selects the branch in both dispatchers. It holds "AFP", "IPDS", "PCL" or "DMF", the same
    ''' strings AFPexp_GetFileTypeString returns. Any other value makes AFPexp_GetFieldExplanation
    ''' do nothing and makes the non-hex path of AFPexp_GetFieldInformation return "".
    ''' </summary>
    Public AFPexp_FileTypeString As String
    ''' <summary>
    ''' Path of the open file, reread by the DMF command lookup and by the resource listing.
    ''' </summary>
    Public AFPexp_FileName As String
    ''' <summary>
    ''' File number handed to DMFfile_ReadCommand together with the name.
    ''' </summary>
    Public AFPexp_FileNumber As Long

    '--------------------------------------------------------------------------------------------------------------------
    Public Sub AFPexp_GetFieldExplanation(theFieldTypeLONG As Integer, theFieldTypeSTR As String, ByRef theMachineCode As String, ByRef theExplanation As String, ByRef theIndentChange As Integer _
     , Optional ByVal dmfOffset As Long = 0)
        ' Fills the three ByRef outputs from the type-specific module. PCL is keyed by the string
        ' field type and the others by the numeric one. dmfOffset is used only for DMF.
        Dim myLen As Integer
        Dim myFlag As Integer
        Dim myCid As Integer
        Dim myType As Integer
        Select Case AFPexp_FileTypeString
            Case "AFP" : modAFP.AFP_GetFieldExplanation(theFieldTypeLONG, theMachineCode, theExplanation, theIndentChange)
            Case "IPDS" : modIPDS.IPDS_GetFieldExplanation(theFieldTypeLONG, theMachineCode, theExplanation, theIndentChange)
            Case "PCL" : modPCL.PCL_GetFieldExplanation(theFieldTypeSTR, theMachineCode, theExplanation, theIndentChange)
            Case "DMF"
                ' Both branches make the same call. Only the Else branch goes on to the indent
                ' adjustment.
                If theFieldTypeLONG = -1 Then
                    modDMF.DMF_GetFieldExplanation(theFieldTypeLONG, theMachineCode, theExplanation, theIndentChange)
                Else
                    modDMF.DMF_GetFieldExplanation(theFieldTypeLONG, theMachineCode, theExplanation, theIndentChange)
                    ' For DMF field type 19 with a positive offset, the command at that offset is
                    ' read back, and its misc type overrides the indent change. Types 9, 2 and 3
                    ' give 1, types 10, 8 and 5 give -1, and any other type keeps what
                    ' DMF_GetFieldExplanation set. The default offset of 0 skips the read.
                    If theFieldTypeLONG = 19 And dmfOffset > 0 Then
                        Dim myCommand(0) As Byte
                        modDMF.DMFfile_ReadCommand(AFPexp_FileName, dmfOffset, myLen, myFlag, myCommand, myCid, AFPexp_FileNumber)
                        Dim myMiscType As Integer
                        modDMF.DMF_ReadCmd_Misc_GetMiscType(myCommand, myCid, myMiscType)
                        If myMiscType = 9 Or myMiscType = 2 Or myMiscType = 3 Then
                            theIndentChange = 1
                        ElseIf myMiscType = 10 Or myMiscType = 8 Or myMiscType = 5 Then
                            theIndentChange = -1
                        End If
                    End If
                End If
        End Select
    End Sub
    '--------------------------------------------------------------------------------------------------------------------
    Public Sub AFPexp_PopulateExtractResources()
        ' Lists each resource name with its type string. A name whose info lookup returns False is
        ' skipped, so the list can be shorter than the array.
        Dim myBool As Boolean
        Dim myFileResources(0) As String
        Dim myNumFileResources As Integer
        modAFP.AFPread_GetFileResourceArray(AFPexp_FileName, myFileResources, myNumFileResources, -1)
        Dim myResType As Integer
        Dim myResourceTypeString As String = ""
        Dim myResourceName As String = ""
        Dim I As Integer
        Dim myLI As ListViewItem = Nothing
        ' Cleared first so that a repeated call does not append duplicate rows.
        frmExtractResources.ListView1.Items.Clear()
        For I = 0 To myNumFileResources - 1
            myBool = modAFP.AFPread_GetResourceInfo_ASCII(AFPexp_FileName, myFileResources(I), myResourceName, 0, myResType, "", False, 0)
            If myBool = True Then
                myResourceTypeString = modAFP.AFP_GetResourceTypeString(myResType)
                myLI = frmExtractResources.ListView1.Items.Add(myFileResources(I))
                myLI.SubItems.Add(myResourceTypeString)
            End If
        Next I
        Dim myDirectory As String
        ' The open file's folder, up to and including its last backslash or slash, as
        ' AFPexp_OpenFile keeps it. A name with neither yields an empty directory.
        myDirectory = AFPexp_FilePath
        frmExtractResources.Text1.Text = myDirectory
    End Sub
    '--------------------------------------------------------------------------------------------------------------------
    Public Function AFPexp_GetFieldInformation(theFieldTypeLONG As Integer, theFileTypeSTR As String, ByRef theFieldData() As Byte, ByVal theFieldLength As Integer, ByVal pclFieldParam As String, theDataIsEbcdic As Boolean, afpIsSegmented As Boolean) As String
        Dim myInfo As String = ""
        ' Hex view shows only the first theFieldLength bytes, whatever the array size. For
        ' example, bytes D3 A8 A8 with length 3 give "D3 A8 A8".
        If frmMain.mnuView_Hex.Checked = True Then
            Dim myInd As Integer = 1
            myInfo = BitConverter.ToString(theFieldData, 0, theFieldLength)
            myInfo = Replace(myInfo, "-", " ")
        Else
            Select Case AFPexp_FileTypeString
                Case "AFP" : myInfo = AFPexp_GetAFPfieldInformation(theFieldTypeLONG, theFieldData, theFieldLength, theDataIsEbcdic)
                Case "IPDS" : myInfo = AFPexp_GetIPDSfieldInformation(theFieldTypeLONG, theFieldData, theFieldLength, theDataIsEbcdic)
                Case "PCL" : myInfo = AFPexp_GetPCLfieldInformation(theFileTypeSTR, theFieldData, theFieldLength, pclFieldParam, theDataIsEbcdic)
                Case "DMF"
                    ' A 6-byte prefix is dropped. With theFieldLength 10, bytes 6 to 9 fill the
                    ' first four slots of a five-slot array, and 4 is passed as the length. A
                    ' field shorter than six bytes makes the copy fail.
                    Dim searchFieldData(theFieldLength - 6) As Byte
                    Array.Copy(theFieldData, 6, searchFieldData, 0, theFieldLength - 6)
                    ' For type -1 the whole field is used instead, but the length passed still
                    ' stays theFieldLength - 6.
                    If theFieldTypeLONG = -1 Then
                        ReDim searchFieldData(theFieldLength - 1)
                        Array.Copy(theFieldData, 0, searchFieldData, 0, theFieldLength)
                    End If
                    myInfo = AFPexp_GetDMFfieldInformation(theFieldTypeLONG, searchFieldData, theFieldLength - 6, False)
            End Select
        End If
        Return myInfo
    End Function
    '--------------------------------------------------------------------------------------------------------------------
    Public Function AFPexp_GetFileTypeString(theFileName As String) As String
        ' Detects the type by the first byte, then by extension, then by finding two consecutive
        ' well-formed IPDS or AFP fields. It returns "" when none is found.
        Dim myFileNumber As Long
        Dim myLen As Integer
        Dim myFlag As Integer
        ' Any error while opening the file or reading the first block jumps to errHandler2, which
        ' closes the file and returns "".
        On Error GoTo errHandler2
        Dim maxReadPosition As Long = 1000 * 1000
        FileNum_OpenBINARY_ReadOnly(theFileName, myFileNumber, 100000)
        Dim readPosition As Long = 1
        Dim I As Integer
        Dim byteData(32000) As Byte
        Dim myBOOL As Boolean
        Dim myFileTypeSTR As String = ""

        FileNum_Binary_GetBytes(myFileNumber, readPosition, -1, byteData)

        On Error GoTo -1

        ' A first byte of ESC (0x1B) means PCL. Otherwise a ".DMF" extension, compared
        ' case-insensitively, means DMF. The PCL test wins even for a .dmf file.
        If byteData(0) = &H1B Then
            modFileAPI.FileNum_Close(myFileNumber)
            Return "PCL"
        ElseIf UCase(Right(theFileName, 4)) = ".DMF" Then
            modFileAPI.FileNum_Close(myFileNumber)
            Return "DMF"
        End If

        ' Scans 32001-byte blocks starting at the 1-based readPosition. Each block advances by
        ' 32000, so consecutive blocks overlap by one byte.
        Do
            FileNum_Binary_GetBytes(myFileNumber, readPosition, -1, byteData)
            For I = 0 To 32000
                ' A 0xD6 byte is taken as a possible IPDS field whose start lies two bytes
                ' earlier. It is accepted only if a field reads there with a length over 3 and a
                ' second field reads at that start plus the length, which rules out stray D6
                ' bytes.
                If byteData(I) = &HD6 Then
                    myBOOL = modIPDS.IPDSfile_ReadField(theFileName, readPosition + I - 2, myFlag, myLen, myFileNumber)
                    If myBOOL = True Then
                        If myLen > 3 Then
                            myBOOL = modIPDS.IPDSfile_ReadField(theFileName, readPosition + I - 2 + myLen, myFlag, myLen, myFileNumber)
                            If myBOOL = True Then
                                readPosition = readPosition + I - 2
                                myFileTypeSTR = "IPDS"
                                Exit Do
                            End If
                        End If
                    End If
                ElseIf byteData(I) = &HD3 Then
                    ' A 0xD3 byte is tried as an AFP field starting three bytes earlier. Near the
                    ' file start, where that position is 0 or less, it is tried two bytes earlier
                    ' instead: readPosition 1 and I 2 try position 1. The same two-field check
                    ' applies.
                    If readPosition + I - 3 > 0 Then
                        myBOOL = modAFP.AFPfile_ReadField(theFileName, readPosition + I - 3, myFlag, myLen, myFileNumber, False)
                        If myBOOL = True Then
                            If myLen > 3 Then
                                myBOOL = modAFP.AFPfile_ReadField(theFileName, readPosition + I - 3 + myLen, myFlag, myLen, myFileNumber, False)
                                If myBOOL = True Then
                                    readPosition = readPosition + I - 3
                                    myFileTypeSTR = "AFP"
                                    Exit Do
                                End If
                            End If
                        End If
                    ElseIf readPosition + I - 2 > 0 Then
                        myBOOL = modAFP.AFPfile_ReadField(theFileName, readPosition + I - 2, myFlag, myLen, myFileNumber, False)
                        If myBOOL = True Then
                            If myLen > 3 Then
                                myBOOL = modAFP.AFPfile_ReadField(theFileName, readPosition + I - 2 + myLen, myFlag, myLen, myFileNumber, False)
                                If myBOOL = True Then
                                    readPosition = readPosition + I - 3
                                    myFileTypeSTR = "AFP"
                                    Exit Do
                                End If
                            End If
                        End If
                    End If
                End If
            Next I
            'Exit if our read position > maxReadPosition
            'This file doesn't appear to be afp, ipds, pcl, or dmf
            If readPosition > maxReadPosition And maxReadPosition > 0 Then
                readPosition = -1
                Exit Do
            End If
            readPosition = readPosition + 32000
        Loop
' Reached by leaving the loop through Exit Do. The file is closed and "AFP", "IPDS" or "" is
' returned.
errHandler:
        modFileAPI.FileNum_Close(myFileNumber)
        Return myFileTypeSTR
errHandler2:
        modFileAPI.FileNum_Close(myFileNumber)
        Return ""
    End Function
    '--------------------------------------------------------------------------------------------------------------------
    Public Function AFPexp_GetIPDSfieldInformation(fieldType As Integer, ByRef fieldData() As Byte, theFieldLength As Integer, dataIsEBCDIC As Boolean) As String
        ' Builds summary text for two IPDS field types. Any other type returns "".
        Dim myInfo As String = ""
        Select Case fieldType
            Case &HD63D
                Dim myInWidth As Integer
                Dim myInHeight As Integer
                Dim myBPP As Integer
                Dim myMag As Integer
                Dim myColor As Integer
                Dim myPosX As Integer
                Dim myPosY As Integer
                Dim myOutWidth As Integer
                Dim myImageWidth As Integer
                Dim myOutHeight As Integer
                Dim myDeviceWidth As Integer
                Dim myColorCode As String = ""
                ' The three outputs that are not needed are passed as Nothing. The numeric color
                ' is turned into a name for display.
                Call modIPDS.IPDS_GetWICinfo(fieldData, myInWidth, myInHeight, myBPP, myOutWidth, myOutHeight, myMag, Nothing, Nothing, Nothing, myPosX, myPosY, myColor)
                myColorCode = modIPDS.IPDS_ColorCode2ColorName(myColor)
                ' Gives one line of two-space-separated pairs, such as "InputImageSize=100x50
                ' OutputImageSize=200x100  Position=0,0".
                myInfo = "InputImageSize=" & myInWidth & "x" & myInHeight & "  OutputImageSize=" & myOutWidth & "x" & myOutHeight & "  Position=" & myPosX & "," & myPosY & "  BitsPerPixel=" & myBPP & "  Color=" & myColorCode & "  Magnification=" & myMag
            Case &HD64D
                myInfo = "<Image Data>"
        End Select
        Return myInfo
    End Function
    '--------------------------------------------------------------------------------------------------------------------
End Module
