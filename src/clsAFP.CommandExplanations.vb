Option Strict Off
Option Explicit On

Imports VB = Microsoft.VisualBasic
Partial Friend Class clsAFP

    '========================================================
    '== AFP MODCA Command Constants
    '========================================================
    Public Const MODCA_TRIP_MMP As Integer = 86  'x56; Medium Map
    Public Const MODCA_TRIP_OBE As Integer = 87  'x57; Object End
    Public Const MODCA_TRIP_OBO As Integer = 45  'x2D; Object Offset

    '========================================================
    '== AFP GOCA Command Constants
    '========================================================
    Public Const GOCA_ORD_CFARC As Integer = 135 'x87; Full Arc at Current Position
    Public Const GOCA_ORD_FARC As Integer = 199  'xC7; Full Arc

    '========================================================
    '== AFP IOCA Command Constants
    '========================================================
    Public Const IOCA_FIELD_ETL As Integer = 141 'x8D; End Tile
    Public Const IOCA_FIELD_ISP As Integer = 148 'x94; Image Size Parameter
    Public Const IOCA_FIELD_IEP As Integer = 149 'x95; Image Encoding Parameter
    Public Const IOCA_FIELD_IBD As Integer = 150 'x96; IDE Size (bits per pixel)
    Public Const IOCA_FIELD_PXD As Integer = 155 'x9B; IDE Structure Parameter

    '========================================================
    '== AFP PTOCA Command Constants
    '========================================================
    Public Const PTOCA_CS_ESC As Integer = 43  '0x2B; Escape Sequence
    Public Const PTOCA_CS_STC As Integer = 116  'x74; Set Text Color

    Public Const PTOCA_CS_AMI As Integer = 198  'xC6; Absolute Move In-Line
    Public Const PTOCA_CS_AMB As Integer = 210  'xD2; Absolute Move Base-Line
    Public Const PTOCA_CS_RMI As Integer = 200  'xC8; Relative Move In-Line
    Public Const PTOCA_CS_RMB As Integer = 212  'xD4; Relative Move Base-Line
    Public Const PTOCA_CS_TRN As Integer = 218  'xDA; Transparent Data
    Public Const PTOCA_CS_SCFL As Integer = 240 '&HF0; Set Coded Font Local
    Public Const PTOCA_CS_SBI As Integer = 208  '&HD0; Set BaseLine Increment
    Public Const PTOCA_CS_BLN As Integer = 216  '&HD8, Begin a text line
    Public Const PTOCA_CS_DBR As Integer = 230  '&HE6; Draw BaseLine Rule
    Public Const PTOCA_CS_DIR As Integer = 228  '&HE4; Draw InLine Rule
    Public Const PTOCA_CS_USC As Integer = 118  'x76; UnderScore
    Public Const PTOCA_CS_OVS As Integer = 114  'x72; OverStrike
    Public Const PTOCA_CS_RPS As Integer = 238  '&HEE; RepeatString
    Public Const PTOCA_CS_BSU As Integer = 242  '&HF2; BeginSupression

    '00---:---10---:---20---:---30---:---40---:---50---:---60---:---70---:---80---:---90---:--|
    '========================================================
    ' BEGIN IEL File-Specific Code
    '========================================================
    '******************************************************
    'Purpose: Read the triplets of an IEL Begin command and pick
    '         off the referenced names, the object byte offset,
    '         plus any Medium Map related info (name and page number).
    '         Set to default value if not supplied.
    'Inputs 1) byte array buffer holding the IEL Begin command and
    '          its triplets.
    '       2) integer containing the length of the command
    'Outputs 1) ielName - the name of the referenced object
    '        2) beginPageName - the name of the page
    '        3) beginPageGroupName - the name of the page group
    '        4) objByteOffset - the byte offset of the object, if present.
    '        5) objByteCount - the count of bytes of the object, if present.
    '        6) mmName - the name of the Medium Map
    '        7) mmPageNumber - the Medium Map page number
    'Warnings:
    'Updates:
    '******************************************************
    Public Sub AFP_GetIELinfo_Bytes(ByRef fieldData() As Byte, ByVal fieldLength As Integer, ByRef ielName As String, ByRef beginPageName As String, ByRef beginPageGroupName As String, ByRef objByteOffset As Long, ByRef objByteCount As Integer, ByRef mmName As String, ByRef mmPageNumber As Integer)

        '--Temp Vars
        Dim offsetToNextCommand As Integer
        Dim nextTripletLength As Integer
        Dim nextTripletId As Integer
        Dim iCommandTypeX00 As Integer
        Dim tempString As String
        Dim iOffset As Integer

        If fieldData(3) = 211 Then '==XD3 BR
            iOffset = 9
        Else
            iOffset = 8
        End If
        ielName = ""
        beginPageName = ""
        beginPageGroupName = ""
        objByteOffset = 0
        objByteCount = 0
        mmName = ""
        mmPageNumber = 0
        tempString = ""

        Do Until iOffset >= fieldLength

            '--Get next triplet stats
            AFPfield_ReadTriplet_Bytes(fieldData, iOffset, nextTripletId, nextTripletLength)
            If nextTripletLength = 0 Then Exit Do 'last triplet has 0 len

            If (nextTripletId = 2) Then '== X'02'
                AFPtrip_GetFQNinfo_Bytes(fieldData, iOffset, tempString, iCommandTypeX00, 0)

                If (iCommandTypeX00 = 202) Then '==xCA
                    ielName = tempString
                ElseIf (iCommandTypeX00 = 135) Then '==x87
                    beginPageName = tempString
                ElseIf (iCommandTypeX00 = 13) Then '==x0D
                    beginPageGroupName = tempString
                ElseIf (iCommandTypeX00 = 141) Then '==x8D
                    mmName = tempString
                End If

            ElseIf (nextTripletId = MODCA_TRIP_MMP) Then '== X56, Medium Map Page
                Call AFPtrip_GetMMPinfo_Bytes(fieldData, iOffset, mmPageNumber)
            ElseIf (nextTripletId = MODCA_TRIP_OBO) Then '== X2D, Object Offset
                Call AFPtrip_GetOBOinfo_Bytes(fieldData, iOffset, objByteOffset)
            ElseIf (nextTripletId = MODCA_TRIP_OBE) Then '== X57, Object Byte Extent
                Call AFPtrip_GetOBEinfo_Bytes(fieldData, iOffset, objByteCount)

            End If

            '--Adjust (move) to the next command to be read
            iOffset = iOffset + nextTripletLength
        Loop

    End Sub

    '******************************************************
    'Purpose: Remove the char XFF and "@" from a Resource FQN
    '*========================================================
    'Inputs 1) String - raw FQN string
    'Return - trimmed, cleaned FQN name
    '*========================================================
    'Warnings:
    'Updates:
    '******************************************************
    Private Function AFP_TrimResourceName(ByVal strResName As String) As String

        Dim lLen As Integer = VB.Len(strResName)

        If lLen > 1 Then
            If VB.Left(strResName, 2) = New String(VB.Chr(255), 2) Then
                AFP_TrimResourceName = ""
                Exit Function
            End If
        End If
        '--Perform the simple mapping
        strResName = Trim(VB.Replace(Replace(strResName, VB.Chr(255), ""), "@", ""))

        '--Repeat the cleanup
        strResName = Replace(strResName, VB.Chr(255), "")
        strResName = Replace(strResName, "@", "")
        strResName = Trim(strResName)

        AFP_TrimResourceName = strResName
    End Function

    '******************************************************
    'Purpose: Returns the name of the requested PTOCA Command character
    '*========================================================
    'Inputs 1) PTOCA Command Sequence charType #, such as PTOCA_CS_ESC
    'Outputs 1) String for PTOCA Command Mac name, like "ESC"
    '        2) String for PTOCA Command's concept, like Escape"
    '*========================================================
    'Warnings:
    '*========================================================
    'Updates:
    '******************************************************
    '******************************************************
    Public Sub PTOCA_GetContolSequenceExplanation(ByVal ptocaCStype As Integer, ByRef ptoca_MachineCode As String, ByRef ptoca_Explanation As String)
        '--Reset
        ptoca_MachineCode = ""
        ptoca_Explanation = ""

        Select Case ptocaCStype
            Case PTOCA_CS_ESC
                ptoca_Explanation = "Escape Sequence"
                ptoca_MachineCode = "ESC"
            Case PTOCA_CS_STC
                ptoca_Explanation = "Set Text Color"
                ptoca_MachineCode = "STC"
            Case &H80 'x80; Set Extended Text Color
                ptoca_Explanation = "Set Extended Text Color"
                ptoca_MachineCode = "SEC"

            Case PTOCA_CS_AMI
                ptoca_Explanation = "Absolute Move In-Line"
                ptoca_MachineCode = "AMI"
            Case PTOCA_CS_AMB
                ptoca_Explanation = "Absolute Move Base-Line"
                ptoca_MachineCode = "AMB"
            Case PTOCA_CS_RMI
                ptoca_Explanation = "Relative Move In-Line"
                ptoca_MachineCode = "RMI"
            Case PTOCA_CS_RMB
                ptoca_Explanation = "Relative Move Base-Line"
                ptoca_MachineCode = "RMB"
            Case &H78 'x78; Temporary BaseLine Move
                ptoca_Explanation = "Temporary BaseLine Move"
                ptoca_MachineCode = "TBM"
            Case PTOCA_CS_TRN
                ptoca_Explanation = "Transparent Data"
                ptoca_MachineCode = "TRN"
            Case PTOCA_CS_NOP
                ptoca_Explanation = "No Op"
                ptoca_MachineCode = "NOP"
            Case PTOCA_CS_SCFL
                ptoca_Explanation = "Set Coded Font Local"
                ptoca_MachineCode = "SCFL"
            Case PTOCA_CS_SBI
                ptoca_Explanation = "Set BaseLine Increment"
                ptoca_MachineCode = "SBI"
            Case PTOCA_CS_BLN
                ptoca_Explanation = "Begin Line"
                ptoca_MachineCode = "BLN"
            Case &HC0 'xC0; Set InLine Margin
                ptoca_Explanation = "Set InLine Margin"
                ptoca_MachineCode = "SIM"
            Case PTOCA_CS_DBR
                ptoca_Explanation = "Draw BaseLine Rule"
                ptoca_MachineCode = "DBR"
            Case PTOCA_CS_DIR
                ptoca_Explanation = "Draw InLine Rule"
                ptoca_MachineCode = "DIR"
            Case PTOCA_CS_USC
                ptoca_Explanation = "UnderScore"
                ptoca_MachineCode = "USC"
            Case PTOCA_CS_OVS
                ptoca_Explanation = "OverStrike"
                ptoca_MachineCode = "OVS"
            Case &HC2 'xC2; Set InterCharacter Adjustment
                ptoca_Explanation = "Set InterCharacter Adjustment"
                ptoca_MachineCode = "SIA"
            Case PTOCA_CS_SVI
                ptoca_Explanation = "Set Variable Space Char Increment"
                ptoca_MachineCode = "SVI"
            Case &HF6 'xF6; Set Text Orientation
                ptoca_Explanation = "Set Text Orientation"
                ptoca_MachineCode = "STO"
            Case PTOCA_CS_RPS
                ptoca_Explanation = "RepeatString"
                ptoca_MachineCode = "RPS"
            Case PTOCA_CS_BSU
                ptoca_Explanation = "Begin Supression"
                ptoca_MachineCode = "BSU"
            Case PTOCA_CS_ESU
                ptoca_Explanation = "End Supression"
                ptoca_MachineCode = "ESU"
        End Select
    End Sub

    '==================================================
    'Purpose: Return the name of the IOCA Command for
    '         the given command code
    '--------------------------------------------------
    'Inputs:
    '   1) IOCA command code, such as x70 BSG
    '--------------------------------------------------
    'Output:
    '   1)  True if Command recognized; False otherwise.
    '--------------------------------------------------
    'Updates:
    '==================================================
    Public Function IOCA_GetCommandExplanation(ByVal iocaCMDtype As Integer, ByRef ioca_MachineCode As String, ByRef ioca_Explanation As String) As Boolean

        Dim retVal As Boolean = True
        ioca_MachineCode = ""
        ioca_Explanation = ""

        Dim iocaCMDtypeHex As String = ""

        Select Case iocaCMDtype
            Case &H70   '== x70; Begin Segment
                ioca_Explanation = "Begin Segment"
                ioca_MachineCode = "BSG"
            Case &H71  '== x71; End Segment
                ioca_Explanation = "End Segment"
                ioca_MachineCode = "ESG"

            Case &H8C '== x8C; Begin Tile
                ioca_Explanation = "Begin Tile"
                ioca_MachineCode = "BTL"
            Case &H8D '== x8D; End Tile
                ioca_Explanation = "End Tile"
                ioca_MachineCode = "ETL"
            Case &H8E '== x8E; Begin Transparency Mask
                ioca_Explanation = "Begin Transparency Mask"
                ioca_MachineCode = "BTM"
            Case &H8F '== x8F; End Transparency Mask
                ioca_Explanation = "End Transparency Mask"
                ioca_MachineCode = "ETM"
            Case &H91  '== x91; Begin Image Content
                ioca_Explanation = "Begin Image Content"
                ioca_MachineCode = "BIC"
            Case &H93  '== x93; End Image Content
                ioca_Explanation = "End Image Content"
                ioca_MachineCode = "EIC"
            Case &H94  '== x94; Image Size Parameter Command
                ioca_Explanation = "Image Size Parameter"
                ioca_MachineCode = "ISP"
            Case &H95  '== x95; Image Encoding Parameter Command
                ioca_Explanation = "Image Encoding Parameter"
                ioca_MachineCode = "IEP"
            Case &H96  '== x96; IDE Size Parameter
                ioca_Explanation = "IDE Size Parameter"
                ioca_MachineCode = "IBD"
            Case &H97  '== x97; LUT-ID Parameter
                ioca_Explanation = "LUT-ID Parameter"
                ioca_MachineCode = "PID"
            Case &H98  '== x98; Band-Image Parameter
                ioca_Explanation = "Band-Image Parameter"
                ioca_MachineCode = "BIP"
            Case &H9B '== x9B; IDE Structure Parameter
                ioca_Explanation = "IDE Structure Parameter"
                ioca_MachineCode = "PXD"
            Case &H9D '== x9D; Tiling Method
                ioca_Explanation = "Tiling Method"
                ioca_MachineCode = "TIM"
            Case &H9E '== x9E; Tiling Table
                ioca_Explanation = "Tiling Table"
                ioca_MachineCode = "TTL"
            Case &H9F '== x9F; External Algorithm Spec
                ioca_Explanation = "External Algorithm Spec"
                ioca_MachineCode = "EAS"
            Case &HB5  '== xB5; Tile Position
                ioca_Explanation = "Tile Position"
                ioca_MachineCode = "TIP"
            Case &HB6  '== xB6; Tile Size
                ioca_Explanation = "Tile Size"
                ioca_MachineCode = "TIS"
            Case &HB7  '== xB7; Tile SetColor
                ioca_Explanation = "Tile Set Color"
                ioca_MachineCode = "TSC"
            Case &HF6  '== xF6; Set Bi-Level Image Color
                ioca_Explanation = "Set Bi-Level Image Color"
                ioca_MachineCode = "SBC"
            Case &HF7  '== xF7; Set IOCA Function-Set
                ioca_Explanation = "Set IOCA Function-Set"
                ioca_MachineCode = "SFS"
            Case &H92  '== x92, Image Data
                ioca_Explanation = "Image Data"
                ioca_MachineCode = "IPD"
            Case &H9C  '== x9C; Banded Image Data
                ioca_Explanation = "Banded Image Data"
                ioca_MachineCode = "BPD"
            Case &HB8  '== xB8; Include Tile
                ioca_Explanation = "Include Tile"
                ioca_MachineCode = "ITL"
            Case &HBB  '== xBB; Tile TOC
                ioca_Explanation = "Tile TOC"
                ioca_MachineCode = "TTC"
            Case &HCE  '== xCE; Image SubSampling Parameter
                ioca_Explanation = "Image SubSampling Parameter"
                ioca_MachineCode = "ISS"

            Case Else
                iocaCMDtypeHex = Hex(iocaCMDtype)
                If VB.Len(iocaCMDtypeHex) Mod 2 = 1 Then iocaCMDtypeHex = "0" & iocaCMDtypeHex
                iocaCMDtypeHex = "x" & iocaCMDtypeHex
                ioca_Explanation = "Unknown IOCA Command " & iocaCMDtypeHex
                ioca_MachineCode = "???"
                retVal = False
        End Select

        IOCA_GetCommandExplanation = retVal
    End Function

    '==================================================
    'Purpose: Return the name of the GOCA Order for
    '         the given order code
    '--------------------------------------------------
    'Inputs:
    '   1) GOCA order code, such as x70 BSG
    '--------------------------------------------------
    'Output:
    '   1)  True if Order recognized; False otherwise.
    '--------------------------------------------------
    'Updates:
    '==================================================
    Public Function GOCA_GetOrderExplanation(ByVal gocaORDtype As Integer, ByRef goca_MachineCode As String, ByRef goca_Explanation As String) As Boolean

        Dim retVal As Boolean = True
        goca_MachineCode = ""
        goca_Explanation = ""

        Select Case gocaORDtype
            Case &H70   'x70; Begin Segment
                goca_Explanation = "Begin Segment"
                goca_MachineCode = "BSG"
            Case &H0  'x00; No-Op
                goca_Explanation = "No-Op"
                goca_MachineCode = "NOP"
            Case &H1  'x01; Comment
                goca_Explanation = "Comment"
                goca_MachineCode = "COMT"
            Case &H4   'x04; Segment Characterisitics
                goca_Explanation = "Segment Characterisitics"
                goca_MachineCode = "SGCH"
            Case &H8    'x08; Set Pattern Set
                goca_Explanation = "Set Pattern Set"
                goca_MachineCode = "SPS"
            Case &HA    'X0A; Set Color
                goca_Explanation = "Set Color"
                goca_MachineCode = "SCOL"
            Case &HC  'x0C; Set Mix
                goca_Explanation = "Set Mix"
                goca_MachineCode = "SMX"
            Case &HD  'x0D; Set Background Mix
                goca_Explanation = "Set Background Mix"
                goca_MachineCode = "SBMX"
            Case &H11   'x11; Set Fractional Line Width
                goca_Explanation = "Set Fractional Line Width"
                goca_MachineCode = "SFLW"
            Case &H18   'x18; Set Line Type
                goca_Explanation = "Set Line Type"
                goca_MachineCode = "SLT"
            Case &H19   'x19; Set Line Width
                goca_Explanation = "Set Line Width"
                goca_MachineCode = "SLW"
            Case &H21     'x21; Set Current Position
                goca_Explanation = "Set Current Position"
                goca_MachineCode = "SCP"
            Case &H22    'x22; Set Arc Parameters
                goca_Explanation = "Set Arc Parameters"
                goca_MachineCode = "SAP"
            Case &H25    'x25; Set Background Color
                goca_Explanation = "Set Background Color"
                goca_MachineCode = "SBCOL"
            Case &H26  'x26; Set Extended Color
                goca_Explanation = "Set Extended Color"
                goca_MachineCode = "SECOL"
            Case &H28    'x28; Set Pattern Symbol
                goca_Explanation = "Set Pattern Symbol"
                goca_MachineCode = "SPT"
            Case &H29     'x29; Set Marker Symbol
                goca_Explanation = "Set Marker Symbol"
                goca_MachineCode = "SMT"
            Case &H33    'x33; Set Character Cell
                goca_Explanation = "Set Character Cell"
                goca_MachineCode = "SCC"
            Case &H34     'x34; Set Character Angle
                goca_Explanation = "Set Character Angle"
                goca_MachineCode = "SCA"
            Case &H35      'x35; Set Character Sheet
                goca_Explanation = "Set Character Sheet"
                goca_MachineCode = "SCH"
            Case &H37    'x37; Set Marker Cell
                goca_Explanation = "Set Marker Cell"
                goca_MachineCode = "SMC"
            Case &H38     'x38; Set Character Set
                goca_Explanation = "Set Character Set"
                goca_MachineCode = "SCS"
            Case &H39  'x39; Set Character Precision
                goca_Explanation = "Set Character Precision"
                goca_MachineCode = "SCR"
            Case &H3A    'x3A; Set Character Direction
                goca_Explanation = "Set Character Direction"
                goca_MachineCode = "SCD"
            Case &H3B   'x3B; Set Marker Precision
                goca_Explanation = "Set Marker Precision"
                goca_MachineCode = "SMP"
            Case &H3C     'x3C; Set Marker Set
                goca_Explanation = "Set Marker Set"
                goca_MachineCode = "SMS"
            Case &H3E   'x3E; End Prolog
                goca_Explanation = "End Prolog"
                goca_MachineCode = "EPROL"
            Case &H43  'x43; Set Pick Identified
                goca_Explanation = "Set Pick Identified"
                goca_MachineCode = "SPIK"
            Case &H60   'x60; End Area
                goca_Explanation = "End Area"
                goca_MachineCode = "EAR"
            Case &H68   'x68; Begin Area
                goca_Explanation = "Begin Area"
                goca_MachineCode = "BAR"
            Case &H71  'x71; End Segment
                goca_Explanation = "End Segment"
                goca_MachineCode = "ESG"
            Case &H80    'x80; Box at Current Position
                goca_Explanation = "Box at CP"
                goca_MachineCode = "CBOX"
            Case &H81  'x81; Line at CP
                goca_Explanation = "Line at CP"
                goca_MachineCode = "CLINE"
            Case &H82    'x82; Marker at CP
                goca_Explanation = "Marker at CP"
                goca_MachineCode = "CMRK"
            Case &H83   'x83; Character String at CP
                goca_Explanation = "Chatacter String at CP"
                goca_MachineCode = "CCHST"
            Case &H85    'x85; Fillet at Current Position
                goca_Explanation = "Fillet at CP"
                goca_MachineCode = "CFLT"
            Case &H87   'x87; Full Arc at Current Position
                goca_Explanation = "Full Arc at CP"
                goca_MachineCode = "CFARC"
            Case &H91   'x91; Begin Image
                goca_Explanation = "Begin Image at CP"
                goca_MachineCode = "CBIMG"
            Case &H92     'x92; Image Data
                goca_Explanation = "Image Data"
                goca_MachineCode = "IMD"
            Case &H93    'x93; End Image
                goca_Explanation = "End Image"
                goca_MachineCode = "EIMG"
            Case &HA1   'xA1; Relative Line at CP
                goca_Explanation = "Relative Line at CP"
                goca_MachineCode = "CRLINE"
            Case &HA3   'xA3; Partial Arc at Current Position
                goca_Explanation = "Partial Arc at CP"
                goca_MachineCode = "CPARC"
            Case &HB2     'xB2; Set Process Color
                goca_Explanation = "Set Process Color"
                goca_MachineCode = "SPCOL"
            Case &HC0  'xC0; Box
                goca_Explanation = "Box"
                goca_MachineCode = "BOX"
            Case &HC1  'xC1; Line
                goca_Explanation = "Line"
                goca_MachineCode = "LINE"
            Case &HC2   'xC2; Marker
                goca_Explanation = "Marker"
                goca_MachineCode = "MRK"
            Case &HC3 'xC3; Character String
                goca_Explanation = "Character String"
                goca_MachineCode = "CHST"
            Case &HC5   'xC5; Fillet
                goca_Explanation = "Fillet"
                goca_MachineCode = "FLT"
            Case &HC7     'xC7; Full Arc
                goca_Explanation = "Full Arc"
                goca_MachineCode = "FARC"
            Case &HD1    'xD1; Begin Image
                goca_Explanation = "Begin Image"
                goca_MachineCode = "BIMG"
            Case &HE1    'xE1; Relative Line
                goca_Explanation = "Relative Line"
                goca_MachineCode = "RLINE"
            Case &HE3 'xE3; Partial Arc
                goca_Explanation = "Partial Arc"
                goca_MachineCode = "PARC"

            Case Else
                retVal = False
        End Select
        GOCA_GetOrderExplanation = retVal
    End Function

    '******************************************************
    'Purpose: Get the text associating with a PT_NOP command code
    '*========================================================
    'Inputs 1) Array of PT_NOP field content in buffer
    '       2) ZeroBasedPosition of NOP Command Triplet start
    '*========================================================
    'Outputs 1) NOP Text
    '*========================================================
    'Warnings:
    '*========================================================
    'Updates:
    '******************************************************
    Public Sub PTOCA_GetNOPinfo_Bytes(ByRef afpFieldData() As Byte, ByVal nopCSpos As Integer, ByRef nopText As String)

        Dim lenNOP As Integer = afpFieldData(nopCSpos) - 2 'omit length and Command Sequence introducer values
        nopText = Space(lenNOP)

        For ib As Integer = 1 To lenNOP
            Mid(nopText, ib, 1) = Chr(afpFieldData(nopCSpos + 1 + ib))
        Next

    End Sub

    '******************************************************
    'Purpose: Get the information behind the Draw BaseLine Rule
    'Assumes:
    '*========================================================
    'Inputs 1) Raw PTOCA field bytes
    '       2) Zero-based position of the start of the Draw B/L Rule command
    '*========================================================
    'Outputs 1) Rule length
    '        2) Rule width (0 if not supplied)
    '*========================================================
    'Warnings:
    '*========================================================
    'Updates:
    '******************************************************
    Public Sub PTOCA_GetDBRinfo_Bytes(ByRef afpFieldData() As Byte, ByVal dbrCSpos As Integer, ByRef dbrLength As Integer, ByRef dbrWidth As Integer)

        Dim dbrFieldLength As Byte = afpFieldData(dbrCSpos)
        dbrLength = AFP_4BytesToLONG(0, 0, afpFieldData(dbrCSpos + 2), afpFieldData(dbrCSpos + 3), 16, False)
        If dbrFieldLength > 5 Then
            dbrWidth = AFP_4BytesToLONG(0, 0, afpFieldData(dbrCSpos + 4), afpFieldData(dbrCSpos + 5), 16, False)
        Else
            dbrWidth = 0
        End If

    End Sub

    '******************************************************
    'Purpose: Get the information behind the Draw InLine Rule
    'Assumes:
    '*========================================================
    'Inputs 1) Raw PTOCA field bytes
    '       2) Zero-based position of the start of the Draw I/L Rule command
    '*========================================================
    'Outputs 1) Rule length
    '        2) Rule width (0 if not supplied)
    '*========================================================
    'Warnings:
    '*========================================================
    'Updates:
    '******************************************************
    Public Sub PTOCA_GetDIRinfo_Bytes(ByRef afpFieldData() As Byte, ByVal dirCSpos As Integer, ByRef dirLength As Integer, ByRef dirWidth As Integer)

        Dim dirFieldLength As Byte = afpFieldData(dirCSpos)
        dirLength = AFP_4BytesToLONG(0, 0, afpFieldData(dirCSpos + 2), afpFieldData(dirCSpos + 3), 16, False)
        If dirFieldLength > 5 Then
            dirWidth = AFP_4BytesToLONG(0, 0, afpFieldData(dirCSpos + 4), afpFieldData(dirCSpos + 5), 16, False)
        Else
            dirWidth = 0
        End If

    End Sub

    '******************************************************
    'Purpose: Get the Text Foreground info from the Set Extended
    '        Text Color command
    '*========================================================
    'Inputs 1) Array of SEC full command field
    '       2) ZeroBasedPosition of SEC Command Sequence start
    '*========================================================
    'Outputs 1) Retrieved RGB color to set - red (0-255)
    '        2) Retrieved RGB color to set - green (0-255)
    '        3) Retrieved RGB color to set - blue (0-255)
    '        4) SEC Colorspace ID byte
    '        5) SEC color components
    '*========================================================
    'Warnings:
    '*========================================================
    'Updates:
    '******************************************************
    Public Sub PTOCA_GetSECinfo_Bytes(ByRef afpFieldData() As Byte, ByVal secCSpos As Integer, ByRef secRed As Integer, ByRef secGreen As Integer, ByRef secBlue As Integer, Optional ByRef retSECcolorSpaceCode As Integer = 0, Optional ByRef retColorComponent1 As Integer = 0, Optional ByRef retColorComponent2 As Integer = 0, Optional ByRef retColorComponent3 As Integer = 0, Optional ByRef retColorComponent4 As Integer = 0)

        Dim secCommandLength As Integer = afpFieldData(secCSpos)
        Dim secColorSpaceCode As Integer = afpFieldData(secCSpos + 3)
        Dim colorSize1 As Integer = afpFieldData(secCSpos + 8)
        Dim colorSize2 As Integer = afpFieldData(secCSpos + 9)
        Dim colorSize3 As Integer = afpFieldData(secCSpos + 10)
        Dim colorSize4 As Integer = afpFieldData(secCSpos + 11)
        Dim colorComponent1 As Byte = afpFieldData(secCSpos + 12)
        Dim colorComponent2 As Byte = afpFieldData(secCSpos + 13)
        Dim colorComponent3 As Byte = afpFieldData(secCSpos + 14)
        Dim colorComponent4 As Byte = afpFieldData(secCSpos + 15)

        '--Return values
        retColorComponent1 = colorComponent1
        retColorComponent2 = colorComponent2
        retColorComponent3 = colorComponent3
        retColorComponent4 = colorComponent4

        Select Case secColorSpaceCode
            Case 1 'Device Dependent Additive RGB
                secRed = colorComponent1
                secGreen = colorComponent2
                secBlue = colorComponent3
            Case 4 'Device-Dependent Subtractive CMYK
                Call AFP_ColorCMYK2ColorRGB(colorComponent1, colorComponent2, colorComponent3, colorComponent4, secRed, secGreen, secBlue)
            Case 6
            Case 8 'CIELAB: L 0 to 100 is scaled to 0-255, a and b are signed bytes
                Call AFP_ColorCIELAB2ColorRGB(CInt(colorComponent1 * 100 / 255), IIf(colorComponent2 > 127, colorComponent2 - 256, colorComponent2), IIf(colorComponent3 > 127, colorComponent3 - 256, colorComponent3), colorComponent4, secRed, secGreen, secBlue)
            Case 64 'Color code
                Call AFP_ColorCode2ColorRGB(AFP_4BytesToLONG(0, 0, colorComponent1, colorComponent2, 0, False), secRed, secGreen, secBlue)
        End Select

        '--Return value
        retSECcolorSpaceCode = secColorSpaceCode
    End Sub

    '******************************************************
    'Purpose: Get the data behind the given Set BaseLine Increment command
    '*========================================================
    'Inputs 1) Raw PTOCA field bytes
    '       2) Zero-based position of the start of the SBI command in the PTOCA Field
    '*========================================================
    'Outputs 1) Units of Presentation space moved in the baseline increment direction
    '*========================================================
    'Warnings:
    '*========================================================
    'Updates:
    '******************************************************
    Public Sub PTOCA_GetSBIinfo_Bytes(ByRef afpFieldData() As Byte, ByVal sbiCSpos As Integer, ByRef sbiBaselineInc As Integer)

        sbiBaselineInc = AFP_4BytesToLONG(0, 0, afpFieldData(sbiCSpos + 2), afpFieldData(sbiCSpos + 3), 16, False)

    End Sub

    '******************************************************
    'Purpose: Get the data behind the given Set Coded Font Local command
    '*========================================================
    'Inputs 1) Raw PTOCA field bytes
    '       2) Zero-based position of the start of the SCFL command in the PTOCA Field
    '*========================================================
    'Outputs 1) Font Number to be used for subsequent character data
    '*========================================================
    'Warnings:
    '*========================================================
    'Updates:
    '******************************************************
    Public Sub PTOCA_GetSCFLinfo_Bytes(ByRef afpFieldData() As Byte, ByVal scflCSpos As Integer, ByRef scflFontNum As Integer)

        scflFontNum = afpFieldData(scflCSpos + 2)

    End Sub

    '******************************************************
    'Purpose: Creates a new PTOCA Set Extended Text Color CMYK command String
    '*========================================================
    'Inputs 1) 4 subfields of Color data: C, M, Y, K
    'Outputs 2) Created Set Extended Text Color command string
    ' X'1081 00 04 00000000 08080808 CCMMYYKK'
    '*========================================================
    'Warnings:
    '*========================================================
    'Updates:
    '******************************************************
    Public Function PTOCA_BuildCmdString_SetColor_CMYK(ByVal textColorC As Byte, ByVal textColorM As Byte, ByVal textColorY As Byte, ByVal textColorK As Byte) As String

        Dim strStc As String = ""
        strStc &= (VB.Chr(16) & VB.Chr(129) & VB.Chr(0) & VB.Chr(4) & VB.Chr(0) & VB.Chr(0) & VB.Chr(0) & VB.Chr(0))
        strStc &= (VB.Chr(8) & VB.Chr(8) & VB.Chr(8) & VB.Chr(8))
        strStc &= CStr(VB.Chr(textColorC)) & CStr(VB.Chr(textColorM)) & CStr(VB.Chr(textColorY)) & CStr(VB.Chr(textColorK))

        PTOCA_BuildCmdString_SetColor_CMYK = strStc
    End Function

    '******************************************************
    'Purpose: Creates a new PTOCA Set Extended Text Color RGB command String
    '*========================================================
    'Inputs 1) 3 subfields of Color data: R, G, B
    'Outputs 2) Created Set Extended Text Color command string
    ' X'1081 00 01 00000000 08080800 RRGGBB00'
    '*========================================================
    'Warnings:
    '*========================================================
    'Updates:
    '******************************************************
    Public Function PTOCA_BuildCmdString_SetColor_RGB(ByVal textColorR As Byte, ByVal textColorG As Byte, ByVal textColorB As Byte) As String

        Dim strStc As String = ""
        strStc &= (VB.Chr(16) & VB.Chr(129) & VB.Chr(0) & VB.Chr(1) & VB.Chr(0) & VB.Chr(0) & VB.Chr(0) & VB.Chr(0))
        strStc &= (VB.Chr(8) & VB.Chr(8) & VB.Chr(8) & VB.Chr(0))
        strStc &= CStr(VB.Chr(textColorR)) & CStr(VB.Chr(textColorG)) & CStr(VB.Chr(textColorB)) & CStr(VB.Chr(0))

        PTOCA_BuildCmdString_SetColor_RGB = strStc
    End Function

    '******************************************************
    'Purpose: Creates a new PTOCA Set Text Color command String from a color code
    '*========================================================
    'Inputs 1) A 4-byte textMODCAcolorCode color code
    'Outputs 2) Created Set Text Color command string
    '           X'05''75', 2 bytes of Color code, X'01'
    '*========================================================
    'Warnings: NOT WORKING, DO NOT USE. THIS IS AFP code for reference only
    '*========================================================
    'Updates:
    '******************************************************
    Public Function PTOCA_BuildCmdString_SetColor_MODCA(ByVal textMODCAcolorCode As Integer) As String

        Dim strStc As String = ""
        Dim tempA As Byte
        Dim tempB As Byte
        '--Get Bytes 2-3
        Call AFP_4BytesFromLONG(textMODCAcolorCode, 0, 0, tempA, tempB)

        '--Add them
        strStc += VB.Chr(5) & VB.Chr(117) 'Code for STC
        strStc += (VB.Chr(tempA) & VB.Chr(tempB)) 'Color Code
        strStc += VB.Chr(1) 'Color Space ID '= devdepRGB

        PTOCA_BuildCmdString_SetColor_MODCA = strStc
    End Function

    '******************************************************
    'Purpose: Creates a new PTOCA Absolute Move InLine command String
    '*========================================================
    'Inputs 1) An absolute position in the inline direction
    'Outputs 2) Created Absolute Move InLine command string
    ' X'04C7 0000'
    '*========================================================
    'Warnings:
    '*========================================================
    'Updates:
    '******************************************************
    Public Function PTOCA_BuildCmdString_SetILpos(ByVal posIL As Integer) As String

        Dim strAmi As String = ""
        Dim tempA As Byte
        Dim tempB As Byte
        '--Get the 2-byte representation
        Call AFP_4BytesFromLONG(posIL, 0, 0, tempA, tempB)

        '--Add them
        strAmi &= (VB.Chr(4) & VB.Chr(199))
        strAmi &= CStr(VB.Chr(tempA)) & CStr(VB.Chr(tempB))

        PTOCA_BuildCmdString_SetILpos = strAmi
    End Function

    '******************************************************
    'Purpose: Creates a new PTOCA Relative Move InLine command String
    '*========================================================
    'Inputs 1) A relative move amount in the inline direction
    'Outputs 2) Created Relative Move InLine command string
    ' X'04C9 0000'
    '*========================================================
    'Warnings:
    '*========================================================
    'Updates:
    '******************************************************
    Public Function PTOCA_BuildCmdString_RelativeMoveIL(ByVal moveAmt As Integer) As String

        Dim strRgo As String = ""
        Dim tempA As Byte
        Dim tempB As Byte
        '--Get the 2-byte representation
        Call AFP_4BytesFromLONG(moveAmt, 0, 0, tempA, tempB)

        '--Add them
        strRgo &= (VB.Chr(4) & VB.Chr(201))
        strRgo &= CStr(VB.Chr(tempA)) & CStr(VB.Chr(tempB))

        PTOCA_BuildCmdString_RelativeMoveIL = strRgo
    End Function

    '******************************************************
    'Purpose: Build NOP commands holding the given text, split into
    '         segments of at most 253 characters
    '========================================================
    'Inputs: 1) Text that will be split up into multiple NOP
    '           command strings
    'Return - Concatenated string of corresponding NOP commands
    '========================================================
    'Warnings:
    'Updates:
    '******************************************************
    Public Function PTOCA_BuildCmdString_NOP(ByVal nopString As String) As String

        Dim builtString As String = ""
        Dim lenNopSegment As Integer
        For ib As Integer = 1 To VB.Len(nopString) Step 253
            '--Do we need to split the data up?
            lenNopSegment = VB.Len(nopString) - ib + 1
            If lenNopSegment > 253 Then lenNopSegment = 253
            builtString &= VB.Chr(lenNopSegment + 2) & VB.Chr(PTOCA_CS_NOP)
            builtString &= Mid(nopString, ib, lenNopSegment)
        Next

        PTOCA_BuildCmdString_NOP = builtString
    End Function

End Class
