Option Strict Off
Option Explicit On

Partial Friend Class clsAFP

    '===========================================================================================
    '   STRUCTURED FIELDS (MO:DCA, with the font, code page and page definition fields)
    '===========================================================================================

    ''' <summary>
    ''' The short name (afpMachineCode, "BDT") and the name (afpExplanation, "Begin Document") of the
    ''' structured field identifier afpFieldCode, and afpIndentChange: +1 for a Begin field, -1 for
    ''' an End field, 0 otherwise. An unknown identifier gives two empty strings, so that lists of
    ''' the field types can be built by trying every identifier.
    ''' </summary>
    Public Sub AFP_GetFieldExplanation(ByVal afpFieldCode As Integer, ByRef afpMachineCode As String,
                                       ByRef afpExplanation As String, ByRef afpIndentChange As Integer)
        Dim n As String = ""    'short name
        Dim e As String = ""    'name

        Select Case afpFieldCode
            'begin and end
            Case &HD3A8A5 : n = "BPF" : e = "Begin Print File"
            Case &HD3A9A5 : n = "EPF" : e = "End Print File"
            Case &HD3A8C6 : n = "BRG" : e = "Begin Resource Group"
            Case &HD3A9C6 : n = "ERG" : e = "End Resource Group"
            Case &HD3A8CE : n = "BR" : e = "Begin Resource"
            Case &HD3A9CE : n = "ER" : e = "End Resource"
            Case &HD3A8A8 : n = "BDT" : e = "Begin Document"
            Case &HD3A9A8 : n = "EDT" : e = "End Document"
            Case &HD3A8AD : n = "BNG" : e = "Begin Named Page Group"
            Case &HD3A9AD : n = "ENG" : e = "End Named Page Group"
            Case &HD3A8AF : n = "BPG" : e = "Begin Page"
            Case &HD3A9AF : n = "EPG" : e = "End Page"
            Case &HD3A8C9 : n = "BAG" : e = "Begin Active Environment Group"
            Case &HD3A9C9 : n = "EAG" : e = "End Active Environment Group"
            Case &HD3A8C4 : n = "BDG" : e = "Begin Document Environment Group"
            Case &HD3A9C4 : n = "EDG" : e = "End Document Environment Group"
            Case &HD3A8C7 : n = "BOG" : e = "Begin Object Environment Group"
            Case &HD3A9C7 : n = "EOG" : e = "End Object Environment Group"
            Case &HD3A8C5 : n = "BFG" : e = "Begin Form Environment Group"
            Case &HD3A9C5 : n = "EFG" : e = "End Form Environment Group"
            Case &HD3A8D9 : n = "BSG" : e = "Begin Resource Environment Group"
            Case &HD3A9D9 : n = "ESG" : e = "End Resource Environment Group"
            Case &HD3A8CD : n = "BFM" : e = "Begin Form Map"
            Case &HD3A9CD : n = "EFM" : e = "End Form Map"
            Case &HD3A8CC : n = "BMM" : e = "Begin Medium Map"
            Case &HD3A9CC : n = "EMM" : e = "End Medium Map"
            Case &HD3A8DF : n = "BMO" : e = "Begin Overlay"
            Case &HD3A9DF : n = "EMO" : e = "End Overlay"
            Case &HD3A85F : n = "BPS" : e = "Begin Page Segment"
            Case &HD3A95F : n = "EPS" : e = "End Page Segment"
            Case &HD3A89B : n = "BPT" : e = "Begin Presentation Text Object"
            Case &HD3A99B : n = "EPT" : e = "End Presentation Text Object"
            Case &HD3A8BB : n = "BGR" : e = "Begin Graphics Object"
            Case &HD3A9BB : n = "EGR" : e = "End Graphics Object"
            Case &HD3A8FB : n = "BIM" : e = "Begin Image Object"
            Case &HD3A9FB : n = "EIM" : e = "End Image Object"
            Case &HD3A8EB : n = "BBC" : e = "Begin Bar Code Object"
            Case &HD3A9EB : n = "EBC" : e = "End Bar Code Object"
            Case &HD3A892 : n = "BOC" : e = "Begin Object Container"
            Case &HD3A992 : n = "EOC" : e = "End Object Container"
            Case &HD3A87B : n = "BII" : e = "Begin IM Image"
            Case &HD3A97B : n = "EII" : e = "End IM Image"
            Case &HD3A8A7 : n = "BDI" : e = "Begin Document Index"
            Case &HD3A9A7 : n = "EDI" : e = "End Document Index"
            Case &HD3A877 : n = "BCA" : e = "Begin Color Attribute Table"
            Case &HD3A977 : n = "ECA" : e = "End Color Attribute Table"
            Case &HD3A88A : n = "BCF" : e = "Begin Coded Font"
            Case &HD3A98A : n = "ECF" : e = "End Coded Font"
            Case &HD3A887 : n = "BCP" : e = "Begin Code Page"
            Case &HD3A987 : n = "ECP" : e = "End Code Page"
            Case &HD3A889 : n = "BFN" : e = "Begin Font"
            Case &HD3A989 : n = "EFN" : e = "End Font"
            Case &HD3A8CA : n = "BDM" : e = "Begin Data Map"
            Case &HD3A9CA : n = "EDM" : e = "End Data Map"
            Case &HD3A8CB : n = "BPM" : e = "Begin Page Map"
            Case &HD3A9CB : n = "EPM" : e = "End Page Map"
            Case &HD3A8E3 : n = "BDX" : e = "Begin Data Map Transmission Subcase"
            Case &HD3A9E3 : n = "EDX" : e = "End Data Map Transmission Subcase"
            'descriptors, controls and positions
            Case &HD3A6AF : n = "PGD" : e = "Page Descriptor"
            Case &HD3B1AF : n = "PGP" : e = "Page Position"
            Case &HD3ACAF : n = "PGP-1" : e = "Page Position (Format 1)"
            Case &HD3A7AF : n = "PMC" : e = "Page Modification Control"
            Case &HD3A69B : n = "PTD-1" : e = "Presentation Text Descriptor (Format 1)"
            Case &HD3B19B : n = "PTD" : e = "Presentation Text Data Descriptor"
            Case &HD3A79B : n = "CTC" : e = "Composed Text Control"
            Case &HD3A66B : n = "OBD" : e = "Object Area Descriptor"
            Case &HD3AC6B : n = "OBP" : e = "Object Area Position"
            Case &HD3A6BB : n = "GDD" : e = "Graphics Data Descriptor"
            Case &HD3A6FB : n = "IDD" : e = "Image Data Descriptor"
            Case &HD3A6EB : n = "BDD" : e = "Bar Code Data Descriptor"
            Case &HD3A692 : n = "CDD" : e = "Container Data Descriptor"
            Case &HD3A67B : n = "IID" : e = "IM Image Input Descriptor"
            Case &HD3A77B : n = "IOC" : e = "IM Image Output Control"
            Case &HD3AC7B : n = "ICP" : e = "IM Image Cell Position"
            Case &HD3A688 : n = "MDD" : e = "Medium Descriptor"
            Case &HD3A288 : n = "MCC" : e = "Medium Copy Count"
            Case &HD3A788 : n = "MMC" : e = "Medium Modification Control"
            Case &HD3A088 : n = "MFC" : e = "Medium Finishing Control"
            Case &HD3B288 : n = "PFC" : e = "Presentation Fidelity Control"
            Case &HD3A7A8 : n = "PEC" : e = "Presentation Environment Control"
            Case &HD3A6C5 : n = "FGD" : e = "Form Environment Group Descriptor"
            Case &HD3B077 : n = "CAT" : e = "Color Attribute Table"
            'data
            Case &HD3EE9B : n = "PTX" : e = "Presentation Text Data"
            Case &HD3EEBB : n = "GAD" : e = "Graphics Data"
            Case &HD3EEFB : n = "IPD" : e = "Image Picture Data"
            Case &HD3EEEB : n = "BDA" : e = "Bar Code Data"
            Case &HD3EE92 : n = "OCD" : e = "Object Container Data"
            Case &HD3EE7B : n = "IRD" : e = "IM Image Raster Data"
            Case &HD3EEEE : n = "NOP" : e = "No Operation"
            'maps
            Case &HD3ABAF : n = "MPG" : e = "Map Page"
            Case &HD3AB8A : n = "MCF" : e = "Map Coded Font"
            Case &HD3B18A : n = "MCF-1" : e = "Map Coded Font (Format 1)"
            Case &HD3ABFB : n = "MIO" : e = "Map Image Object"
            Case &HD3ABBB : n = "MGO" : e = "Map Graphics Object"
            Case &HD3ABEB : n = "MBC" : e = "Map Bar Code Object"
            Case &HD3AB92 : n = "MCD" : e = "Map Container Data"
            Case &HD3AB77 : n = "MCA" : e = "Map Color Attribute Table"
            Case &HD3ABC3 : n = "MDR" : e = "Map Data Resource"
            Case &HD3ABD8 : n = "MPO" : e = "Map Page Overlay"
            Case &HD3B15F : n = "MPS" : e = "Map Page Segment"
            Case &HD3B1DF : n = "MMO" : e = "Map Medium Overlay"
            Case &HD3AB88 : n = "MMT" : e = "Map Media Type"
            Case &HD3ABCD : n = "MMD" : e = "Map Media Destination"
            Case &HD3ABEA : n = "MSU" : e = "Map Suppression"
            'includes, invokes and links
            Case &HD3ABCC : n = "IMM" : e = "Invoke Medium Map"
            Case &HD3ABCA : n = "IDM" : e = "Invoke Data Map"
            Case &HD3AFAF : n = "IPG" : e = "Include Page"
            Case &HD3AFD8 : n = "IPO" : e = "Include Page Overlay"
            Case &HD3AF5F : n = "IPS" : e = "Include Page Segment"
            Case &HD3AFC3 : n = "IOB" : e = "Include Object"
            Case &HD3ADC3 : n = "PPO" : e = "Preprocess Presentation Object"
            Case &HD3B2A7 : n = "IEL" : e = "Index Element"
            Case &HD3B490 : n = "LLE" : e = "Link Logical Element"
            Case &HD3A090 : n = "TLE" : e = "Tag Logical Element"
            'fonts and code pages (FOCA)
            Case &HD3A689 : n = "FND" : e = "Font Descriptor"
            Case &HD3A789 : n = "FNC" : e = "Font Control"
            Case &HD3A289 : n = "FNM" : e = "Font Patterns Map"
            Case &HD3AE89 : n = "FNO" : e = "Font Orientation"
            Case &HD3AC89 : n = "FNP" : e = "Font Position"
            Case &HD38C89 : n = "FNI" : e = "Font Index"
            Case &HD3AB89 : n = "FNN" : e = "Font Name Map"
            Case &HD3EE89 : n = "FNG" : e = "Font Patterns"
            Case &HD3A687 : n = "CPD" : e = "Code Page Descriptor"
            Case &HD3A787 : n = "CPC" : e = "Code Page Control"
            Case &HD38C87 : n = "CPI" : e = "Code Page Index"
            Case &HD3A78A : n = "CFC" : e = "Coded Font Control"
            Case &HD38C8A : n = "CFI" : e = "Coded Font Index"
            'page definitions
            Case &HD3A6E7 : n = "LND" : e = "Line Descriptor"
            Case &HD3AAE7 : n = "LNC" : e = "Line Descriptor Count"
            Case &HD3A7CA : n = "CCP" : e = "Conditional Processing Control"
            Case &HD3A68D : n = "RCD" : e = "Record Descriptor"
            Case &HD3A68E : n = "XMD" : e = "XML Descriptor"
            Case &HD3A6E3 : n = "DXD" : e = "Data Map Transmission Subcase Descriptor"
            Case &HD3ACEC : n = "FDS" : e = "Fixed Data Size"
            Case &HD3EEEC : n = "FDX" : e = "Fixed Data Text"
        End Select

        afpMachineCode = n
        afpExplanation = e
        afpIndentChange = 0
        If n <> "" Then
            ' the type byte: A8 begins a structure, A9 ends it
            Select Case (afpFieldCode >> 8) And &HFF
                Case &HA8 : afpIndentChange = 1
                Case &HA9 : afpIndentChange = -1
            End Select
        End If
    End Sub

    '===========================================================================================
    '   PTOCA CONTROL SEQUENCES
    '===========================================================================================

    ' The array and position where the last control sequence read left off, and whether a chained
    ' control sequence (one without the 2B D3 escape) starts there.
    Private AFPcore_ptocaLastData() As Byte
    Private AFPcore_ptocaNextPos As Integer = -1
    Private AFPcore_ptocaNextChained As Boolean

    ''' <summary>
    ''' Reads the item of presentation text data (PTOCA) that starts at ptxPos of ptxData: a control
    ''' sequence, started by the escape 2B D3 or chained to the one before (the odd function type of
    ''' that one), or else a run of text up to the next 2B D3. ptxCode is the function type with the
    ''' chain bit cleared (&amp;HDA for TRN), or 0 for text, or &amp;H2B for an escape with no room
    ''' for a control sequence after it; ptxLength is the bytes of the item, the escape included, so
    ''' the next item starts at ptxPos + ptxLength; isControlSequence is False for text.
    ''' </summary>
    Public Sub AFPfield_ReadControlSequence_Bytes(ByRef ptxData() As Byte, ByVal ptxPos As Integer,
                                                  ByRef ptxCode As Integer, ByRef ptxLength As Integer,
                                                  ByRef isControlSequence As Boolean)
        Dim dataLen As Integer = ptxData.Length
        Dim isChained As Boolean
        Dim nextChained As Boolean

        ' a chained control sequence is known from the item before it: the last one read, or else
        ' found by reading the items from the start of the data
        If ptxData Is AFPcore_ptocaLastData And ptxPos = AFPcore_ptocaNextPos Then
            isChained = AFPcore_ptocaNextChained
        Else
            isChained = AFPcore_PTOCA_IsChainedAt(ptxData, ptxPos)
        End If

        AFPcore_PTOCA_ReadItem(ptxData, dataLen, ptxPos, isChained, ptxCode, ptxLength, isControlSequence, nextChained)

        AFPcore_ptocaLastData = ptxData
        AFPcore_ptocaNextPos = ptxPos + ptxLength
        AFPcore_ptocaNextChained = nextChained
    End Sub

    ' whether a chained control sequence starts at ptxPos, reading the items from position 0
    Private Function AFPcore_PTOCA_IsChainedAt(ByRef ptxData() As Byte, ByVal ptxPos As Integer) As Boolean
        Dim pos As Integer = 0
        Dim isChained As Boolean = False
        Dim itemCode As Integer, itemLength As Integer, isCS As Boolean, nextChained As Boolean
        Do While pos < ptxPos
            AFPcore_PTOCA_ReadItem(ptxData, ptxData.Length, pos, isChained, itemCode, itemLength, isCS, nextChained)
            pos = pos + itemLength
            isChained = nextChained
        Loop
        Return (pos = ptxPos) And isChained
    End Function

    Private Sub AFPcore_PTOCA_ReadItem(ByRef ptxData() As Byte, ByVal dataLen As Integer, ByVal ptxPos As Integer, ByVal isChained As Boolean,
                                       ByRef ptxCode As Integer, ByRef ptxLength As Integer, ByRef isControlSequence As Boolean,
                                       ByRef nextChained As Boolean)
        Dim csPos As Integer = -1     'position of the control sequence's length byte
        Dim escapeLen As Integer = 0
        Dim i As Integer

        ptxCode = 0
        ptxLength = 1
        isControlSequence = False
        nextChained = False
        If ptxPos >= dataLen Then Exit Sub

        If ptxPos + 1 < dataLen AndAlso ptxData(ptxPos) = &H2B AndAlso ptxData(ptxPos + 1) = &HD3 Then
            ' an escape: a control sequence must follow it
            If ptxPos + 3 < dataLen AndAlso ptxData(ptxPos + 2) >= 2 Then
                csPos = ptxPos + 2
                escapeLen = 2
            Else
                ptxCode = &H2B
                ptxLength = Math.Min(2, dataLen - ptxPos)
                isControlSequence = True
                Exit Sub
            End If
        ElseIf isChained AndAlso ptxPos + 1 < dataLen AndAlso ptxData(ptxPos) >= 2 Then
            csPos = ptxPos
        End If

        If csPos >= 0 Then
            ptxCode = ptxData(csPos + 1) And &HFE
            ptxLength = ptxData(csPos) + escapeLen
            isControlSequence = True
            nextChained = ((ptxData(csPos + 1) And 1) = 1)
        Else
            ' text: up to the next escape
            ptxLength = dataLen - ptxPos
            For i = ptxPos + 1 To dataLen - 2
                If ptxData(i) = &H2B AndAlso ptxData(i + 1) = &HD3 Then
                    ptxLength = i - ptxPos
                    Exit For
                End If
            Next i
        End If
    End Sub

    ''' <summary>
    ''' The short name (ptxMachineCode, "TRN") and the name (ptxExplanation) of the PTOCA control
    ''' sequence function type ptxCode (chained or not); 0 stands for text. False, with two empty
    ''' strings, for an unknown function type.
    ''' </summary>
    Public Function PTOCA_GetControlSequenceExplanation(ByVal ptxCode As Integer, ByRef ptxMachineCode As String,
                                                       ByRef ptxExplanation As String) As Boolean
        Dim n As String = "", e As String = ""
        Select Case ptxCode
            Case 0 : n = "TEXT" : e = "Text (code points)"
            Case &H2B : n = "ESC" : e = "Control Sequence Escape"
            Case &H72, &H73 : n = "OVS" : e = "Overstrike"
            Case &H74, &H75 : n = "STC" : e = "Set Text Color"
            Case &H76, &H77 : n = "USC" : e = "Underscore"
            Case &H78, &H79 : n = "TBM" : e = "Temporary Baseline Move"
            Case &H80, &H81 : n = "SEC" : e = "Set Extended Text Color"
            Case &HC0, &HC1 : n = "SIM" : e = "Set Inline Margin"
            Case &HC2, &HC3 : n = "SIA" : e = "Set Intercharacter Adjustment"
            Case &HC4, &HC5 : n = "SVI" : e = "Set Variable Space Character Increment"
            Case &HC6, &HC7 : n = "AMI" : e = "Absolute Move Inline"
            Case &HC8, &HC9 : n = "RMI" : e = "Relative Move Inline"
            Case &HD0, &HD1 : n = "SBI" : e = "Set Baseline Increment"
            Case &HD2, &HD3 : n = "AMB" : e = "Absolute Move Baseline"
            Case &HD4, &HD5 : n = "RMB" : e = "Relative Move Baseline"
            Case &HD8, &HD9 : n = "BLN" : e = "Begin Line"
            Case &HDA, &HDB : n = "TRN" : e = "Transparent Data"
            Case &HE4, &HE5 : n = "DIR" : e = "Draw I-axis Rule"
            Case &HE6, &HE7 : n = "DBR" : e = "Draw B-axis Rule"
            Case &HEE, &HEF : n = "RPS" : e = "Repeat String"
            Case &HF0, &HF1 : n = "SCFL" : e = "Set Coded Font Local"
            Case &HF2, &HF3 : n = "BSU" : e = "Begin Suppression"
            Case &HF4, &HF5 : n = "ESU" : e = "End Suppression"
            Case &HF6, &HF7 : n = "STO" : e = "Set Text Orientation"
            Case &HF8, &HF9 : n = "NOP" : e = "No Operation"
        End Select
        ptxMachineCode = n
        ptxExplanation = e
        Return (n <> "")
    End Function

    '===========================================================================================
    '   GOCA DRAWING ORDERS
    '===========================================================================================

    ''' <summary>
    ''' Reads the drawing order (GOCA) at gocaPos of gocaData: gocaCode is the order code (for an
    ''' extended order, X'FE' then its code: &amp;HFE00 + code) and gocaLength the bytes of the whole
    ''' order, so the next one starts at gocaPos + gocaLength. The No-Operation order is 1 byte; the
    ''' codes with bit X'80' clear and bit X'08' set (X'08'-X'0F', X'18'-X'1F' ... X'78'-X'7F', Begin
    ''' Area X'68' among them) have one parameter byte; every other order has a length byte
    ''' (extended orders a 2-byte length) before its parameters. The order decoders read the orders
    ''' with the same routine, GOCA_GetOrderParameters.
    ''' </summary>
    Public Sub AFPfield_ReadGOCAorder_Bytes(ByRef gocaData() As Byte, ByVal gocaPos As Integer,
                                            ByRef gocaCode As Integer, ByRef gocaLength As Integer)
        Dim paramPos As Integer
        GOCA_GetOrderParameters(gocaData, gocaPos, paramPos, gocaCode, gocaLength)
    End Sub

    ''' <summary>
    ''' The short name (gocaMachineCode, "SCOL") and the name (gocaExplanation, "Set Color") of the
    ''' GOCA order gocaCode. False, with two empty strings, for an unknown order.
    ''' </summary>
    Public Function GOCA_GetOrderExplanation(ByVal gocaCode As Integer, ByRef gocaMachineCode As String,
                                             ByRef gocaExplanation As String) As Boolean
        Dim n As String = "", e As String = ""
        Select Case gocaCode
            Case &H0 : n = "NOP" : e = "No-Operation"
            Case &H1 : n = "COMT" : e = "Comment"
            Case &H4 : n = "SGC" : e = "Segment Characteristics"
            Case &H8 : n = "SPS" : e = "Set Pattern Set"
            Case &HA : n = "SCOL" : e = "Set Color"
            Case &HC : n = "SMX" : e = "Set Mix"
            Case &HD : n = "BMX" : e = "Set Background Mix"
            Case &H11 : n = "SFLW" : e = "Set Fractional Line Width"
            Case &H18 : n = "SLT" : e = "Set Line Type"
            Case &H19 : n = "SLW" : e = "Set Line Width"
            Case &H1A : n = "SLE" : e = "Set Line End"
            Case &H1B : n = "SLJ" : e = "Set Line Join"
            Case &H21 : n = "SCP" : e = "Set Current Position"
            Case &H22 : n = "SAP" : e = "Set Arc Parameters"
            Case &H26 : n = "SECOL" : e = "Set Extended Color"
            Case &H28 : n = "SPT" : e = "Set Pattern Symbol"
            Case &H29 : n = "SMT" : e = "Set Marker Symbol"
            Case &H33 : n = "SCC" : e = "Set Character Cell"
            Case &H34 : n = "SCA" : e = "Set Character Angle"
            Case &H35 : n = "SCH" : e = "Set Character Shear"
            Case &H37 : n = "SMC" : e = "Set Marker Cell"
            Case &H38 : n = "SCS" : e = "Set Character Set"
            Case &H39 : n = "SCR" : e = "Set Character Precision"
            Case &H3A : n = "SCD" : e = "Set Character Direction"
            Case &H3B : n = "SMP" : e = "Set Marker Precision"
            Case &H3C : n = "SMS" : e = "Set Marker Set"
            Case &H3E : n = "EPRL" : e = "End Prolog"
            Case &H60 : n = "EAR" : e = "End Area"
            Case &H68 : n = "BAR" : e = "Begin Area"
            Case &H70 : n = "BSG" : e = "Begin Segment"
            Case &H80 : n = "CBOX" : e = "Box at Current Position"
            Case &H81 : n = "CLINE" : e = "Line at Current Position"
            Case &H82 : n = "CMRK" : e = "Marker at Current Position"
            Case &H83 : n = "CCHST" : e = "Character String at Current Position"
            Case &H85 : n = "CFLT" : e = "Fillet at Current Position"
            Case &H87 : n = "CFARC" : e = "Full Arc at Current Position"
            Case &H91 : n = "CBIMG" : e = "Begin Image at Current Position"
            Case &H92 : n = "IMD" : e = "Image Data"
            Case &H93 : n = "EIMG" : e = "End Image"
            Case &HA1 : n = "CRLINE" : e = "Relative Line at Current Position"
            Case &HA3 : n = "CPARC" : e = "Partial Arc at Current Position"
            Case &HA5 : n = "CCBEZ" : e = "Cubic Bezier Curve at Current Position"
            Case &HB2 : n = "SPCOL" : e = "Set Process Color"
            Case &HC0 : n = "BOX" : e = "Box at Given Position"
            Case &HC1 : n = "LINE" : e = "Line at Given Position"
            Case &HC2 : n = "MRK" : e = "Marker at Given Position"
            Case &HC3 : n = "CHST" : e = "Character String at Given Position"
            Case &HC5 : n = "FLT" : e = "Fillet at Given Position"
            Case &HC7 : n = "FARC" : e = "Full Arc at Given Position"
            Case &HD1 : n = "BIMG" : e = "Begin Image at Given Position"
            Case &HE1 : n = "RLINE" : e = "Relative Line at Given Position"
            Case &HE3 : n = "PARC" : e = "Partial Arc at Given Position"
            Case &HE5 : n = "CBEZ" : e = "Cubic Bezier Curve at Given Position"
        End Select
        gocaMachineCode = n
        gocaExplanation = e
        Return (n <> "")
    End Function

    '===========================================================================================
    '   IOCA SELF-DEFINING FIELDS
    '===========================================================================================

    ''' <summary>
    ''' Reads the image (IOCA) self-defining field at iocaPos of iocaData: iocaCode is its code (for
    ''' the extended ones, X'FE' then the code, the code: &amp;H92 for Image Data X'FE92') and
    ''' iocaLength the bytes of the whole field, so the next one starts at iocaPos + iocaLength. The
    ''' code is followed by a length byte, or, for the extended codes, a 2-byte length. The field
    ''' decoders read the fields with the same routine, IOCA_GetCommandParameters.
    ''' </summary>
    Public Sub AFPfield_ReadIOCAcommand_Bytes(ByRef iocaData() As Byte, ByVal iocaPos As Integer,
                                              ByRef iocaCode As Integer, ByRef iocaLength As Integer)
        Dim paramPos As Integer
        IOCA_GetCommandParameters(iocaData, iocaPos, paramPos, , iocaCode, iocaLength)
    End Sub

    ''' <summary>
    ''' The short name (iocaMachineCode) and the name (iocaExplanation, "Image Size Parameter") of
    ''' the IOCA self-defining field iocaCode (for X'FE92' the code &amp;H92). False, with two empty
    ''' strings, for an unknown code.
    ''' </summary>
    Public Function IOCA_GetCommandExplanation(ByVal iocaCode As Integer, ByRef iocaMachineCode As String,
                                               ByRef iocaExplanation As String) As Boolean
        Dim n As String = "", e As String = ""
        Select Case iocaCode
            Case &H70 : n = "BSEG" : e = "Begin Segment"
            Case &H71 : n = "ESEG" : e = "End Segment"
            Case &H8C : n = "BTILE" : e = "Begin Tile"
            Case &H8D : n = "ETILE" : e = "End Tile"
            Case &H8E : n = "BTM" : e = "Begin Transparency Mask"
            Case &H8F : n = "ETM" : e = "End Transparency Mask"
            Case &H91 : n = "BIC" : e = "Begin Image Content"
            Case &H92 : n = "ID" : e = "Image Data"
            Case &H93 : n = "EIC" : e = "End Image Content"
            Case &H94 : n = "ISP" : e = "Image Size Parameter"
            Case &H95 : n = "IEP" : e = "Image Encoding Parameter"
            Case &H96 : n = "IDESP" : e = "IDE Size Parameter"
            Case &H97 : n = "ILUTP" : e = "Image LUT-ID Parameter"
            Case &H98 : n = "BIP" : e = "Band Image Parameter"
            Case &H9B : n = "IDESTP" : e = "IDE Structure Parameter"
            Case &H9C : n = "BID" : e = "Band Image Data"
            Case &H9F : n = "EAS" : e = "External Algorithm Specification"
            Case &HB5 : n = "TP" : e = "Tile Position"
            Case &HB6 : n = "TS" : e = "Tile Size"
            Case &HB7 : n = "TSC" : e = "Tile Set Color"
            Case &HB8 : n = "IT" : e = "Include Tile"
            Case &HBB : n = "TTOC" : e = "Tile Table of Contents"
            Case &HCE : n = "ISSP" : e = "Image Subsampling Parameter"
            Case &HF6 : n = "SBIC" : e = "Set Bilevel Image Color"
            Case &HF7 : n = "IFSI" : e = "IOCA Function Set Identification"
        End Select
        iocaMachineCode = n
        iocaExplanation = e
        Return (n <> "")
    End Function

End Class
