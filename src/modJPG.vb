Imports System.IO

Module modJPG

    'JPG file types
    Private Const JPG_StartOfCodeStream As Byte = &H4F
    Private Const JPG_StartOfFrame As Byte = &HC0
    Private Const JPG_StartOfFrameES As Byte = &HC1
    Private Const JPG_StartOfFrameP As Byte = &HC2
    Private Const JPG_StartOfFrameL As Byte = &HC3
    Private Const JPG_DefHuffmanTable As Byte = &HC4
    Private Const JPG_StartOfFrameDS As Byte = &HC5
    Private Const JPG_StartOfFrameDP As Byte = &HC6
    Private Const JPG_StartOfFrameDL As Byte = &HC7
    Private Const JPG_Reserved As Byte = &HC8
    Private Const JPG_StartOfFrameESA As Byte = &HC9
    Private Const JPG_StartOfFramePA As Byte = &HCA
    Private Const JPG_StartOfFrameLA As Byte = &HCB
    Private Const JPG_DefArithmetic As Byte = &HCC
    Private Const JPG_StartOfFrameDSA As Byte = &HCD
    Private Const JPG_StartOfFrameDPA As Byte = &HCE
    Private Const JPG_StartOfFrameDLA As Byte = &HCF
    Private Const JPG_StartOfImage As Byte = &HD8
    Private Const JPG_EndOfImage As Byte = &HD9
    Private Const JPG_StartOfScan As Byte = &HDA
    Private Const JPG_DefQuantTable As Byte = &HDB
    Private Const JPG_DefNumLines As Byte = &HDC
    Private Const JPG_DefRestartInterval As Byte = &HDD
    Private Const JPG_DefHierarchialProg As Byte = &HDE
    Private Const JPG_ExpandRefComps As Byte = &HDF
    Private Const JPG_APP0 As Byte = &HE0
    Private Const JPG_APP1 As Byte = &HE1
    Private Const JPG_APP2 As Byte = &HE2
    Private Const JPG_APP3 As Byte = &HE3
    Private Const JPG_APP4 As Byte = &HE4
    Private Const JPG_APP5 As Byte = &HE5
    Private Const JPG_APP6 As Byte = &HE6
    Private Const JPG_APP7 As Byte = &HE7
    Private Const JPG_APP8 As Byte = &HE8
    Private Const JPG_APP9 As Byte = &HE9
    Private Const JPG_APPA As Byte = &HEA
    Private Const JPG_APPB As Byte = &HEB
    Private Const JPG_APPC As Byte = &HEC
    Private Const JPG_APPD As Byte = &HED
    Private Const JPG_APPE As Byte = &HEE
    Private Const JPG_APPF As Byte = &HEF
    Private Const JPG_Comment As Byte = &HFE
    'JB2 (file type 0,20,36,40,48)
    Public Const JB2_SEGTYPE_SYDIC As Byte = 0   'Symbol Dictionary (file type 0,20,36)
    Public Const JB2_SEGTYPE_INTR As Byte = 4      'Intermediate Text Region [+ extensible text region info segment for PDF) (file type 0,20,40) 
    Public Const JB2_SEGTYPE_IMTR As Byte = 6     'Immediate Text Region [+ extensible text region info segment for PDF) (file type 0,20,40)
    Public Const JB2_SEGTYPE_IMLTR As Byte = 7   'Immediate Lossless Text Region (lossless text bitmap) (file type 0,20,40) 
    Public Const JB2_SEGTYPE_PADIC As Byte = 16      'Pattern Dictionary (file type 0,36,40)
    Public Const JB2_SEGTYPE_INHR As Byte = 20  'Intermediate Halftone Region [+ extensible halftone region info segment for PDF]  (file type 0,20) 
    Public Const JB2_SEGTYPE_IMHR As Byte = 22    'Immediate Halftone Region [+ extensible halftone region info segment for PDF]  (file type 0,20)
    Public Const JB2_SEGTYPE_IMLHR As Byte = 23  'Immediate Lossless Halftone Region (lossless halftone bitmap)  (file type 0,20) 
    Public Const JB2_SEGTYPE_INGR As Byte = 36        'Intermediate Generic Refinement Region [+ extensible generic refinement info segment for PDF) (file type 0,20,36,40) 
    Public Const JB2_SEGTYPE_IMGR As Byte = 38        'Immediate Generic Refinement Region [+ extensible generic refinement info segment for PDF)(file type 0,20,36,40) 
    Public Const JB2_SEGTYPE_IMLGR As Byte = 37      'Immediate Lossless Generic Refinement Region (lossless generic refinement bitmap) (file type 0,20,36,40) 
    Public Const JB2_SEGTYPE_INGRR As Byte = 40      'Intermediate Generic Region Part 2 (file type 0, 20, 36) 
    Public Const JB2_SEGTYPE_IMGRR As Byte = 42      'Immediate Generic Region Part 2 (file type 0, 20, 36) 
    Public Const JB2_SEGTYPE_IMLGRR As Byte = 43   'Immediate Lossless Generic Region Part 2 (file type 0, 20, 36) 
    Public Const JB2_SEGTYPE_PGINF As Byte = 48      'Page Information (file type 0,20,36,40)
    Public Const JB2_SEGTYPE_ENDPG As Byte = 49      'End Of Page (file type 0,20,36,40)
    Public Const JB2_SEGTYPE_ENDST As Byte = 50      'End Of Stripe (file type 0,20,36,40)
    Public Const JB2_SEGTYPE_ENDFL As Byte = 51     'End Of File (file type 0,20,36,40)
    Public Const JB2_SEGTYPE_PROFS As Byte = 52      'Profiles (file type 20)
    Public Const JB2_SEGTYPE_TABLS As Byte = 53      'Tables (file type 20)
    Public Const JB2_SEGTYPE_XTNSN As Byte = 62      'Extension (file type 0,20, 36, 40) 
    'J2K
    ' Marker codes for J2K files
    Private Const J2K_ChunkType_SOC As Byte = &H4F    ' Start of Codestream
    Private Const J2K_ChunkType_SIZ As Byte = &H51
    Private Const J2K_ChunkType_COD As Byte = &H52
    Private Const J2K_ChunkType_COC As Byte = &H53
    Private Const J2K_ChunkType_TLM As Byte = &H55
    Private Const J2K_ChunkType_PLM As Byte = &H57
    Private Const J2K_ChunkType_PLT As Byte = &H58
    Private Const J2K_ChunkType_PPM As Byte = &H60
    Private Const J2K_ChunkType_PPT As Byte = &H61
    Private Const J2K_ChunkType_QCD As Byte = &H5C
    Private Const J2K_ChunkType_QCC As Byte = &H5D
    Private Const J2K_ChunkType_RGN As Byte = &H5E
    Private Const J2K_ChunkType_POD As Byte = &H5F
    Private Const J2K_ChunkType_CME As Byte = &H64
    Private Const J2K_ChunkType_SOT As Byte = &H90    ' Start of Tile-part.
    Private Const J2K_ChunkType_SOP As Byte = &H91    ' Start of packet in Tile-part.
    Private Const J2K_ChunkType_EPH As Byte = &H92    ' End of packet header marker.
    Private Const J2K_ChunkType_SOD As Byte = &H93    ' Start of Data.
    Private Const J2K_ChunkType_EOC As Byte = &HD9    ' End Of Codestream.
    'JP2 (file type 12, 38, 39, 41, 42, 43, 44, 45)
    'JP2 Signature, File-Type
    Private Const JP2_ChunkType_JP2Signature As String = "jP  "                   'Signature box, mandatory as first chunk
    Private Const JP2_ChunkType_FileType As String = "ftyp"                       'File-type box, mandatory as second chunk
    'JP2 Compound Image
    Private Const JP2_ChunkType_CompoundHeader As String = "mhdr"                'Compound Image Header, required once in Page Collection or Page
    Private Const JP2_ChunkType_DataReference As String = "dtbl"                     'Data Reference, required once in JPOD
    Private Const JP2_ChunkType_PageCollection As String = "pcol"            'Page Collection, required once in Compound Image
    Private Const JP2_ChunkType_Label As String = "lbl "                                         'Label, optional once per Page Collection or Page
    Private Const JP2_ChunkType_PageLabel As String = "pagl"                          'Page Label, mandatory once per Page Collection
    Private Const JP2_ChunkType_PageTable As String = "pagt"                  'Page Table, mandatory once per Page Collection
    Private Const JP2_ChunkType_Page As String = "page"                                    'Page, required one or more times per Page Collection
    Private Const JP2_ChunkType_PageHeader As String = "phdr"                             'Page Header, required once per Page, optional in Page Collection
    Private Const JP2_ChunkType_Resolution As String = "res "                             'Resolution
    Private Const JP2_ChunkType_BaseColor As String = "bcol"                             'Baseline color
    Private Const JP2_ChunkType_LayoutObj As String = "lobj"                            'Layout Object, required once per Page, optional in Page Collection
    Private Const JP2_ChunkType_LayoutObjHeader As String = "lhdr"                      'Layout Object Header, required once per Layout Object Chunk
    Private Const JP2_ChunkType_Object As String = "objc"                               'Object, at least one in each Page Table or Layout Object chunk, optional in Page Collection
    Private Const JP2_ChunkType_ObjectHeader As String = "ohdr"                        'Object Header, required once per Object
    'JP2
    Private Const JP2_ChunkType_JP2Header As String = "jp2h"                      'JPEG2000 Header
    Private Const JP2_ChunkType_CodeStream As String = "jp2c"                   'JPEG2000 Codestream
    Private Const JP2_ChunkType_ImageHeader As String = "ihdr"                  'Image Header
    Private Const JP2_ChunkType_BitsPerComponent As String = "bpcc"        'Bits Per Component
    Private Const JP2_ChunkType_ColorSpec As String = "colr"                       'Color Specification
    Private Const JP2_ChunkType_PaletteBox As String = "pbox"                     'Palette Box
    Private Const JP2_ChunkType_CaptureResolution As String = "resc"          'Capture Resolution Box
    Private Const JP2_ChunkType_DefaultResolution As String = "resd"         'Default Resolution Box
    'JP2 File-Container
    Private Const JP2_ChunkType_FragmentTable As String = "ftbl"
    Private Const JP2_ChunkType_FragmentList As String = "flst"
    Private Const JP2_ChunkType_Fragment As String = "frag"
    Private Const JP2_ChunkType_CrossReference As String = "cref"
    Private Const JP2_ChunkType_MediaData As String = "mdat"
    Private Const JP2_ChunkType_Free As String = "free"
    Private Const JP2_ChunkType_StreamIdentifier As String = "stid"

    Private Sub JPG_GetStartOfFrameInfo(ByRef jpgChunkBytes() As Byte, ByRef jpgWidth As Integer, ByRef jpgHeight As Integer, ByRef jpgBitsPerSample As Integer, ByRef jpgSamplesPerPixel As Integer)
        If jpgChunkBytes.Length < 10 Then Exit Sub
        jpgBitsPerSample = jpgChunkBytes(4)
        jpgHeight = JPG_4BytesToLONG(0, 0, jpgChunkBytes(5), jpgChunkBytes(6))
        jpgWidth = JPG_4BytesToLONG(0, 0, jpgChunkBytes(7), jpgChunkBytes(8))
        jpgSamplesPerPixel = jpgChunkBytes(9)
    End Sub

    Private Sub JPG_GetAPP2Info(ByRef jpgChunkBytes() As Byte, ByRef iccProfilePresent As Boolean, ByRef iccChunkNum As Integer, ByRef iccTotalChunks As Integer)
        Dim i As Integer
        Dim MaxPos As Integer
        Dim tmpMarker As String

        iccProfilePresent = False
        If jpgChunkBytes.Length < 18 Then Exit Sub

        'Search for 'ICC_PROFILE' marker to indicate embedded ICCprofile
        tmpMarker = ""
        MaxPos = 14
        If (jpgChunkBytes.Length - 4) < 11 Then MaxPos = jpgChunkBytes.Length - 1
        For i = 4 To MaxPos
            tmpMarker = tmpMarker & Chr(jpgChunkBytes(i))
        Next
        If tmpMarker = "ICC_PROFILE" Then
            iccProfilePresent = True

            'Offset to current maker segment and chunk sequence number
            iccChunkNum = jpgChunkBytes(16)
            iccTotalChunks = jpgChunkBytes(17)
        End If
    End Sub

    Private Sub JPG_GetAPP2Info_ICCdata(ByRef jpgChunkBytes() As Byte, ByRef iccProfilePresent As Boolean, ByRef iccChunkNum As Integer, ByRef iccTotalChunks As Integer, ByRef iccBytes() As Byte, ByRef iccByteCount As Integer)
        Dim i As Integer
        Dim MaxPos As Integer
        Dim tmpMarker As String

        iccProfilePresent = False
        If jpgChunkBytes.Length < 18 Then Exit Sub

        'Search for 'ICC_PROFILE' marker to indicate embedded ICCprofile
        tmpMarker = ""
        MaxPos = 14
        If (jpgChunkBytes.Length - 4) < 11 Then MaxPos = jpgChunkBytes.Length - 1
        For i = 4 To MaxPos
            tmpMarker = tmpMarker & Chr(jpgChunkBytes(i))
        Next
        If tmpMarker = "ICC_PROFILE" Then
            iccProfilePresent = True

            'Offset to current maker segment and chunk sequence number
            iccChunkNum = jpgChunkBytes(16)
            iccTotalChunks = jpgChunkBytes(17)

            'Copy the bytes for the ICCprofile chunk into the return array
            iccByteCount = jpgChunkBytes.Length - 18
            ReDim iccBytes(iccByteCount - 1)
            Array.Copy(jpgChunkBytes, 18, iccBytes, 0, iccByteCount)
        End If
    End Sub

    Private Sub JPG_GetAPP0Info(ByRef jpgChunkBytes() As Byte, ByRef jpgDPIx As Integer, ByRef jpgDPIy As Integer)
        Dim jfifIDtest As String
        Dim dpiMeasurement As Integer, jpgDPIxRaw As Integer, jpgDPIyRaw As Integer

        If jpgChunkBytes.Length < 16 Then
            jpgDPIx = 0
            jpgDPIy = 0
            Exit Sub
        End If

        'Make sure we have valid JFIF identifier string
        jfifIDtest = Chr(jpgChunkBytes(4)) & Chr(jpgChunkBytes(5)) & Chr(jpgChunkBytes(6)) & Chr(jpgChunkBytes(7)) & Chr(jpgChunkBytes(8))
        If jfifIDtest <> "JFIF" & vbNullChar Then
            jpgDPIx = 0
            jpgDPIy = 0
            Exit Sub
        End If

        dpiMeasurement = jpgChunkBytes(11)
        jpgDPIxRaw = JPG_4BytesToLONG(0, 0, jpgChunkBytes(12), jpgChunkBytes(13))
        jpgDPIyRaw = JPG_4BytesToLONG(0, 0, jpgChunkBytes(14), jpgChunkBytes(15))

        If dpiMeasurement = 2 Then
            jpgDPIx = CInt(jpgDPIxRaw * 2.53999998)
            jpgDPIy = CInt(jpgDPIyRaw * 2.53999998)
        Else
            jpgDPIx = jpgDPIxRaw
            jpgDPIy = jpgDPIyRaw
        End If
    End Sub

    Private Sub JPG_GetAPP14Info(ByRef jpgChunkBytes() As Byte, ByRef jpgClrTransformCode As Byte)
        Dim AdobeIDTest As String

        If jpgChunkBytes.Length < 12 Then Exit Sub

        'Make sure we have valid APP14 identifier string
        AdobeIDTest = Chr(jpgChunkBytes(4)) & Chr(jpgChunkBytes(5)) & Chr(jpgChunkBytes(6)) & Chr(jpgChunkBytes(7)) & Chr(jpgChunkBytes(8)) & Chr(jpgChunkBytes(9))
        If AdobeIDTest <> "Adobe" & vbNullChar Then Exit Sub

        'Get color transform code
        jpgClrTransformCode = jpgChunkBytes(11)
    End Sub

    Private Sub JPG_GetAPP1Info(ByRef jpgChunkBytes() As Byte, ByRef jpgOrientationFlag As Integer)
        Dim exifTestIDString As String
        Dim tmpStream As MemoryStream
        Dim pageOffsets() As Long
        Dim retOffsetsArrayUsed As Integer

        If jpgChunkBytes.Length < 10 Then Exit Sub

        'Make sure we have Exif identifier string
        exifTestIDString = Chr(jpgChunkBytes(4)) & Chr(jpgChunkBytes(5)) & Chr(jpgChunkBytes(6)) & Chr(jpgChunkBytes(7)) & Chr(jpgChunkBytes(8))
        If exifTestIDString <> "Exif" & vbNullChar Then Exit Sub

        'Exif data uses same structure as a TIF file, so use TIF library to parse data
        'Initialize stream to the point where the Exif data structure begins (after the 2-byte marker, the 2-byte length and the 6-byte identifier)
        tmpStream = New MemoryStream(jpgChunkBytes, 10, jpgChunkBytes.Length - 10)
        tmpStream.Position = 0

        ReDim pageOffsets(0)
        retOffsetsArrayUsed = 0
        TIFstream_GetImageOffsetArray(tmpStream, pageOffsets, tmpStream.Length, retOffsetsArrayUsed, 0, 1)

        If retOffsetsArrayUsed > 0 Then
            Dim retImageWidth As Integer = 0, retImageHeight As Integer = 0, retBitsPerSample As Integer = 0
            Dim retCompressionMethod As Integer = 0, retSamplesPerPixel As Integer = 0
            Dim retImageDescription As String = ""
            TIFstream_GetImageInfo(tmpStream, pageOffsets(0), retImageWidth, retImageHeight, retBitsPerSample, retCompressionMethod, retSamplesPerPixel, retImageDescription, jpgOrientationFlag)

            jpgOrientationFlag = jpgOrientationFlag
        End If
    End Sub

    Public Function JPGstream_GetImageInfo(ByVal jpgStream As Stream, ByRef jpgWidth As Integer, ByRef jpgHeight As Integer, ByRef jpgDPIx As Integer, ByRef jpgDPIy As Integer, ByRef jpgBitsPerPixel As Integer, ByRef jpgBitsPerComponent As Integer, ByRef jpgContainsICCprofile As Boolean, ByRef jpgIsProgressive As Boolean, Optional ByVal jpgOffset As Long = 0) As Boolean
        Dim ChunkType As Byte, ChunkLength As Integer, ChunkBytes() As Byte, RetByte As Byte
        Dim BitsPerSample As Integer, SamplesPerPixel As Integer
        Dim tmpOffset As Long
        Dim JPGiccProfilePresent As Boolean

        'Get JPG image info
        jpgWidth = 0
        jpgHeight = 0
        jpgDPIx = 0
        jpgDPIy = 0
        jpgContainsICCprofile = False
        jpgIsProgressive = False

        tmpOffset = jpgOffset
        If tmpOffset < 0 Then tmpOffset = 0

        On Error GoTo ErrorGettingImageInfo

        'Make sure this is a JPG file
        Dim fileIDtestInt As Integer
        Dim fileIDexpectedInt As Integer = &HFFD8
        Dim fileIDtestBytes(1) As Byte
        jpgStream.Position = tmpOffset
        jpgStream.Read(fileIDtestBytes, 0, fileIDtestBytes.Length)
        fileIDtestInt = JPG_4BytesToLONG(0, 0, fileIDtestBytes(0), fileIDtestBytes(1))
        If fileIDtestInt <> fileIDexpectedInt Then GoTo ErrorGettingImageInfo

        'Read JPG Chunks. Exit loop when we hit the end of the image
        RetByte = 0
        Do
            If tmpOffset >= jpgStream.Length Then GoTo ErrorGettingImageInfo
            JPGstream_ReadChunk(jpgStream, tmpOffset, ChunkLength, ChunkType)

            'Get JPGs DPI (if present)
            If ChunkType = JPG_APP0 Then
                If jpgDPIx = 0 And jpgDPIy = 0 Then
                    ReDim ChunkBytes(ChunkLength - 1)
                    jpgStream.Position = tmpOffset
                    jpgStream.Read(ChunkBytes, 0, ChunkBytes.Length)
                    JPG_GetAPP0Info(ChunkBytes, jpgDPIx, jpgDPIy)
                End If
            End If

            'See if ICCprofile chunk is using APP2
            If ChunkType = JPG_APP2 Then
                ReDim ChunkBytes(ChunkLength - 1)
                jpgStream.Position = tmpOffset
                jpgStream.Read(ChunkBytes, 0, ChunkBytes.Length)
                Dim JPGiccChunkNum As Integer = 0, JPGiccTotalChunks As Integer = 0
                JPG_GetAPP2Info(ChunkBytes, JPGiccProfilePresent, JPGiccChunkNum, JPGiccTotalChunks)
                If JPGiccProfilePresent Then jpgContainsICCprofile = True
            End If

            'Get JPG APP14 Information (this is where we look for Adobe tags, which include info on Photoshop color transform codes)
            If ChunkType = JPG_APPE Then
                ReDim ChunkBytes(ChunkLength - 1)
                jpgStream.Position = tmpOffset
                jpgStream.Read(ChunkBytes, 0, ChunkBytes.Length)
                JPG_GetAPP14Info(ChunkBytes, RetByte)
            End If

            'Record whether or not this is a progressive image
            If ChunkType = JPG_StartOfFrameP OrElse
                ChunkType = JPG_StartOfFrameDP OrElse
                ChunkType = JPG_StartOfFramePA OrElse
                ChunkType = JPG_StartOfFrameDPA Then

                jpgIsProgressive = True
            End If

            'Get JPG's Bits-Per-Sample,Samples-Per-Pixel and Dimensions
            If ChunkType = JPG_StartOfFrame Or ChunkType = JPG_StartOfFrameES Or ChunkType = JPG_StartOfFrameP Or ChunkType = JPG_StartOfFrameL _
                Or ChunkType = JPG_StartOfFrameDS Or ChunkType = JPG_StartOfFrameDP Or ChunkType = JPG_StartOfFrameDL Or ChunkType = JPG_StartOfFrameESA _
                Or ChunkType = JPG_StartOfFramePA Or ChunkType = JPG_StartOfFrameLA Or ChunkType = JPG_StartOfFrameDSA Or ChunkType = JPG_StartOfFrameDPA _
                Or ChunkType = JPG_StartOfFrameDLA Then

                ReDim ChunkBytes(ChunkLength - 1)
                jpgStream.Position = tmpOffset
                jpgStream.Read(ChunkBytes, 0, ChunkBytes.Length)
                JPG_GetStartOfFrameInfo(ChunkBytes, jpgWidth, jpgHeight, BitsPerSample, SamplesPerPixel)
                jpgBitsPerPixel = BitsPerSample * SamplesPerPixel
                jpgBitsPerComponent = BitsPerSample
            End If

            tmpOffset += ChunkLength
        Loop Until ChunkType = JPG_EndOfImage Or ChunkType = JPG_StartOfScan

        Return True


ErrorGettingImageInfo:
        jpgWidth = 0
        jpgHeight = 0
        jpgDPIx = 0
        jpgDPIy = 0
        jpgBitsPerPixel = 0
        jpgBitsPerComponent = 0
        Return False
    End Function

    Public Sub JPG_ConvertOrientationFlagToDegrees(ByVal exifOrientationFlag As Integer, ByRef retRotationDegsCW As Double, ByRef retHFlip As Boolean)
        retRotationDegsCW = 0.0
        retHFlip = False

        Select Case exifOrientationFlag
            Case 1         'top left
                retRotationDegsCW = 0.0
                retHFlip = False
            Case 2                       'top right
                retRotationDegsCW = 0.0
                retHFlip = True
            Case 3              'bottom right
                retRotationDegsCW = 180.0
                retHFlip = False
            Case 4              'bottom left
                retRotationDegsCW = 180.0
                retHFlip = True
            Case 5            'left top
                retRotationDegsCW = 90.0
                retHFlip = True
            Case 6           'right top
                retRotationDegsCW = 90.0
                retHFlip = False
            Case 7          'right bottom
                retRotationDegsCW = 270.0
                retHFlip = True
            Case 8           'left bottom
                retRotationDegsCW = 270.0
                retHFlip = False
        End Select
    End Sub

    Public Function JPGread_GetImageInfo(ByVal jpgFileName As String, ByRef jpgWidth As Integer, ByRef jpgHeight As Integer, ByRef jpgDPIx As Integer, ByRef jpgDPIy As Integer, ByRef jpgBitsPerPixel As Integer, ByRef jpgBitsPerComponent As Integer, ByRef jpegOrientationFlag As Integer, ByRef jpgContainsICCprofile As Boolean, ByRef jpgIsProgressive As Boolean, Optional ByVal jpgOffset As Long = 1, Optional ByVal jpgOpenFileNum As Long = -1) As Boolean
        Dim jpgFileNumber As Long
        Dim ChunkType As Byte, ChunkLength As Integer, ChunkBytes() As Byte
        Dim BitsPerSample As Integer, SamplesPerPixel As Integer
        Dim tmpOffset As Long
        Dim JPGiccProfilePresent As Boolean

        'Get JPG image info
        jpgWidth = 0
        jpgHeight = 0
        jpgDPIx = 0
        jpgDPIy = 0
        jpgContainsICCprofile = False
        jpgIsProgressive = False

        tmpOffset = jpgOffset
        If tmpOffset < 1 Then tmpOffset = 1

        If jpgOpenFileNum < 1 Then
            On Error GoTo ErrorGettingImageInfo
            FileNum_OpenBINARY_ReadOnly(jpgFileName, jpgFileNumber, 100000)
            On Error GoTo 0
        Else
            jpgFileNumber = jpgOpenFileNum
        End If
        On Error GoTo ErrorGettingImageInfo

        'Make sure this is a JPG file
        Dim fileIDtestInt As Integer
        Dim fileIDexpectedInt As Integer = &HFFD8
        Dim fileIDtestBytes(1) As Byte
        FileNum_Binary_GetBytes(jpgFileNumber, tmpOffset, -1, fileIDtestBytes)
        fileIDtestInt = JPG_4BytesToLONG(0, 0, fileIDtestBytes(0), fileIDtestBytes(1))
        If fileIDtestInt <> fileIDexpectedInt Then GoTo ErrorGettingImageInfo

        'Read JPG Chunks. Exit loop when we hit the end of the image
        Do
            JPGfile_ReadChunk(jpgFileName, tmpOffset, ChunkLength, ChunkType, jpgFileNumber)

            'Get JPGs DPI (if present)
            If ChunkType = JPG_APP0 Then
                If jpgDPIx = 0 And jpgDPIy = 0 Then
                    ReDim ChunkBytes(ChunkLength - 1)
                    FileNum_Binary_GetBytes(jpgFileNumber, tmpOffset, -1, ChunkBytes)
                    JPG_GetAPP0Info(ChunkBytes, jpgDPIx, jpgDPIy)
                End If
            End If

            'Get JPGs Exif Orientation Flag (if present)
            If ChunkType = JPG_APP1 Then
                ReDim ChunkBytes(ChunkLength - 1)
                FileNum_Binary_GetBytes(jpgFileNumber, tmpOffset, -1, ChunkBytes)
                JPG_GetAPP1Info(ChunkBytes, jpegOrientationFlag)
            End If

            'See if ICCprofile chunk is using APP2
            If ChunkType = JPG_APP2 Then
                ReDim ChunkBytes(ChunkLength - 1)
                FileNum_Binary_GetBytes(jpgFileNumber, tmpOffset, -1, ChunkBytes)
                Dim JPGiccChunkNum As Integer = 0, JPGiccTotalChunks As Integer = 0
                JPG_GetAPP2Info(ChunkBytes, JPGiccProfilePresent, JPGiccChunkNum, JPGiccTotalChunks)
                If JPGiccProfilePresent Then jpgContainsICCprofile = True
            End If

            'Record whether or not this is a progressive image
            If ChunkType = JPG_StartOfFrameP OrElse
                ChunkType = JPG_StartOfFrameDP OrElse
                ChunkType = JPG_StartOfFramePA OrElse
                ChunkType = JPG_StartOfFrameDPA Then

                jpgIsProgressive = True
            End If

            'Get JPG's Bits-Per-Sample,Samples-Per-Pixel and Dimensions
            If ChunkType = JPG_StartOfFrame Or ChunkType = JPG_StartOfFrameES Or ChunkType = JPG_StartOfFrameP Or ChunkType = JPG_StartOfFrameL _
                Or ChunkType = JPG_StartOfFrameDS Or ChunkType = JPG_StartOfFrameDP Or ChunkType = JPG_StartOfFrameDL Or ChunkType = JPG_StartOfFrameESA _
                Or ChunkType = JPG_StartOfFramePA Or ChunkType = JPG_StartOfFrameLA Or ChunkType = JPG_StartOfFrameDSA Or ChunkType = JPG_StartOfFrameDPA _
                Or ChunkType = JPG_StartOfFrameDLA Then

                ReDim ChunkBytes(ChunkLength - 1)
                FileNum_Binary_GetBytes(jpgFileNumber, tmpOffset, -1, ChunkBytes)
                JPG_GetStartOfFrameInfo(ChunkBytes, jpgWidth, jpgHeight, BitsPerSample, SamplesPerPixel)
                jpgBitsPerPixel = BitsPerSample * SamplesPerPixel
                jpgBitsPerComponent = BitsPerSample
            End If

            tmpOffset += ChunkLength
        Loop Until ChunkType = JPG_EndOfImage Or ChunkType = JPG_StartOfScan

        If jpgOpenFileNum < 1 Then
            FileNum_Close(jpgFileNumber)
        End If
        Return True


ErrorGettingImageInfo:
        If jpgOpenFileNum < 1 Then
            FileNum_Close(jpgFileNumber)
        End If
        jpgWidth = 0
        jpgHeight = 0
        jpgDPIx = 0
        jpgDPIy = 0
        jpgBitsPerPixel = 0
        jpgBitsPerComponent = 0
        Return False
    End Function

    Private Function JPGfile_ReadChunk(ByVal jpgFileName As String, ByVal jpgChunkOffset As Long, ByRef jpgChunkLength As Integer, ByRef jpgChunkType As Byte, Optional ByVal openFileNumber As Long = -1) As Boolean
        Dim jpgFileNumber As Long
        If openFileNumber = -1 Then
            On Error GoTo ErrorReadingFileChunk
            FileNum_OpenBINARY_ReadOnly(jpgFileName, jpgFileNumber, 100000)
            On Error GoTo 0
        Else
            jpgFileNumber = openFileNumber
        End If
        Dim tmpBytes(3) As Byte
        FileNum_Binary_GetBytes(jpgFileNumber, jpgChunkOffset, -1, tmpBytes)
        jpgChunkType = tmpBytes(1)
        If jpgChunkType = JPG_StartOfImage Then
            jpgChunkLength = 2
        Else
            jpgChunkLength = JPG_4BytesToLONG(0, 0, tmpBytes(2), tmpBytes(3)) + 2
        End If

        If openFileNumber < 1 Then
            FileNum_Close(jpgFileNumber)
        End If
        Return True
ErrorReadingFileChunk:
        If openFileNumber < 1 Then
            FileNum_Close(jpgFileNumber)
        End If
        JPGfile_ReadChunk = False
        jpgChunkType = 0
        jpgChunkLength = -1
    End Function

    Private Function JPGstream_ReadChunk(ByVal jpgStream As Stream, ByVal jpgChunkOffset As Long, ByRef jpgChunkLength As Integer, ByRef jpgChunkType As Byte) As Boolean
        Dim tmpBytes(3) As Byte

        jpgStream.Position = jpgChunkOffset
        jpgStream.Read(tmpBytes, 0, tmpBytes.Length)
        jpgChunkType = tmpBytes(1)

        If jpgChunkType = JPG_StartOfImage Then
            jpgChunkLength = 2
        Else
            jpgChunkLength = JPG_4BytesToLONG(0, 0, tmpBytes(2), tmpBytes(3)) + 2
        End If

        Return True
    End Function

    Public Function JPGread_GetICCprofileInfo(ByVal jpgFileName As String, ByRef iccByteArray() As Byte, ByRef iccByteCount As Integer, Optional ByVal jpgOffset As Long = 1) As Boolean
        Dim jpgFileNumber As Long
        Dim ChunkType As Byte, ChunkLength As Integer, ChunkBytes() As Byte
        Dim tmpOffset As Long
        Dim JPGiccProfilePresent As Boolean
        Dim JPGiccChunkNum As Integer, JPGiccTotalChunks As Integer
        Dim iccBytesFromChunk() As Byte, iccNumBytesFromChunk As Integer

        tmpOffset = jpgOffset
        If tmpOffset < 1 Then tmpOffset = 1

        'Get ICC Profile from JPG file
        On Error GoTo ErrorGettingICCprofileInfo
        FileNum_OpenBINARY_ReadOnly(jpgFileName, jpgFileNumber, 100000)
        On Error GoTo 0
        On Error GoTo ErrorGettingICCprofileInfo
        ReDim iccBytesFromChunk(0)

        'Make sure this is a JPG file
        Dim fileIDtestInt As Integer
        Dim fileIDexpectedInt As Integer = &HFFD8
        Dim fileIDtestBytes(1) As Byte
        FileNum_Binary_GetBytes(jpgFileNumber, tmpOffset, -1, fileIDtestBytes)
        fileIDtestInt = JPG_4BytesToLONG(0, 0, fileIDtestBytes(0), fileIDtestBytes(1))
        If fileIDtestInt <> fileIDexpectedInt Then GoTo ErrorGettingICCprofileInfo

        'Read JPG Chunks. Exit loop when we hit the end of the image
        Do
            JPGfile_ReadChunk(jpgFileName, tmpOffset, ChunkLength, ChunkType, jpgFileNumber)
            'Look for ICCprofile chunk using APP2
            If ChunkType = JPG_APP2 Then
                ReDim ChunkBytes(ChunkLength - 1)
                FileNum_Binary_GetBytes(jpgFileNumber, tmpOffset, -1, ChunkBytes)
                JPG_GetAPP2Info_ICCdata(ChunkBytes, JPGiccProfilePresent, JPGiccChunkNum, JPGiccTotalChunks, iccBytesFromChunk, iccNumBytesFromChunk)
                If JPGiccProfilePresent Then
                    ReDim Preserve iccByteArray(iccByteCount + iccNumBytesFromChunk - 1)
                    Array.Copy(iccBytesFromChunk, 0, iccByteArray, iccByteCount, iccNumBytesFromChunk)
                    iccByteCount += iccNumBytesFromChunk
                End If
            End If
            tmpOffset += ChunkLength
        Loop Until ChunkType = JPG_EndOfImage Or ChunkType = JPG_StartOfScan

        FileNum_Close(jpgFileNumber)
        Return True
ErrorGettingICCprofileInfo:
        FileNum_Close(jpgFileNumber)
    End Function

    Private Function JPG_4BytesToLONG(ByVal ByteHigh As Byte, ByVal ByteMidH As Byte, ByVal ByteMidL As Byte, ByVal ByteLow As Byte) As Integer
        Dim B1 As Integer, B2 As Integer
        Dim B3 As Integer, B4 As Integer
        Dim tmpSum As Integer

        'Convert from 4 bytes into an Integer value (the check of the high bit is needed to deal with the sign issue on bit 32 of the variable)
        B1 = CInt(ByteHigh)
        B2 = CInt(ByteMidH)
        B3 = CInt(ByteMidL)
        B4 = CInt(ByteLow)

        If B1 > 127 Then
            'adding &H80000000 in VB.NET causes an overflow, so we clear the high bit and subtract &H80000000 instead
            B1 = B1 Xor &H80
            tmpSum = ((B1 * 16777216) + (B2 * 65536) + (B3 * 256) + B4)
            tmpSum = CInt(tmpSum - &H80000000&)
        Else
            tmpSum = ((B1 * 16777216) + (B2 * 65536) + (B3 * 256) + B4)
        End If

        JPG_4BytesToLONG = tmpSum
    End Function

    '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    'BELOW THIS POINT HERE ARE METHODS SPECIFIC TO J2K FILE READING (JPEG-2000, IEC 15444-1)
    '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    Public Function J2Kread_GetImageInfo(ByVal j2kFileName As String, ByRef j2kWidth As Integer, ByRef j2kHeight As Integer, ByRef j2kDPIx As Integer, ByRef j2kDPIy As Integer, ByRef j2kBitsPerPixel As Integer, ByRef j2kBitsPerComponent As Integer, Optional ByVal j2kOffset As Long = 1) As Boolean
        Dim j2kFileNumber As Long
        Dim ChunkType As Byte, ChunkLength As Integer, ChunkBytes() As Byte
        Dim j2kNumComponents As Integer
        Dim tmpOffset As Long

        'Note: (in J2K file-type, resolution is not stored with the file, always set to 0 for this file-type)
        j2kDPIx = 0
        j2kDPIy = 0

        tmpOffset = j2kOffset
        If tmpOffset < 1 Then tmpOffset = 1

        On Error GoTo ErrorGettingImageInfo
        FileNum_OpenBINARY(j2kFileName, j2kFileNumber)
        On Error GoTo 0
        On Error GoTo ErrorGettingImageInfo

        'Make sure this is a J2K file
        Dim fileIDtestInt As Integer
        Dim fileIDexpectedInt As Integer = &HFF4F
        Dim fileIDtestBytes(1) As Byte
        FileNum_Binary_GetBytes(j2kFileNumber, tmpOffset, -1, fileIDtestBytes)
        fileIDtestInt = J2K_4BytesToLONG(0, 0, fileIDtestBytes(0), fileIDtestBytes(1))
        If fileIDtestInt <> fileIDexpectedInt Then GoTo ErrorGettingImageInfo

        'Read J2K Chunks. Exit loop when we hit the end of the codestream or the start of data
        Do
            J2Kfile_ReadChunk(j2kFileName, tmpOffset, ChunkLength, ChunkType, j2kFileNumber)

            'Get Image Height and Width from SIZ
            If ChunkType = J2K_ChunkType_SIZ Then
                ReDim ChunkBytes(ChunkLength - 1)
                FileNum_Binary_GetBytes(j2kFileNumber, tmpOffset, -1, ChunkBytes)
                J2K_GetSIZinfo(ChunkBytes, j2kWidth, j2kHeight, j2kNumComponents, j2kBitsPerComponent, j2kBitsPerPixel)
            End If

            tmpOffset += ChunkLength
        Loop Until ChunkType = J2K_ChunkType_EOC Or ChunkType = J2K_ChunkType_SOD

        FileNum_Close(j2kFileNumber)
        Return True
ErrorGettingImageInfo:
        FileNum_Close(j2kFileNumber)
        j2kWidth = 0
        j2kHeight = 0
        j2kDPIx = 0
        j2kDPIy = 0
        j2kBitsPerPixel = 0
        j2kBitsPerComponent = 0
        Return False
    End Function

    Private Function J2K_4BytesToLONG(ByVal ByteHigh As Byte, ByVal ByteMidH As Byte, ByVal ByteMidL As Byte, ByVal ByteLow As Byte) As Integer
        Dim B1 As Integer, B2 As Integer
        Dim B3 As Integer, B4 As Integer
        Dim tmpSum As Integer

        'Convert from 4 bytes into an Integer value (the check of the high bit is needed to deal with the sign issue on bit 32 of the variable)
        B1 = CInt(ByteHigh)
        B2 = CInt(ByteMidH)
        B3 = CInt(ByteMidL)
        B4 = CInt(ByteLow)

        If B1 > 127 Then
            'adding &H80000000 in VB.NET causes an overflow, so we clear the high bit and subtract &H80000000 instead
            B1 = B1 Xor &H80
            tmpSum = ((B1 * 16777216) + (B2 * 65536) + (B3 * 256) + B4)
            tmpSum = CInt(tmpSum - &H80000000&)
        Else
            tmpSum = ((B1 * 16777216) + (B2 * 65536) + (B3 * 256) + B4)
        End If

        J2K_4BytesToLONG = tmpSum
    End Function

    Private Function J2Kfile_ReadChunk(ByVal j2kFileName As String, ByVal j2kChunkOffset As Long, ByRef j2kChunkLength As Integer, ByRef j2kChunkType As Byte, Optional ByVal openFileNumber As Long = -1) As Boolean
        Dim j2kFileNumber As Long
        Dim tmpBytes(3) As Byte
        If openFileNumber = -1 Then
            On Error GoTo ErrorReadingFileChunk
            FileNum_OpenBINARY(j2kFileName, j2kFileNumber)
            On Error GoTo 0
        Else
            j2kFileNumber = openFileNumber
        End If
        FileNum_Binary_GetBytes(j2kFileNumber, j2kChunkOffset, -1, tmpBytes)
        j2kChunkType = tmpBytes(1)
        If j2kChunkType = J2K_ChunkType_SOC Then
            j2kChunkLength = 2
        Else
            j2kChunkLength = J2K_4BytesToLONG(0, 0, tmpBytes(2), tmpBytes(3)) + 2
        End If

        If openFileNumber = -1 Then
            FileNum_Close(j2kFileNumber)
        End If
        Return True
ErrorReadingFileChunk:
        If openFileNumber = -1 Then
            FileNum_Close(j2kFileNumber)
        End If
        J2Kfile_ReadChunk = False
        j2kChunkType = 0
        j2kChunkLength = -1
    End Function

    Private Sub J2K_GetSIZinfo(ByRef j2kChunkBytes() As Byte, ByRef j2kWidth As Integer, ByRef j2kHeight As Integer, ByRef j2kNumComponents As Integer, ByRef j2kBitsPerComponent As Integer, ByRef j2kBitsPerPixel As Integer)
        Dim i As Integer


        ' SIZ Marker Segment syntax and field definitions:
        '                  SIZ       2 bytes (marker code)
        '                  Lsiz      2 bytes (unsigned integer) [Length of marker segment in bytes]
        '                  Rsiz      2 bytes (unsigned integer) [Capabilities]
        '                  Xsiz      4 bytes (unsigned integer) [Width of the reference grid]
        '                  Ysiz      4 bytes (unsigned integer) [Height of the reference grid]
        '                  XOsiz     4 bytes (unsigned integer) [Horizontal offset from origin of reference grid to left side of image area]
        '                  YOsiz     4 bytes (unsigned integer) [Vertical offset from origin of reference grid to top side of image area]
        '                  XTsiz     4 bytes (unsigned integer) [Width of one reference tile with respect to reference grid]
        '                  YTsiz     4 bytes (unsigned integer) [Height of one reference tile with respect to reference grid]
        '                  XTOsiz    4 bytes (unsigned integer) [Horizontal offset from origin of reference grid to left side of first tile]
        '                  YTOsiz    4 bytes (unsigned integer) [Vertical offset from origin of reference grid to top side of first tile]
        '                  Csiz      2 bytes (unsigned integer) [Number of components in the image]
        'Zero or more set of bytes defining image component info follow Csiz (count is Csiz):
        '                  Ssiz      1 byte (unsigned integer) [Precision (bits) in the xth component and signedness]
        '                  XRsiz     1 byte (unsigned integer) [Horizontal separation of a sample of xth components with respect to the reference grid]
        '                  YRsiz     1 byte (unsigned integer) [Vertical separation of a sample of xth components with respect to the reference grid]

        If j2kChunkBytes.Length < 40 Then Exit Sub

        j2kWidth = J2K_4BytesToLONG(j2kChunkBytes(6), j2kChunkBytes(7), j2kChunkBytes(8), j2kChunkBytes(9))
        j2kHeight = J2K_4BytesToLONG(j2kChunkBytes(10), j2kChunkBytes(11), j2kChunkBytes(12), j2kChunkBytes(13))
        j2kNumComponents = J2K_4BytesToLONG(0, 0, j2kChunkBytes(38), j2kChunkBytes(39))

        j2kBitsPerPixel = 0
        j2kBitsPerComponent = 0
        For i = 0 To Math.Min(j2kNumComponents, (j2kChunkBytes.Length - 40) \ 3) - 1
            j2kBitsPerPixel = j2kBitsPerPixel + ((j2kChunkBytes(40 + (i * 3)) And &H7F) + 1)
            j2kBitsPerComponent = (j2kChunkBytes(40 + (i * 3)) And &H7F) + 1
        Next i
        If j2kNumComponents = 1 Then j2kBitsPerComponent = j2kBitsPerPixel
    End Sub

    ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    'BELOW THIS POINT HERE ARE METHODS SPECIFIC TO JB2 FILE (JBIG2 or PDF JBIG2)
    ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    Public Sub JB2_BuildFileHeader(ByRef retBytes() As Byte)
        ReDim retBytes(31)

        'Build PDF JBIG2Decode header (all applications will have to add the embedded format header) 
        retBytes(0) = &H97   '\x97
        retBytes(1) = &H4A  'J
        retBytes(2) = &H42   'B
        retBytes(3) = &H32   '2
        retBytes(4) = &HD    '\r
        retBytes(5) = &HA     '\n
        retBytes(6) = &H1A     '\x1a
        retBytes(7) = &HA     '\n

        'Embedded file header
        'File header flags field (all segment headers are present, file containing single page w/ image attributes unknown, embedded stream format (NOT JBIG2)
        retBytes(8) = &H1S
        'Number of pages (0 means unknown)
        retBytes(9) = &H0
        retBytes(10) = &H0
        retBytes(11) = &H0
        retBytes(12) = &H1
    End Sub

    Public Function JB2stream_ReadSegments_GetFirstAndLast(ByVal jb2Stream As Stream, ByRef firstSegNum As Integer, ByRef lastSegNum As Integer, Optional ByVal jb2Offset As Long = 0) As Boolean
        Dim tmpSegLength As Integer, tmpSegType As Byte, tmpSegNum As Integer
        Dim tmpOffset As Long

        firstSegNum = -1
        lastSegNum = -1

        'Read segment headers until we reach the 'end of file' segment
        tmpOffset = jb2Offset + 1 'jb2Offset is zero-based, the segment reader's offsets are one-based
        Do
            If Not JB2stream_ReadSegment(jb2Stream, tmpOffset, tmpSegLength, tmpSegType, tmpSegNum, 0) Then Return False
            If firstSegNum = -1 Then firstSegNum = tmpSegNum
            lastSegNum = tmpSegNum
            If tmpSegType = JB2_SEGTYPE_ENDFL Then Exit Do
            tmpOffset += tmpSegLength
        Loop

        Return True
    End Function

    Public Function JB2stream_GetImageInfo(ByVal jb2Stream As Stream, ByRef jb2Width As Integer, ByRef jb2Height As Integer, ByRef jb2DPIx As Integer, ByRef jb2DPIy As Integer, Optional ByVal jb2Offset As Long = 0) As Boolean
        Dim tmpSegLength As Integer, tmpSegType As Byte, tmpSegNum As Integer, tmpSegPgAssoc As Integer
        Dim tmpOffset As Long

        jb2DPIx = 0
        jb2DPIy = 0
        tmpOffset = jb2Offset
        If tmpOffset < 1 Then tmpOffset = 0

        'Read file header
        Dim appFileHeader() As Byte = {&H97, &H4A, &H42, &H32, &HD, &HA, &H1A, &HA}
        Dim fileHeaderBytes(7) As Byte
        jb2Stream.Position = jb2Offset
        jb2Stream.Read(fileHeaderBytes, 0, fileHeaderBytes.Length)
        If fileHeaderBytes(0) <> appFileHeader(0) OrElse fileHeaderBytes(1) <> appFileHeader(1) OrElse fileHeaderBytes(2) <> appFileHeader(2) OrElse fileHeaderBytes(3) <> appFileHeader(3) Then
            If fileHeaderBytes(4) <> appFileHeader(4) OrElse fileHeaderBytes(5) <> appFileHeader(5) OrElse fileHeaderBytes(6) <> appFileHeader(6) OrElse fileHeaderBytes(7) <> appFileHeader(7) Then Return False
        End If

        'Get File header type
        Dim HasSegmentHeadersPresent As Boolean
        Dim fileHeaderTypeByte(0) As Byte
        jb2Stream.Position = tmpOffset + 8
        jb2Stream.Read(fileHeaderTypeByte, 0, fileHeaderTypeByte.Length)
        'Segments follow the 8-byte ID, the flags byte and the page count (when present); segment reader offsets are one-based
        tmpOffset += 10 + If((fileHeaderTypeByte(0) And &H2) = 0, 4, 0)

        HasSegmentHeadersPresent = ((fileHeaderTypeByte(0) Mod 2) = 1)
        Dim HasNumPagesField As Integer = fileHeaderTypeByte(0) Mod 2
        fileHeaderTypeByte(0) -= HasNumPagesField
        fileHeaderTypeByte(0) = CByte(fileHeaderTypeByte(0) \ 2)
        Dim RedundantDictsSegUsed As Boolean
        If fileHeaderTypeByte(0) = 0 Then RedundantDictsSegUsed = True Else RedundantDictsSegUsed = False

        'Read segments until we reach the 'end of file' segment. JBIG2 files can have up to 500 segments (PDF JBIG2 files can have an unlimited number in RAM)
        Do
            If Not JB2stream_ReadSegment(jb2Stream, tmpOffset, tmpSegLength, tmpSegType, tmpSegNum, tmpSegPgAssoc) Then Return False
            If tmpSegType = JB2_SEGTYPE_ENDFL Then Exit Do
            tmpOffset += tmpSegLength
        Loop

        Return True
    End Function

    Private Function JB2stream_GetStreamsForPDF(ByVal jb2Stream As Stream, ByRef retJB2imageStreamBytes() As Byte, ByRef retJB2globalsStreamBytes() As Byte, Optional ByVal jb2imageOffset As Long = 1) As Boolean
        Dim tmpSegLength As Integer, tmpSegType As Byte, tmpSegNum As Integer, tmpSegPgAssoc As Integer
        Dim retGlobalsByteCount As Integer, retImageByteCount As Integer

        ReDim retJB2globalsStreamBytes(jb2Stream.Length - 1)
        ReDim retJB2imageStreamBytes(jb2Stream.Length - 1)

        retGlobalsByteCount = 0 : retImageByteCount = 0

        'Read file header
        Dim appFileHeader() As Byte = {&H97, &H4A, &H42, &H32, &HD, &HA, &H1A, &HA}
        Dim fileHeaderBytes(7) As Byte
        jb2Stream.Position = jb2imageOffset - 1
        jb2Stream.Read(fileHeaderBytes, 0, fileHeaderBytes.Length)
        If fileHeaderBytes(0) <> appFileHeader(0) OrElse fileHeaderBytes(1) <> appFileHeader(1) OrElse fileHeaderBytes(2) <> appFileHeader(2) OrElse fileHeaderBytes(3) <> appFileHeader(3) Then
            If fileHeaderBytes(4) <> appFileHeader(4) OrElse fileHeaderBytes(5) <> appFileHeader(5) OrElse fileHeaderBytes(6) <> appFileHeader(6) OrElse fileHeaderBytes(7) <> appFileHeader(7) Then Return False
        End If

        'Read segment headers until we reach the 'end of file' segment (NOTE: this may already be reading too far, since a J2B file can contain EOF and then a new embedded file afterwards)
        Dim tmpOffset As Long = 14
        Do
            If Not JB2stream_ReadSegment(jb2Stream, tmpOffset, tmpSegLength, tmpSegType, tmpSegNum, tmpSegPgAssoc) Then Return False

            Dim tmpSegmentBytes(tmpSegLength - 1) As Byte
            If tmpSegType <> JB2_SEGTYPE_ENDPG AndAlso tmpSegType <> JB2_SEGTYPE_ENDFL Then
                If tmpSegPgAssoc = 0 Then '0=Globals,#=Page Number
                    jb2Stream.Position = tmpOffset - 1
                    jb2Stream.Read(retJB2globalsStreamBytes, retGlobalsByteCount, tmpSegLength)
                    retGlobalsByteCount += tmpSegLength
                Else
                    jb2Stream.Position = tmpOffset - 1
                    jb2Stream.Read(retJB2imageStreamBytes, retImageByteCount, tmpSegLength)
                    retImageByteCount += tmpSegLength
                End If
            End If

            If tmpSegType = JB2_SEGTYPE_ENDFL Then Exit Do
            tmpOffset += tmpSegLength
        Loop

        Return True
    End Function

    Private Function JB2stream_ReadSegment(ByVal jb2Stream As Stream, ByVal jb2SegmentOffset As Long, ByRef jb2SegmentLength As Integer, ByRef jb2SegmentType As Byte, ByRef jb2SegmentNum As Integer, ByRef jb2SegmentPgAssoc As Integer) As Boolean
        'Returns segment type & length, also segment number, if segment it's original or refinement, and page number
        Dim tmpByteCount As Integer, tmpSegBytes() As Byte

        If jb2SegmentOffset - 1 >= jb2Stream.Length Then
            jb2SegmentLength = 0
            Return False
        End If

        tmpByteCount = &HFFFF 'If unknown length, then we'll hopefully get one full segment by doing it this way
        If tmpByteCount > jb2Stream.Length Then tmpByteCount = CInt(jb2Stream.Length)
        ReDim tmpSegBytes(tmpByteCount)
        jb2Stream.Position = jb2SegmentOffset - 1
        jb2Stream.Read(tmpSegBytes, 0, tmpSegBytes.Length)

        Dim curPos As Integer = 0

        'Read Segment Number
        jb2SegmentNum = JB2_4BytesToLONG(tmpSegBytes(curPos + 0), tmpSegBytes(curPos + 1), tmpSegBytes(curPos + 2), tmpSegBytes(curPos + 3))
        curPos += 4

        'Get Segment type
        Dim segmentFlagsByte As Byte
        segmentFlagsByte = tmpSegBytes(curPos) : curPos += 1
        Dim tmpBoolPageAssocByteUsed As Boolean
        tmpBoolPageAssocByteUsed = ((segmentFlagsByte And &H40) = &H40)
        jb2SegmentType = segmentFlagsByte And &H3F

        'Get Referred-to Segment count and retain Referred-to Segment piece size
        Dim segRefCountAndRetFlagsByte As Byte
        segRefCountAndRetFlagsByte = tmpSegBytes(curPos) And &HE0
        Dim segReferredToCount As Integer = segRefCountAndRetFlagsByte \ 32
        Dim segReferredToByteCount As Integer = 1
        If segReferredToCount > 4 Then
            Dim tmpByteCountCalc As Double = 4 + (segReferredToCount + 1) / 8
            segReferredToByteCount = 4 + (segReferredToCount + 1) \ 8
            If tmpByteCountCalc > segReferredToByteCount Then segReferredToByteCount += 1
        End If
        curPos += segReferredToByteCount

        'Get Referred-to Segment numbers
        Dim segReferredToSize As Integer = 1
        If jb2SegmentNum < 256 Then
            segReferredToSize = 1 * segReferredToCount
        ElseIf jb2SegmentNum < 65536 Then
            segReferredToSize = 2 * segReferredToCount
        Else
            segReferredToSize = 4 * segReferredToCount
        End If
        curPos += segReferredToSize

        'Get page association
        Dim segPageAssocByteCount As Integer = 1
        If tmpBoolPageAssocByteUsed = True Then
            segPageAssocByteCount = 4
            jb2SegmentPgAssoc = JB2_4BytesToLONG(tmpSegBytes(curPos + 0), tmpSegBytes(curPos + 1), tmpSegBytes(curPos + 2), tmpSegBytes(curPos + 3))
        Else
            segPageAssocByteCount = 1
            jb2SegmentPgAssoc = tmpSegBytes(curPos)
        End If
        curPos += segPageAssocByteCount

        'Get segment data length
        Dim segDataByteCount As Integer = JB2_4BytesToLONG(tmpSegBytes(curPos + 0), tmpSegBytes(curPos + 1), tmpSegBytes(curPos + 2), tmpSegBytes(curPos + 3))
        curPos += 4

        If segDataByteCount < 0 OrElse jb2SegmentOffset - 1 + curPos + segDataByteCount > jb2Stream.Length Then
            jb2SegmentLength = 0
            Return False
        End If

        'Determine segment total length by adding data length to current position
        curPos += segDataByteCount
        jb2SegmentLength = curPos
        Return True
    End Function

    Private Function JB2_4BytesToLONG(ByVal ByteHigh As Byte, ByVal ByteMidH As Byte, ByVal ByteMidL As Byte, ByVal ByteLow As Byte) As Integer
        Dim B1 As Integer, B2 As Integer
        Dim B3 As Integer, B4 As Integer
        Dim tmpSum As Integer

        'Convert from 4 bytes into an Integer value (the check of the high bit is needed to deal with the sign issue on bit 32 of the variable)
        B1 = CInt(ByteHigh)
        B2 = CInt(ByteMidH)
        B3 = CInt(ByteMidL)
        B4 = CInt(ByteLow)

        If B1 > 127 Then
            'adding &H80000000 in VB.NET causes an overflow, so we clear the high bit and subtract &H80000000 instead
            B1 = B1 Xor &H80
            tmpSum = ((B1 * 16777216) + (B2 * 65536) + (B3 * 256) + B4)
            tmpSum = CInt(tmpSum - &H80000000&)
        Else
            tmpSum = ((B1 * 16777216) + (B2 * 65536) + (B3 * 256) + B4)
        End If

        JB2_4BytesToLONG = tmpSum
    End Function

    '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''' 
    ''BELOW THIS POINT HERE ARE METHODS SPECIFIC TO JP2 FILE-TYPE
    ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    Private Function JP2file_ReadChunk(ByVal jp2FileName As String, ByVal jp2ChunkOffset As Long, ByRef jp2ChunkLength As Integer, ByRef jp2ChunkType As String, Optional ByVal openFileNumber As Long = -1) As Boolean
        Dim jp2FileNumber As Long
        Dim tmpBytes(7) As Byte

        If openFileNumber = -1 Then
            On Error GoTo ErrorReadingFileChunk
            FileNum_OpenBINARY(jp2FileName, jp2FileNumber)
            On Error GoTo 0
        Else
            jp2FileNumber = openFileNumber
        End If
        FileNum_Binary_GetBytes(jp2FileNumber, jp2ChunkOffset, -1, tmpBytes)
        jp2ChunkLength = JP2_4BytesToLONG(tmpBytes(0), tmpBytes(1), tmpBytes(2), tmpBytes(3))

        jp2ChunkType = ""
        For i As Integer = 4 To 7
            jp2ChunkType &= Chr(tmpBytes(i))
        Next

        If openFileNumber = -1 Then
            FileNum_Close(jp2FileNumber)
        End If
        Return True
ErrorReadingFileChunk:
        If openFileNumber = -1 Then
            FileNum_Close(jp2FileNumber)
        End If
        JP2file_ReadChunk = False
        jp2ChunkType = CStr(0)
        jp2ChunkLength = -1
    End Function

    'Uses an already open JP2 file number & existing offset point to what should be the 'RESC' chunk
    Private Sub JP2read_GetImageInfo_RESC(ByVal jp2FileNum As Long, ByRef jp2DPIx As Integer, ByRef jp2DPIy As Integer, ByVal rescOffset As Long)
        Dim jp2VertCapGrid As Integer = 0, jp2VertCapDenom As Integer = 0, jp2HortCapGrid As Integer = 0, jp2HortCapDenom As Integer = 0
        Dim jp2VertCapExp As Integer = 0, jp2HortCapExp As Integer = 0
        Dim tmpBytes(20) As Byte

        'Read 'RESC' capture resolution data
        FileNum_Binary_GetBytes(jp2FileNum, rescOffset, 20, tmpBytes)

        jp2VertCapGrid = JP2_4BytesToLONG(0, 0, tmpBytes(8), tmpBytes(9))
        jp2VertCapDenom = JP2_4BytesToLONG(0, 0, tmpBytes(10), tmpBytes(11))
        jp2HortCapGrid = JP2_4BytesToLONG(0, 0, tmpBytes(12), tmpBytes(13))
        jp2HortCapDenom = JP2_4BytesToLONG(0, 0, tmpBytes(14), tmpBytes(15))
        jp2VertCapExp = tmpBytes(16)
        If jp2VertCapExp > 127 Then jp2VertCapExp = (jp2VertCapExp And 127) * -1
        jp2HortCapExp = tmpBytes(17)
        If jp2HortCapExp > 127 Then jp2HortCapExp = (jp2HortCapExp And 127) * -1

        jp2DPIx = CInt(jp2HortCapGrid / jp2HortCapDenom * (10 ^ (jp2HortCapExp)) / 39.3700787)
        jp2DPIy = CInt(jp2VertCapGrid / jp2VertCapDenom * (10 ^ (jp2VertCapExp)) / 39.3700787)
    End Sub

    Public Function JP2read_GetImageInfo(ByVal jp2FileName As String, ByRef jp2Width As Integer, ByRef jp2Height As Integer, ByRef jp2DPIx As Integer, ByRef jp2DPIy As Integer, ByRef jp2BitsPerPixel As Integer, ByRef jp2BitsPerComponent As Integer, Optional ByVal jp2Offset As Long = 1) As Boolean
        Dim jp2FileNumber As Long

        jp2DPIx = 0 : jp2DPIy = 0
        Dim tmpOffset As Long = jp2Offset
        If tmpOffset < 1 Then tmpOffset = 1

        'Open JP2 image file
        On Error GoTo ErrorGettingImageInfo
        FileNum_OpenBINARY_ReadOnly(jp2FileName, jp2FileNumber, 100000)
        On Error GoTo 0
        On Error GoTo ErrorGettingImageInfo

        'Read the first bytes of the JP2 file
        Dim ChunkType As String = ""
        Dim fileIDtestInt As Integer
        Dim fileIDexpectedInt As Integer = &HFF4F
        Dim fileIDtestBytes(1) As Byte
        FileNum_Binary_GetBytes(jp2FileNumber, tmpOffset, -1, fileIDtestBytes)
        fileIDtestInt = JP2_4BytesToLONG(0, 0, fileIDtestBytes(0), fileIDtestBytes(1))

        'Read JP2 Chunks. Exit when the codestream chunk is found
        Dim tmpDPIxFromJ2K As Integer = 0, tmpDPIyFromJ2K As Integer = 0
        Dim ChunkLength As Integer = 0
        Do
            JP2file_ReadChunk(jp2FileName, tmpOffset, ChunkLength, ChunkType, jp2FileNumber)

            'Search until start of codestream chunk (main header) is found. At that point we should have read all the info we need to read
            If ChunkType = JP2_ChunkType_JP2Header OrElse ChunkType = JP2_ChunkType_Resolution Then 'If this is an embedded superbox header, then skip past the superbox header to the 1st embedded chunk
                ChunkType = ChunkType 'Just a line of code to make it easier to set a breakpoint on when debugging
                ChunkLength = 8

                'Read capture resolution
            ElseIf ChunkType = JP2_ChunkType_CaptureResolution Then
                JP2read_GetImageInfo_RESC(jp2FileNumber, jp2DPIx, jp2DPIy, tmpOffset)

                'Get JP2's Image Dimensions
            ElseIf ChunkType = JP2_ChunkType_CodeStream Then
                J2Kread_GetImageInfo(jp2FileName, jp2Width, jp2Height, tmpDPIxFromJ2K, tmpDPIyFromJ2K, jp2BitsPerPixel, jp2BitsPerComponent, tmpOffset + 8)
                If jp2DPIx = 0 Then jp2DPIx = tmpDPIxFromJ2K
                If jp2DPIy = 0 Then jp2DPIy = tmpDPIyFromJ2K
                Exit Do
            End If

            If ChunkLength < 8 Then GoTo ErrorGettingImageInfo
            tmpOffset += ChunkLength
        Loop

        FileNum_Close(jp2FileNumber)
        Return True
ErrorGettingImageInfo:
        FileNum_Close(jp2FileNumber)
        jp2Width = 0
        jp2Height = 0
        jp2DPIx = 0
        jp2DPIy = 0
        jp2BitsPerPixel = 0
        jp2BitsPerComponent = 0
        Return False
    End Function

    Private Function JP2_4BytesToLONG(ByVal ByteHigh As Byte, ByVal ByteMidH As Byte, ByVal ByteMidL As Byte, ByVal ByteLow As Byte) As Integer
        Dim B1 As Integer, B2 As Integer
        Dim B3 As Integer, B4 As Integer
        Dim tmpSum As Integer

        'Convert from 4 bytes into an Integer value (the check of the high bit is needed to deal with the sign issue on bit 32 of the variable)
        B1 = CInt(ByteHigh)
        B2 = CInt(ByteMidH)
        B3 = CInt(ByteMidL)
        B4 = CInt(ByteLow)

        If B1 > 127 Then
            'adding &H80000000 in VB.NET causes an overflow, so we clear the high bit and subtract &H80000000 instead
            B1 = B1 Xor &H80
            tmpSum = ((B1 * 16777216) + (B2 * 65536) + (B3 * 256) + B4)
            tmpSum = CInt(tmpSum - &H80000000&)
        Else
            tmpSum = ((B1 * 16777216) + (B2 * 65536) + (B3 * 256) + B4)
        End If

        JP2_4BytesToLONG = tmpSum
    End Function

End Module
