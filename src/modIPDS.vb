''' <summary>
''' Decodes an IPDS print data stream, where each field starts with a 2-byte big-endian length
''' followed by a 2-byte command code whose first byte is D6. IPDSfile_FindFirstFieldOffset finds
''' the first field in a file by testing candidate headers with IPDSfile_ReadField. ReadField can
''' then step through the fields by adding each length to the offset. For image fields,
''' IPDS_GetWICinfo reads fixed offsets, while IPDS_GetWIC2info walks nested self-defining
''' parameters; both return the same set of geometry values. Every multi-byte value passes through
''' IPDS_4BytesToLONG, and the remaining functions turn command, mapping and color codes into text
''' or RGB values.
''' </summary>
Module modIPDS
    ' CC - Major ID CCFF
    ' FF - Minor ID CCFF
    ' XX - Or Any Code
    '
    Public Const IPDS_MID As Integer = &HD601  'D6 01
    ''' <summary>
    ''' Each command code joins its two type bytes big-endian, so IPDS_4BytesToLONG(0, 0, &amp;HD6,
    ''' &amp;H03) gives the same value as IPDS_NOP, and IPDS_GetFieldExplanation depends on that
    ''' match.
    ''' </summary>
    Public Const IPDS_NOP As Integer = &HD603  'D6 03
    Public Const IPDS_LFI As Integer = &HD60F  'D6 0F
    Public Const IPDS_LFCSC As Integer = &HD619   'D6 19
    Public Const IPDS_LCPC As Integer = &HD61A   'D6 1A
    Public Const IPDS_LCP As Integer = &HD61B   'D6 1B
    Public Const IPDS_LE As Integer = &HD61D   'D6 1D
    Public Const IPDS_LSS As Integer = &HD61E   'D6 1E
    Public Const IPDS_LFC As Integer = &HD61F    'D6 1F
    Public Const IPDS_WT As Integer = &HD62D   'D6 2D (B1) or (D3)
    Public Const IPDS_AR As Integer = &HD62E   'D6 2E
    Public Const IPDS_LF As Integer = &HD62F    'D6 2F
    Public Const IPDS_XOA As Integer = &HD633   'D6 33
    Public Const IPDS_WIC As Integer = &HD63D   'D6 3D
    Public Const IPDS_WIC2 As Integer = &HD63E   'D6 3E
    Public Const IPDS_LFE As Integer = &HD63F    'D6 3F
    Public Const IPDS_WI As Integer = &HD64D      'D6 4D
    Public Const IPDS_WI2 As Integer = &HD64E   'D6 4E
    Public Const IPDS_DF As Integer = &HD64F   'D6 4F
    Public Const IPDS_END As Integer = &HD65D   'D6 5D
    Public Const IPDS_BPS As Integer = &HD65F    'D6 5F
    Public Const IPDS_LPP As Integer = &HD66D   'D6 6D
    Public Const IPDS_DPS As Integer = &HD66F   'D6 6F
    Public Const IPDS_IO As Integer = &HD67D    'D6 7D
    Public Const IPDS_IPS As Integer = &HD67F   'D6 7F
    Public Const IPDS_WBCC As Integer = &HD680   'D6 80
    Public Const IPDS_WBC As Integer = &HD681   'D6 81
    Public Const IPDS_WGC As Integer = &HD684   'D6 84
    Public Const IPDS_WG As Integer = &HD685    'D6 85
    Public Const IPDS_XOH As Integer = &HD68F   'D6 8F
    Public Const IPDS_SHS As Integer = &HD697   'D6 97
    Public Const IPDS_LCC As Integer = &HD69F   'D6 9F
    Public Const IPDS_BP As Integer = &HD6AF    'D6 AF
    Public Const IPDS_EP As Integer = &HD6BF    'D6 BF
    Public Const IPDS_DUA As Integer = &HD6CE   'D6 CE
    Public Const IPDS_LPD As Integer = &HD6CF   'D6 CF
    Public Const IPDS_BO As Integer = &HD6DF    'D6 DF
    Public Const IPDS_STM As Integer = &HD6E4   'D6 E4
    Public Const IPDS_DO As Integer = &HD6EF    'D6 EF
    Public Const IPDS_ACK As Integer = &HD6FF   'D6 FF

    ''' <summary>
    ''' These are compared against the type read from bytes 2–3 of each self-defining parameter
    ''' inside WIC2 data. As unsuffixed hex literals they are positive Integers (IAP is 44139),
    ''' which matches the unsigned result IPDS_4BytesToLONG returns.
    ''' </summary>
    Public Const IPDS_SDF_IAP As Integer = &HAC6B   'Image Active Area Position
    Public Const IPDS_SDF_IOC As Integer = &HA66B   'Image Output Control
    Public Const IPDS_SDF_IDD As Integer = &HA6FB   'Image Data Descriptor

    ''' <summary>
    ''' Mapping codes are single bytes, as stored at offset 11 of an IOC parameter.
    ''' IPDS_GetImageMappingCodeString turns them into text, and IPDS_GetWIC2info uses POSANDTRIM as
    ''' its fallback when no output size is present.
    ''' </summary>
    Public Const IPDS_IMAP_POSANDTRIM As Byte = &H10
    Public Const IPDS_IMAP_SCALETOFIT As Byte = &H20
    Public Const IPDS_IMAP_CTRANDTRIM As Byte = &H30
    Public Const IPDS_IMAP_PNTTOPEL As Byte = &H41
    Public Const IPDS_IMAP_PNTTOPELDD As Byte = &H42
    Public Const IPDS_IMAP_REPANDTRIM As Byte = &H50
    Public Const IPDS_IMAP_SCALETOFIL As Byte = &H60

    ''' <summary>
    ''' Looks up a command code and reports its mnemonic, a description and a nesting change. The
    ''' change is +1 for commands that open a block (BP, BO, BPS and control commands such as WIC,
    ''' WGC, LFC), -1 for END and EP, and 0 otherwise. Adding the changes for BP, WIC2, WI2, END, EP
    ''' gives 1, 2, 2, 1, 0, back to the starting depth. Unknown codes give "???" with a change of
    ''' 0.
    ''' </summary>
    Public Sub IPDS_GetFieldExplanation(ByVal ipdsFieldCode As Integer,
                                        Optional ByRef ipds_MachineCode As String = "",
                                        Optional ByRef ipds_Explanation As String = "",
                                        Optional ByRef ipds_cLevelChange As Integer = 0)
        '
        ipds_MachineCode = ""
        ipds_Explanation = ""
        ipds_cLevelChange = 0
        ' The code must be the two type bytes combined big-endian, e.g. &HD6AF for BP; any value
        ' with nonzero upper bytes falls to Case Else.
        Select Case ipdsFieldCode
            Case IPDS_NOP
                ipds_MachineCode = "NOP"
                ipds_Explanation = "No Operation"
                ipds_cLevelChange = 0
            Case IPDS_AR
                ipds_MachineCode = "AR"
                ipds_Explanation = "Activate Resource"
                ipds_cLevelChange = 0
            Case IPDS_BP
                ipds_MachineCode = "BP"
                ipds_Explanation = "Begin Page"
                ipds_cLevelChange = 1
            Case IPDS_DF
                ipds_MachineCode = "DF"
                ipds_Explanation = "Deactivate Font"
                ipds_cLevelChange = 0
            Case IPDS_DUA
                ipds_MachineCode = "DUA"
                ipds_Explanation = "Define User Area"
                ipds_cLevelChange = 0
            Case IPDS_END
                ipds_MachineCode = "END"
                ipds_Explanation = "End"
                ipds_cLevelChange = -1
            Case IPDS_EP
                ipds_MachineCode = "EP"
                ipds_Explanation = "End Page"
                ipds_cLevelChange = -1
            Case IPDS_XOA
                ipds_MachineCode = "XOA"
                ipds_Explanation = "Execute Order Anystate"
                ipds_cLevelChange = 0
            Case IPDS_XOH
                ipds_MachineCode = "XOH"
                ipds_Explanation = "Execute Order Home State"
                ipds_cLevelChange = 0
            Case IPDS_LCC
                ipds_MachineCode = "LCC"
                ipds_Explanation = "Load Copy Control"
                ipds_cLevelChange = 0
            Case IPDS_LFE
                ipds_MachineCode = "LFE"
                ipds_Explanation = "Load Font Equivalence"
                ipds_cLevelChange = 0
            Case IPDS_LPD
                ipds_MachineCode = "LPD"
                ipds_Explanation = "Logical Page Description"
                ipds_cLevelChange = 0
            Case IPDS_LPP
                ipds_MachineCode = "LPP"
                ipds_Explanation = "Logical Page Position"
                ipds_cLevelChange = 0
            Case IPDS_MID
                ipds_MachineCode = "MID"
                ipds_Explanation = "Manage IPDS Dialog"
                ipds_cLevelChange = 0
            Case IPDS_SHS
                ipds_MachineCode = "SHS"
                ipds_Explanation = "Set Home State"
                ipds_cLevelChange = 0
            Case IPDS_STM
                ipds_MachineCode = "STM"
                ipds_Explanation = "Sense Type and Model"
                ipds_cLevelChange = 0
            Case IPDS_LE
                ipds_MachineCode = "LE"
                ipds_Explanation = "Load Equivalence"
                ipds_cLevelChange = 0
            Case IPDS_WT
                ipds_MachineCode = "WT"
                ipds_Explanation = "Write Text"
                ipds_cLevelChange = 0
            Case IPDS_WIC
                ipds_MachineCode = "WIC"
                ipds_Explanation = "Write Image Control"
                ipds_cLevelChange = 1
            Case IPDS_WI
                ipds_MachineCode = "WI"
                ipds_Explanation = "Write Image"
                ipds_cLevelChange = 0
            Case IPDS_WIC2
                ipds_MachineCode = "WIC2"
                ipds_Explanation = "Write Image Control 2"
                ipds_cLevelChange = 1
            Case IPDS_WI2
                ipds_MachineCode = "WI2"
                ipds_Explanation = "Write Image 2"
                ipds_cLevelChange = 0
            Case IPDS_WGC
                ipds_MachineCode = "WGC"
                ipds_Explanation = "Write Graphics Control"
                ipds_cLevelChange = 1
            Case IPDS_WG
                ipds_MachineCode = "WG"
                ipds_Explanation = "Write Graphics"
                ipds_cLevelChange = 0
            Case IPDS_WBCC
                ipds_MachineCode = "WBCC"
                ipds_Explanation = "Write BarCode Control"
                ipds_cLevelChange = 1
            Case IPDS_WBC
                ipds_MachineCode = "WBC"
                ipds_Explanation = "Write BarCode"
                ipds_cLevelChange = 0
            Case IPDS_BO
                ipds_MachineCode = "BO"
                ipds_Explanation = "Begin Overlay"
                ipds_cLevelChange = 1
            Case IPDS_DO
                ipds_MachineCode = "DO"
                ipds_Explanation = "Deactivate Overlay"
                ipds_cLevelChange = 0
            Case IPDS_IO
                ipds_MachineCode = "IO"
                ipds_Explanation = "Include Overlay"
                ipds_cLevelChange = 0
            Case IPDS_BPS
                ipds_MachineCode = "BPS"
                ipds_Explanation = "Begin Page Segment"
                ipds_cLevelChange = 1
            Case IPDS_DPS
                ipds_MachineCode = "DPS"
                ipds_Explanation = "Deactivate Page Segment"
                ipds_cLevelChange = 0
            Case IPDS_IPS
                ipds_MachineCode = "IPS"
                ipds_Explanation = "Include Page Segment"
                ipds_cLevelChange = 0
            Case IPDS_LCPC
                ipds_MachineCode = "LCPC"
                ipds_Explanation = "Loage CodePage Control"
                ipds_cLevelChange = 1
            Case IPDS_LCP
                ipds_MachineCode = "LCP"
                ipds_Explanation = "Load CodePage"
                ipds_cLevelChange = 0
            Case IPDS_LFCSC
                ipds_MachineCode = "LFCSC"
                ipds_Explanation = "Load Font Character Set Control"
                ipds_cLevelChange = 1
            Case IPDS_LFC
                ipds_MachineCode = "LFC"
                ipds_Explanation = "Load Font Control"
                ipds_cLevelChange = 1
            Case IPDS_LFI
                ipds_MachineCode = "LFI"
                ipds_Explanation = "Load Font Index"
                ipds_cLevelChange = 0
            Case IPDS_LF
                ipds_MachineCode = "LF"
                ipds_Explanation = "Load Font"
                ipds_cLevelChange = 0
            Case IPDS_LSS
                ipds_MachineCode = "LSS"
                ipds_Explanation = "Load Symbol Set"
                ipds_cLevelChange = 0
            Case IPDS_ACK
                ipds_MachineCode = "ACK"
                ipds_Explanation = "Acknowledge Reply"
                ipds_cLevelChange = 0
            Case Else
                ipds_MachineCode = "???"
                ipds_Explanation = "Unknown Command"
                ipds_cLevelChange = 0
        End Select
        '
    End Sub

    ''' <summary>
    ''' Builds image geometry from a WIC2 field by walking the parameters it contains and merging
    ''' values from the IAP, IOC and IDD parameters. ipdsFieldBytes must begin at the field's length
    ''' bytes, since the length is read from indexes 0–1. Parameters may appear in any order, and a
    ''' later one of the same type overwrites an earlier one.
    ''' </summary>
    Public Sub IPDS_GetWIC2info(ByRef ipdsFieldBytes() As Byte,
                          ByRef inpImgWidth As Integer,
                          ByRef inpImgHeight As Integer,
                          ByRef inpImgBitsPerPixel As Integer,
                          ByRef outImgWidth As Integer,
                          ByRef outImgHeight As Integer,
                          ByRef pelMagnification As Integer,
                          ByRef scanlineDirection As Integer,
                          ByRef scanlineSequenceDirection As Integer,
                          ByRef refCoordinateSystemCode As Integer,
                          ByRef outXpos As Integer,
                          ByRef outYpos As Integer,
                          ByRef outIPDScolorCode As Integer)
        '
        Dim ipdsFieldLength As Integer
        ' The loop below stops at this declared length as well as at the array size, so bytes past
        ' the declared length in a larger array are not parsed.
        ipdsFieldLength = IPDS_4BytesToLONG(0, 0, ipdsFieldBytes(0), ipdsFieldBytes(1))
        ' Locals start at 0 and stay 0 when their parameter is absent: a missing IAP gives
        ' position 0,0 and orientation 0, and a missing IOC triggers the fallback after the loop.
        Dim iapYposCM As Integer
        Dim iapXposCM As Integer
        Dim iapOrientation As Integer
        Dim iapRefCoordinateSystemCode As Integer
        Dim iddDPIx As Integer
        Dim iddDPIy As Integer
        Dim iddHeight As Integer
        Dim iddWidth As Integer
        Dim iocDPI As Integer
        Dim iocHeight As Integer
        Dim iocWidth As Integer
        Dim iocImageMappingTypeCode As Integer
        Dim iocXoffset As Integer
        Dim iocYoffset As Integer
        Dim sdfType As Integer
        Dim sdfLength As Integer
        Dim sdfRefByte As Integer = 5 'Self Defining Fields (a.k.a Parameters) start at byte 5 inside WIC2 ipds field
        Do
            ' Stops before reading a 4-byte parameter header that would run past the array.
            If sdfRefByte + 3 >= ipdsFieldBytes.Length Then Exit Do
            IPDS_ReadSelfDefiningField(ipdsFieldBytes, sdfRefByte, sdfType, sdfLength)
            ' A zero or negative length would never advance sdfRefByte, so the walk ends here
            ' instead of looping forever.
            If sdfLength <= 0 Then Exit Do
            ' Parameter types other than these three are skipped by their length without being
            ' decoded.
            Select Case sdfType
                Case IPDS_SDF_IAP '*** Image Active Area Position (44139) ***
                    ' Each reader indexes up to a fixed distance from the header (10 for IAP, 15
                    ' for IOC, 14 for IDD). These checks end the walk, instead of reading past the
                    ' array, when a parameter is cut short.
                    If sdfRefByte + 10 >= ipdsFieldBytes.Length Then Exit Do
                    IPDS_SDF_GetIAPinfo(ipdsFieldBytes,
                                        sdfRefByte,
                                        iapXposCM,
                                        iapYposCM,
                                        iapOrientation,
                                        iapRefCoordinateSystemCode)
                Case IPDS_SDF_IOC '*** Image Output Control (42603) ***
                    If sdfRefByte + 15 >= ipdsFieldBytes.Length Then Exit Do
                    IPDS_SDF_GetIOCinfo(ipdsFieldBytes,
                                        sdfRefByte,
                                        iocDPI,
                                        iocWidth,
                                        iocHeight,
                                        iocImageMappingTypeCode,
                                        iocXoffset,
                                        iocYoffset)
                Case IPDS_SDF_IDD '*** Image Data Descriptor (42747) ***
                    If sdfRefByte + 14 >= ipdsFieldBytes.Length Then Exit Do
                    IPDS_SDF_GetIDDinfo(ipdsFieldBytes,
                                        sdfRefByte,
                                        iddDPIx,
                                        iddDPIy,
                                        iddWidth,
                                        iddHeight)
            End Select
            ' The length includes the parameter's own 4-byte header, since the next header is
            ' expected exactly sdfLength bytes on. For example, an IAP of length 11 at byte 5
            ' moves the walk to byte 16.
            sdfRefByte += sdfLength
        Loop While sdfRefByte <= (ipdsFieldLength - 4)
        ' With no IOC, or an IOC with a zero dimension, the output size falls back to the IDD
        ' image size, with position-and-trim mapping and zero offsets.
        If iocWidth = 0 Or iocHeight = 0 Then
            iocWidth = iddWidth
            iocHeight = iddHeight
            iocImageMappingTypeCode = IPDS_IMAP_POSANDTRIM
            iocXoffset = 0
            iocYoffset = 0
        End If
        inpImgWidth = iddWidth
        inpImgHeight = iddHeight
        ' WIC2 data is always reported here as 1 bit per pel at magnification 1, whereas
        ' IPDS_GetWICinfo reads the magnification from the field.
        inpImgBitsPerPixel = 1
        outImgWidth = iocWidth
        outImgHeight = iocHeight
        pelMagnification = 1
        ' The sequence direction is taken as 90 degrees past the scanline direction, wrapping at
        ' 360: orientation 90 gives 180, and 270 gives 0.
        scanlineSequenceDirection = (iapOrientation + 90) Mod 360
        ' &HFFFF is one of the codes IPDS_ColorCode2ColorRGB maps to black and
        ' IPDS_ColorCode2ColorName reports as DEFAULT.
        outIPDScolorCode = &HFFFF
        outXpos = iapXposCM
        outYpos = iapYposCM
        scanlineDirection = iapOrientation
        refCoordinateSystemCode = iapRefCoordinateSystemCode
    End Sub


    ''' <summary>
    ''' Reads the parameter header at sdfPos: bytes 0–1 are the big-endian length and bytes 2–3 the
    ''' big-endian type. For example, 00 0B AC 6B gives length 11 and type 44139, which is
    ''' IPDS_SDF_IAP. The caller must ensure that sdfPos + 3 lies inside the array.
    ''' </summary>
    Private Sub IPDS_ReadSelfDefiningField(ByRef ipdsFieldBytes() As Byte, ByVal sdfPos As Integer,
                                           ByRef sdfType As Integer, ByRef sdfLength As Integer)
        'Self Defining Fields (a.k.a: SGC or Parameters)
        sdfLength = IPDS_4BytesToLONG(0, 0, ipdsFieldBytes(sdfPos + 0), ipdsFieldBytes(sdfPos + 1))
        sdfType = IPDS_4BytesToLONG(0, 0, ipdsFieldBytes(sdfPos + 2), ipdsFieldBytes(sdfPos + 3))
    End Sub

    ''' <summary>
    ''' Decodes an Image Active Area Position parameter whose header starts at iapStartByte: a
    ''' 16-bit X at +4, a 16-bit Y at +6, orientation at +8 and the reference coordinate code at
    ''' +10. Byte +9 is not read, and positions come out unsigned, 0 to 65535.
    ''' </summary>
    Private Sub IPDS_SDF_GetIAPinfo(ByRef ipdsFieldBytes() As Byte,
                                ByVal iapStartByte As Integer,
                                ByRef iapXpos As Integer,
                                ByRef iapYpos As Integer,
                                ByRef iapOrientation As Integer,
                                ByRef iapRefCoordinateSystemCode As Integer)
        'Image Active Area Position
        iapXpos = IPDS_4BytesToLONG(0, 0, ipdsFieldBytes(iapStartByte + 4), ipdsFieldBytes(iapStartByte + 5))
        iapYpos = IPDS_4BytesToLONG(0, 0, ipdsFieldBytes(iapStartByte + 6), ipdsFieldBytes(iapStartByte + 7))
        ' The stored byte is doubled, so 45 becomes 90 and 135 becomes 270; IPDS_GetWIC2info then
        ' treats the result as degrees modulo 360.
        iapOrientation = ipdsFieldBytes(iapStartByte + 8) * 2
        iapRefCoordinateSystemCode = ipdsFieldBytes(iapStartByte + 10)
    End Sub

    ''' <summary>
    ''' Decodes an Image Data Descriptor parameter: unit-base flag at +6, X and Y resolutions at +7
    ''' and +9, width at +11 and height at +13, each 16-bit big-endian. The caller guarantees that
    ''' index +14 exists.
    ''' </summary>
    Private Sub IPDS_SDF_GetIDDinfo(ByRef ipdsFieldBytes() As Byte,
                                  ByVal iddStartByte As Integer,
                                  ByRef iddDPIx As Integer,
                                  ByRef iddDPIy As Integer,
                                  ByRef iddWidth As Integer,
                                  ByRef iddHeight As Integer)
        'Image Data Descriptor
        Dim iddUnitBase As Integer = ipdsFieldBytes(iddStartByte + 6)
        ' Resolutions are held as Double so the scaling keeps its fraction until the final CInt.
        Dim iddXdpi As Double = IPDS_4BytesToLONG(0, 0, ipdsFieldBytes(iddStartByte + 7), ipdsFieldBytes(iddStartByte + 8))
        If iddUnitBase = 1 Then iddXdpi = iddXdpi * 2.54
        ' With unit base 0, a stored 2400 becomes 240. With unit base 1, the value is first
        ' multiplied by 2.54. CInt then rounds to nearest with ties to even, so 36.5 becomes
        ' 36.
        iddXdpi = iddXdpi / 10
        iddDPIx = CInt(iddXdpi)
        ' The Y resolution is scaled the same way as X. For example, with unit base 1 a stored
        ' 1181 becomes 1181 × 2.54 / 10 = 299.974, which rounds to 300.
        Dim iddYdpi As Double = IPDS_4BytesToLONG(0, 0, ipdsFieldBytes(iddStartByte + 9), ipdsFieldBytes(iddStartByte + 10))
        If iddUnitBase = 1 Then iddYdpi = iddYdpi * 2.54
        iddYdpi = iddYdpi / 10
        iddDPIy = CInt(iddYdpi)
        ' Width and height are raw counts and are not scaled by the unit base.
        iddWidth = IPDS_4BytesToLONG(0, 0, ipdsFieldBytes(iddStartByte + 11), ipdsFieldBytes(iddStartByte + 12))
        iddHeight = IPDS_4BytesToLONG(0, 0, ipdsFieldBytes(iddStartByte + 13), ipdsFieldBytes(iddStartByte + 14))
    End Sub

    '*** Begin IPDS acquired from 2.60 IPDS.BAS ***

    Private Sub IPDS_SDF_GetIOCinfo(ByRef ipdsFieldBytes() As Byte,
                                   ByVal iocStartByte As Integer,
                                   ByRef iocDPI As Integer,
                                   ByRef iocWidth As Integer,
                                   ByRef iocHeight As Integer,
                                   ByRef iocImageMappingTypeCode As Integer,
                                   ByRef iocXoffset As Integer,
                                   ByRef iocYoffset As Integer)
        'Image Output Constrol data IOC
        Dim iocUnitBase As Integer = ipdsFieldBytes(iocStartByte + 4)
        ' Decodes an Image Output Control parameter: unit base at +4, pitch at +5, width at +7,
        ' height at +9, mapping code byte at +11, and X and Y offsets at +12 and +14. The pitch is
        ' scaled exactly like the IDD resolutions, so unit base 0 with a stored 3000 gives 300.
        ' The caller guarantees that index +15 exists.
        Dim iocDPitch As Double = IPDS_4BytesToLONG(0, 0, ipdsFieldBytes(iocStartByte + 5), ipdsFieldBytes(iocStartByte + 6))
        If iocUnitBase = 1 Then iocDPitch = iocDPitch * 2.54
        iocDPitch = iocDPitch / 10
        iocDPI = CInt(iocDPitch)
        iocWidth = IPDS_4BytesToLONG(0, 0, ipdsFieldBytes(iocStartByte + 7), ipdsFieldBytes(iocStartByte + 8))
        iocHeight = IPDS_4BytesToLONG(0, 0, ipdsFieldBytes(iocStartByte + 9), ipdsFieldBytes(iocStartByte + 10))
        ' The mapping byte is passed through unchanged, even when it matches none of the
        ' IPDS_IMAP_ constants.
        iocImageMappingTypeCode = ipdsFieldBytes(iocStartByte + 11)
        ' Offsets come out unsigned, 0 to 65535, because both high bytes passed in are zero.
        iocXoffset = IPDS_4BytesToLONG(0, 0, ipdsFieldBytes(iocStartByte + 12), ipdsFieldBytes(iocStartByte + 13))
        iocYoffset = IPDS_4BytesToLONG(0, 0, ipdsFieldBytes(iocStartByte + 14), ipdsFieldBytes(iocStartByte + 15))
    End Sub
    ''' <summary>
    ''' Returns a label for an image mapping code, or an empty string for any code that is not one
    ''' of the seven IPDS_IMAP_ constants.
    ''' </summary>
    Public Function IPDS_GetImageMappingCodeString(ByVal mappingTypeCode As Byte) As String
        Dim strMappingCode As String = ""
        Select Case CInt(mappingTypeCode)
            Case IPDS_IMAP_POSANDTRIM : strMappingCode = "Postion and trim"
            Case IPDS_IMAP_SCALETOFIT : strMappingCode = "Scale to fit"
            Case IPDS_IMAP_CTRANDTRIM : strMappingCode = "Center and Trim"
            Case IPDS_IMAP_PNTTOPEL : strMappingCode = "Point To pel"
            Case IPDS_IMAP_PNTTOPELDD : strMappingCode = "Point to pel with double-dot"
            Case IPDS_IMAP_REPANDTRIM : strMappingCode = "Replicate and trim"
            Case IPDS_IMAP_SCALETOFIL : strMappingCode = "Scale to fill"
        End Select
        Return strMappingCode
    End Function
    ''' <summary>
    ''' Scans a file chunk by chunk for the first position where two consecutive well-formed field
    ''' headers appear, and returns that position's 1-based offset. It returns -1 if the file cannot
    ''' be opened or if the scan passes maxSearchOffset without a match.
    ''' </summary>
    Public Function IPDSfile_FindFirstFieldOffset(ByVal ipdsFileName As String,
                                                  Optional ByVal maxSearchOffset As Long = 1000000) As Long
        '
        Dim lngFileOffset As Long
        Dim ipdsFileNumber As Long
        ' Only the open is guarded; after On Error GoTo 0, any later error propagates to the
        ' caller.
        On Error GoTo L1
        FileNum_OpenBINARY(ipdsFileName, ipdsFileNumber)
        On Error GoTo 0
        '
        Dim ipdsFieldType As Integer
        Dim ipdsFieldLength As Integer
        Dim ipdsFieldFound As Boolean
        'Search for the first field
        lngFileOffset = 1 'All Fields start with X'D6'
        ' The buffer holds indexes 0 to 32000, which is 32001 bytes, while the offset advances by
        ' 32000. Each chunk's last byte is therefore also the next chunk's first byte.
        Dim ipdsFieldbytes(32000) As Byte
        Dim ixFieldByte As Integer
        Do
            FileNum_Binary_GetBytes(ipdsFileNumber, lngFileOffset, -1, ipdsFieldbytes)
            For ixFieldByte = 0 To 32000
                ' A D6 byte is taken as the first type byte, so the candidate field starts two
                ' bytes earlier, at its length. For example, D6 at index 10 of the chunk read from
                ' offset 1 is at file position 11, so the candidate starts at 9.
                If ipdsFieldbytes(ixFieldByte) = &HD6 Then
                    ' Passing the open file number makes IPDSfile_ReadField reuse the handle
                    ' without closing it, so many candidates can be tested without reopening the
                    ' file.
                    ipdsFieldFound = IPDSfile_ReadField(ipdsFileName, lngFileOffset + ixFieldByte - 2, ipdsFieldType, ipdsFieldLength, ipdsFileNumber)
                    If ipdsFieldFound = True Then
                        ' Lengths of 3 or less are rejected because they are shorter than the
                        ' 4-byte header just read.
                        If ipdsFieldLength > 3 Then
                            'Found a field- Read another one to verify ???
                            ipdsFieldFound = IPDSfile_ReadField(ipdsFileName, lngFileOffset + ixFieldByte - 2 + ipdsFieldLength, ipdsFieldType, ipdsFieldLength, ipdsFileNumber)
                            If ipdsFieldFound = True Then
                                '
                                lngFileOffset = lngFileOffset + ixFieldByte - 2
                                Exit Do
                                '
                            End If
                        End If
                    End If
                End If
            Next ixFieldByte
            ' The limit is checked only after a whole chunk has been scanned, so a match somewhat
            ' beyond maxSearchOffset can still be returned. A maxSearchOffset of 0 or less removes
            ' the limit.
            If lngFileOffset > maxSearchOffset And maxSearchOffset > 0 Then
                lngFileOffset = -1
                Exit Do
            End If
            lngFileOffset = lngFileOffset + 32000
        Loop
        '
        FileNum_Close(ipdsFileNumber)
        Return lngFileOffset
        '
L1:
        ' Reached only when opening the file raises an error.
        FileNum_Close(ipdsFileNumber)
        Return -1
        '
    End Function

    ''' <summary>
    ''' Reads image geometry from a WIC field at fixed offsets with no length checks, so the array
    ''' must hold at least 31 bytes and begin at the field's length bytes. Sizes are 16-bit,
    ''' directions are stored bytes doubled, positions are 24-bit, and bits per pel is fixed at 1.
    ''' </summary>
    Public Sub IPDS_GetWICinfo(ByRef ipdsFieldBytes() As Byte,
                          ByRef inpImgWidth As Integer,
                          ByRef inpImgHeight As Integer,
                          ByRef inpImgBitsPerPixel As Integer,
                          ByRef outImgWidth As Integer,
                          ByRef outImgHeight As Integer,
                          ByRef pelMagnification As Integer,
                          ByRef scanlineDirection As Integer,
                          ByRef scanlineSequenceDirection As Integer,
                          ByRef refCoordinateSystemCode As Integer,
                          ByRef outXpos As Integer,
                          ByRef outYpos As Integer,
                          ByRef outIPDScolorCode As Integer)
        '
        outImgWidth = IPDS_4BytesToLONG(0, 0, ipdsFieldBytes(5), ipdsFieldBytes(6))
        outImgHeight = IPDS_4BytesToLONG(0, 0, ipdsFieldBytes(7), ipdsFieldBytes(8))
        inpImgWidth = IPDS_4BytesToLONG(0, 0, ipdsFieldBytes(9), ipdsFieldBytes(10))
        inpImgHeight = IPDS_4BytesToLONG(0, 0, ipdsFieldBytes(11), ipdsFieldBytes(12))
        inpImgBitsPerPixel = 1
        ' Magnification, both directions and the reference code are read from single bytes at
        ' indexes 15, 17, 19 and 21; indexes 13, 14, 16, 18 and 20 are not read.
        pelMagnification = ipdsFieldBytes(15)
        ' A stored 45 gives 90, the same doubling used in IPDS_SDF_GetIAPinfo.
        scanlineDirection = ipdsFieldBytes(17) * 2
        scanlineSequenceDirection = ipdsFieldBytes(19) * 2
        refCoordinateSystemCode = ipdsFieldBytes(21)
        ' Each position takes three bytes (22–24 and 26–28), giving 0 to 16777215; index 25 is not
        ' read.
        outXpos = IPDS_4BytesToLONG(&H0, ipdsFieldBytes(22), ipdsFieldBytes(23), ipdsFieldBytes(24))
        outYpos = IPDS_4BytesToLONG(&H0, ipdsFieldBytes(26), ipdsFieldBytes(27), ipdsFieldBytes(28))
        ' This two-byte color code is the form that IPDS_ColorCode2ColorRGB and
        ' IPDS_ColorCode2ColorName accept.
        outIPDScolorCode = IPDS_4BytesToLONG(0, 0, ipdsFieldBytes(29), ipdsFieldBytes(30))
        '
    End Sub

    ''' <summary>
    ''' Combines four bytes, most significant first, into a signed 32-bit Integer using two's
    ''' complement. When the high byte is above 127, its top bit is cleared first so the sum stays
    ''' within Integer range, and 2^31 is then subtracted. For example, FF FF FF FE sums to
    ''' 2147483646 and becomes -2. Every call in this module passes 0 as the high byte, so results
    ''' here range from 0 to 16777215.
    ''' </summary>
    Private Function IPDS_4BytesToLONG(ByVal ByteHigh As Byte, ByVal ByteMidH As Byte, ByVal ByteMidL As Byte, ByVal ByteLow As Byte) As Integer
        Dim MsbByte As Integer = ByteHigh
        Dim MidhByte As Integer = ByteMidH
        Dim MidlByte As Integer = ByteMidL
        Dim LsbByte As Integer = ByteLow
        Dim Value As Integer
        If (MsbByte > 127) Then
            MsbByte = MsbByte Xor 128
            Value = MsbByte * 16777216 + MidhByte * 65536 + MidlByte * 256 + LsbByte
            ' The subtraction is done in Long because 2147483648 does not fit in an Integer. The
            ' result, between -2147483648 and -1, always fits back into CInt.
            Value = CInt(Value - 2147483648L)
        Else
            Value = MsbByte * 16777216 + MidhByte * 65536 + MidlByte * 256 + LsbByte
        End If
        Return Value
    End Function

    ''' <summary>
    ''' Maps an IPDS color code to an OLE color value, which it returns, and to its red, green and
    ''' blue parts through the ByRef arguments. Codes 1–6 and their &amp;HFF01–&amp;HFF06 forms give
    ''' the same colors. 0, &amp;HFF00, &amp;HFF07, &amp;HFFFF, 8, &amp;HFF08 and any unlisted code
    ''' give black. Both ColorTranslator.ToOle and RGB put red in the low byte, e.g. RGB(255, 128,
    ''' 0) = 33023.
    ''' </summary>
    Public Function IPDS_ColorCode2ColorRGB(ByVal IPDSColorCode As Integer,
                                            ByRef cRed As Integer,
                                            ByRef cGreen As Integer,
                                            ByRef cBlue As Integer) As Integer
        If IPDSColorCode = &H0 Or IPDSColorCode = &HFF00 Or IPDSColorCode = &HFF07 Or IPDSColorCode = &HFFFF Then
            IPDS_ColorCode2ColorRGB = System.Drawing.ColorTranslator.ToOle(System.Drawing.Color.Black)
            cRed = 0
            cGreen = 0
            cBlue = 0
        ElseIf IPDSColorCode = &H1 Or IPDSColorCode = &HFF01 Then
            IPDS_ColorCode2ColorRGB = System.Drawing.ColorTranslator.ToOle(System.Drawing.Color.Blue)
            cRed = 0 : cGreen = 0 : cBlue = 255
        ElseIf IPDSColorCode = &H2 Or IPDSColorCode = &HFF02 Then
            IPDS_ColorCode2ColorRGB = System.Drawing.ColorTranslator.ToOle(System.Drawing.Color.Red)
            cRed = 255 : cGreen = 0 : cBlue = 0
        ElseIf IPDSColorCode = &H3 Or IPDSColorCode = &HFF03 Then
            IPDS_ColorCode2ColorRGB = System.Drawing.ColorTranslator.ToOle(System.Drawing.Color.Magenta)
            cRed = 255 : cGreen = 0 : cBlue = 255
        ElseIf IPDSColorCode = &H4 Or IPDSColorCode = &HFF04 Then
            ' Color.Lime is 0, 255, 0, matching the components set here, whereas Color.Green is 0,
            ' 128, 0.
            IPDS_ColorCode2ColorRGB = System.Drawing.ColorTranslator.ToOle(System.Drawing.Color.Lime)
            cRed = 0 : cGreen = 255 : cBlue = 0
        ElseIf IPDSColorCode = &H5 Or IPDSColorCode = &HFF05 Then
            IPDS_ColorCode2ColorRGB = System.Drawing.ColorTranslator.ToOle(System.Drawing.Color.Cyan)
            cRed = 0 : cGreen = 255 : cBlue = 255
        ElseIf IPDSColorCode = &H6 Or IPDSColorCode = &HFF06 Then
            IPDS_ColorCode2ColorRGB = System.Drawing.ColorTranslator.ToOle(System.Drawing.Color.Yellow)
            cRed = 255 : cGreen = 255 : cBlue = 0
        ElseIf IPDSColorCode = &H7 Then
            IPDS_ColorCode2ColorRGB = System.Drawing.ColorTranslator.ToOle(System.Drawing.Color.White)
            cRed = 255 : cGreen = 255 : cBlue = 255
        ElseIf IPDSColorCode = &HFF07 Then
            IPDS_ColorCode2ColorRGB = System.Drawing.ColorTranslator.ToOle(System.Drawing.Color.Black)
            cRed = 0 : cGreen = 0 : cBlue = 0
        ElseIf IPDSColorCode = &H8 Then
            IPDS_ColorCode2ColorRGB = System.Drawing.ColorTranslator.ToOle(System.Drawing.Color.Black)
            cRed = 0 : cGreen = 0 : cBlue = 0
        ElseIf IPDSColorCode = &HFF08 Then
            IPDS_ColorCode2ColorRGB = System.Drawing.ColorTranslator.ToOle(System.Drawing.Color.Black)
            cRed = 0 : cGreen = 0 : cBlue = 0
        ElseIf IPDSColorCode = &H9 Then
            ' From here on each code has a single form, so the &HFF-prefixed versions of 9 to &H10
            ' fall to the final Else and give black.
            IPDS_ColorCode2ColorRGB = RGB(0, 0, 170)
            cRed = 0 : cGreen = 0 : cBlue = 170
        ElseIf IPDSColorCode = &HA Then
            IPDS_ColorCode2ColorRGB = RGB(255, 128, 0)
            cRed = 255 : cGreen = 128 : cBlue = 0
        ElseIf IPDSColorCode = &HB Then
            IPDS_ColorCode2ColorRGB = RGB(170, 0, 170)
            cRed = 170 : cGreen = 0 : cBlue = 170
        ElseIf IPDSColorCode = &HC Then
            IPDS_ColorCode2ColorRGB = RGB(0, 146, 0)
            cRed = 0 : cGreen = 146 : cBlue = 0
        ElseIf IPDSColorCode = &HD Then
            IPDS_ColorCode2ColorRGB = RGB(0, 146, 170)
            cRed = 0 : cGreen = 146 : cBlue = 170
        ElseIf IPDSColorCode = &HE Then
            IPDS_ColorCode2ColorRGB = RGB(196, 160, 32)
            cRed = 196 : cGreen = 160 : cBlue = 32
        ElseIf IPDSColorCode = &HF Then
            IPDS_ColorCode2ColorRGB = RGB(131, 131, 131)
            cRed = 131 : cGreen = 131 : cBlue = 131
        ElseIf IPDSColorCode = &H10 Then
            IPDS_ColorCode2ColorRGB = RGB(144, 48, 0)
            cRed = 144 : cGreen = 48 : cBlue = 0
        Else
            IPDS_ColorCode2ColorRGB = System.Drawing.ColorTranslator.ToOle(System.Drawing.Color.Black)
            cRed = 0
            cGreen = 0
            cBlue = 0
        End If
    End Function

    ''' <summary>
    ''' Names a color code for display. It pairs with IPDS_ColorCode2ColorRGB but does not match it
    ''' exactly: here &amp;HFF07 and &amp;HFFFF are DEFAULT, &amp;H8 is BLACK and &amp;HFF08 is
    ''' PAPER COLOR, while the RGB function gives black for all four. Unlisted codes, including
    ''' &amp;HFF09 and above, return UNKNOWN.
    ''' </summary>
    Public Function IPDS_ColorCode2ColorName(ByVal IPDSColorCode As Integer) As String
        If IPDSColorCode = &H0 Or IPDSColorCode = &HFF00 Or IPDSColorCode = &HFFFF Then
            Return "DEFAULT"
        ElseIf IPDSColorCode = &H1 Or IPDSColorCode = &HFF01 Then
            Return "BLUE"
        ElseIf IPDSColorCode = &H2 Or IPDSColorCode = &HFF02 Then
            Return "RED"
        ElseIf IPDSColorCode = &H3 Or IPDSColorCode = &HFF03 Then
            Return "MAGENTA"
        ElseIf IPDSColorCode = &H4 Or IPDSColorCode = &HFF04 Then
            ' GREEN here corresponds to the full-green Lime value returned by
            ' IPDS_ColorCode2ColorRGB.
            Return "GREEN"
        ElseIf IPDSColorCode = &H5 Or IPDSColorCode = &HFF05 Then
            Return "CYAN"
        ElseIf IPDSColorCode = &H6 Or IPDSColorCode = &HFF06 Then
            Return "YELLOW"
        ElseIf IPDSColorCode = &H7 Then
            Return "WHITE"
        ElseIf IPDSColorCode = &HFF07 Then
            Return "DEFAULT"
        ElseIf IPDSColorCode = &H8 Then
            Return "BLACK"
        ElseIf IPDSColorCode = &HFF08 Then
            Return "PAPER COLOR"
        ElseIf IPDSColorCode = &H9 Then
            Return "DARK BLUE"
        ElseIf IPDSColorCode = &HA Then
            Return "ORANGE"
        ElseIf IPDSColorCode = &HB Then
            Return "PURPLE"
        ElseIf IPDSColorCode = &HC Then
            Return "DARK GREEN"
        ElseIf IPDSColorCode = &HD Then
            Return "DARK TURQUOISE"
        ElseIf IPDSColorCode = &HE Then
            Return "MUSTARD"
        ElseIf IPDSColorCode = &HF Then
            Return "GREY"
        ElseIf IPDSColorCode = &H10 Then
            Return "BROWN"
        Else
            Return "UNKNOWN"
        End If
    End Function

    ''' <summary>
    ''' Reads the 4-byte header at a 1-based file offset and reports whether its third byte is D6.
    ''' If it is, length and type come from bytes 0–1 and 2–3; for example, 00 1A D6 AF gives length
    ''' 26 and type &amp;HD6AF, which is BP. When the byte is not D6, the length and type arguments
    ''' are left unchanged. ipdsFileOffset is ByRef but is never modified.
    ''' </summary>
    Public Function IPDSfile_ReadField(ByVal ipdsFileName As String,
                                       ByRef ipdsFileOffset As Long,
                                       ByRef ipdsFieldType As Integer,
                                       ByRef ipdsFieldLength As Integer,
                                       Optional ByVal openFileNumber As Long = -1) As Boolean
        Dim ipdsFileNumber As Long
        ' With the default of -1, the function opens and closes the file itself. When a handle is
        ' passed in, the caller keeps ownership and the file stays open.
        If openFileNumber = -1 Then
            On Error GoTo L0
            FileNum_OpenBINARY(ipdsFileName, ipdsFileNumber)
            On Error GoTo 0
        Else
            ipdsFileNumber = openFileNumber
        End If
        '
        Dim ipdsFieldbytes(3) As Byte
        FileNum_Binary_GetBytes(ipdsFileNumber, ipdsFileOffset, -1, ipdsFieldbytes)
        ' The file is closed right after the read and before the bytes are checked, so both
        ' outcomes below share this one close.
        If openFileNumber = -1 Then FileNum_Close(ipdsFileNumber)
        If ipdsFieldbytes(2) <> &HD6 Then
            '
            IPDSfile_ReadField = False
            '
        Else
            ipdsFieldLength = IPDS_4BytesToLONG(0, 0, ipdsFieldbytes(0), ipdsFieldbytes(1))
            ipdsFieldType = IPDS_4BytesToLONG(0, 0, ipdsFieldbytes(2), ipdsFieldbytes(3))
            '
            IPDSfile_ReadField = True
        End If
        Exit Function
' Reached only if opening fails. Setting both outputs to -1 marks this failure apart from a header
' that simply does not match.
L0:
        If openFileNumber = -1 Then FileNum_Close(ipdsFileNumber)
        ipdsFieldLength = -1
        ipdsFieldType = -1
        IPDSfile_ReadField = False
    End Function
End Module
