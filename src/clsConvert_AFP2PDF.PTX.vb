' Converts the presentation text inside an AFP text object into PDF text and bar-rule content.
' AFP2PDF_DoBPT2 walks the structured fields from a starting offset. It hands each PTX field to
' AFP2PDF_DoBPT2_PTX2, which decodes the PTOCA control sequences one by one and returns PDF stream
' text built by the drawing helpers. The collected text is then written once, wrapped in
' begin-text and end-text entries. Position, rotation, font, margin, increment and colour live in
' locals owned by AFP2PDF_DoBPT2 and are passed ByRef into every PTX call, and each change is
' mirrored into the shared AFP2PDF_CurrTextState. AFP2PDF_DoBPT_PTX and AFP2PDF_DoBPT_PTX_DBR
' decode the same sequences but draw bar rules straight to the PDF file instead of returning
' strings.
Imports AFPviewer.modFileAPI
Partial Friend Class clsConvert_AFP2PDF

    '=================================================================
    'Subroutine that handles the conversion of AFP PToca within BPT (Type 2 Objects)
    '=================================================================
    Private Sub AFP2PDF_DoBPT2(ByVal afpFieldOffset As Long, _
                                 ByVal originXoffset As Integer, _
                                 ByVal originYoffset As Integer, _
                                 ByRef cachedAFPfonts() As AFPfont, _
                                 ByRef cachedPDFfonts() As PDFfont, _
                                 ByVal cachedFontMAX As Integer, _
                                 ByRef cacheMapIndex() As Integer, _
                                 ByVal mcfAFPfontMaxNum As Integer, _
                                 ByVal mmSupressionID As Integer, _
                                 ByRef bptBytesRead As Long)


        ' Scans fields from afpFieldOffset until the end-of-text field or the end of the file,
        ' then reports the bytes covered in bptBytesRead. For example, an offset of 1000 with a
        ' 200-byte PTX field followed by a 16-byte end field gives 216. Fields other than PTX and
        ' the end field are skipped by their length.
        Dim nxtFieldLen As Integer
        Dim nxtFieldID As Integer
        Dim nxtAddress As Long

        Dim ptxILpos As Integer
        Dim ptxBLpos As Integer
        Dim ptxILrotation As Integer
        Dim ptxBLrotation As Integer
        Dim ptxFontID As Integer
        Dim ptxILmargin As Integer
        Dim ptxBLinc As Integer
        Dim ptxIntercharAdjust As Integer
        Dim ptxColorR As Integer
        Dim ptxColorG As Integer
        Dim ptxColorB As Integer

        Dim tempPTXstr As String

        ' Wipe out text state
        Call AFP2PDF_ClearTextState(AFP2PDF_CurrTextState)

        ' Set to indicate # bytes read
        bptBytesRead = 0


        ' Initialize the elements to "current presentation environment" defaults for this page
        ptxILpos = 0
        ptxBLpos = 0
        ptxILrotation = 0
        ' Baseline rotation starts 90 degrees from the inline rotation of 0 until an STO sequence
        ' changes it.
        ptxBLrotation = 90
        ptxILmargin = 0
        ' The default baseline increment is the vertical resolution divided by 6 with integer
        ' division, so 1440 DPI gives 240 units and 300 DPI gives 50.
        ptxBLinc = AFP2PDF_CurrPageState.pgdDPIy \ 6
        ' 255 is the font ID in effect until an SCFL sequence sets another one.
        ptxFontID = 255
        ptxIntercharAdjust = 0
        ptxColorR = 0
        ptxColorG = 0
        ptxColorB = 0

        ' Reset the text stream state
        AFP2PDF_TextStream_PrevFontID = ""
        ' The previous-run values are reset on every call, so nothing from an earlier text object
        ' carries into this one.
        AFP2PDF_TextStream_PrevFontSize = 0
        AFP2PDF_TextStream_PrevHScale = 0
        AFP2PDF_TextStream_PrevSpaceAdd = 0

        ' Begin search for field
        nxtAddress = afpFieldOffset
        tempPTXstr = ""
        ' nxtAddress always points at the header of the next field to read, and each field's full
        ' length moves it forward.
        Do While nxtAddress <= AFP2PDF_CurrFileState.afpFileSize

            ' Read field info
            Call modAFP.AFPfile_ReadField(AFP2PDF_CurrFileState.afpFileName, nxtAddress, nxtFieldID, nxtFieldLen, AFP2PDF_CurrFileState.afpFileNumber)

            ' The numeric field IDs are compared directly, and only PTX fields produce output.
            If nxtFieldID = 13889179 Then 'PTX - presentation text data

                ' The ptx* locals are passed ByRef, so position, font, rotation, margins and
                ' colour left by one PTX field are where the next PTX field in the same object
                ' starts.
                tempPTXstr = tempPTXstr & _
                AFP2PDF_DoBPT2_PTX2(nxtFieldLen, _
                            nxtAddress, _
                            originXoffset, originYoffset, _
                            cachedAFPfonts, cachedPDFfonts, cachedFontMAX, cacheMapIndex, mcfAFPfontMaxNum, _
                            ptxILpos, ptxBLpos, _
                            ptxILrotation, ptxBLrotation, _
                            ptxFontID, _
                            ptxILmargin, _
                            ptxBLinc, ptxIntercharAdjust, _
                            ptxColorR, ptxColorG, ptxColorB, _
                            mmSupressionID)


            ElseIf nxtFieldID = 13871515 Then 'end of the text object
                ' Record length of field
                nxtAddress = nxtAddress + nxtFieldLen
                ' The address is advanced before leaving the loop so that bptBytesRead includes
                ' the end field; the shared advance below the If is skipped on this path.
                Exit Do
            End If

            ' Record length of field
            nxtAddress = nxtAddress + nxtFieldLen
        Loop


        'Add the PTOCA object to the PDF stream object
        If tempPTXstr <> "" Then
            ' Nothing is written when no PTX field produced content, so an empty object adds no
            ' begin/end text pair to the PDF.
            Dim new_pdfStreamObject As String = ""
            new_pdfStreamObject = modPDF.PDF_BuildStreamEntryEx_Text_BeginText()
            new_pdfStreamObject = new_pdfStreamObject & tempPTXstr
            new_pdfStreamObject = new_pdfStreamObject & modPDF.PDF_BuildStreamEntryEx_Text_EndText()
            ' All PTX output of the object goes out in one write, in the order the control
            ' sequences appeared.
            Call modPDF.PDFwrite_WriteString(AFP2PDF_CurrFileState.pdfFileName, new_pdfStreamObject, AFP2PDF_CurrFileState.pdfFileNumber)
        End If

        ' Set # bytes read
        bptBytesRead = nxtAddress - afpFieldOffset

    End Sub


    '=================================================================
    'Helper function used to interpret PTX control sequences within AFP2PDF
    '=================================================================
    Private Sub AFP2PDF_DoBPT_PTX(ByVal afpFieldLength As Integer, _
                                        ByVal afpFieldOffset As Long, _
                                        ByVal originXoffset As Integer, _
                                        ByVal originYoffset As Integer, _
                                        ByRef cachedAFPfonts() As AFPfont, _
                                        ByRef cachedPDFfonts() As PDFfont, _
                                        ByVal cachedFontMAX As Integer, _
                                        ByRef cacheMapIndex() As Integer, _
                                        ByVal mcfAFPfontMaxNum As Integer, _
                                        ByRef ptxILpos As Integer, _
                                        ByRef ptxBLpos As Integer, _
                                        ByRef ptxILrotation As Integer, _
                                        ByRef ptxBLrotation As Integer, _
                                        ByRef ptxFontID As Integer, _
                                        ByRef ptxILmargin As Integer, _
                                        ByRef ptxBLinc As Integer, _
                                        ByRef ptxIntercharAdjust As Integer, _
                                        ByRef ptxColorR As Integer, _
                                        ByRef ptxColorG As Integer, _
                                        ByRef ptxColorB As Integer, _
                                        ByVal mmSupressionID As Integer, _
                                        ByRef retAdvanceNumBytes As Integer)

        ' Decodes one PTX field, which may be continued across segments, into text-state changes
        ' and drawing calls. Rules are drawn immediately through AFP2PDF_DoBPT_PTX_DBR and text
        ' through AFP2PDF_DoBPT_PTX_TRN rather than being returned. retAdvanceNumBytes tells the
        ' caller how many file bytes the field used.
        Dim buffer() As Byte
        Dim offsetByte As Integer
        Dim controlSeqCode As Integer
        Dim ctrlseqLen As Integer
        Dim BSUmmID As Integer
        Dim relMoveInc As Integer

        Dim bptLen As Integer        'BPT control sequence len
        Dim ptxDataLen As Integer    'Control Sequence maximum offset plus ctrlseqLen

        Dim IntelliTX As Integer
        Dim dirORGvert As Integer, dirORGhorz As Integer
        Dim trnDATA() As Byte
        Dim trnDATAlen As Integer

        Dim OScharVal As Integer
        Dim OSenable As Boolean
        Dim OSmarginEnable As Boolean
        Dim OSBypassAMI As Boolean
        Dim OSBypassSpace As Boolean

        Dim ULenable As Boolean
        Dim ULmarginEnable As Boolean
        Dim ULBypassAMI As Boolean
        Dim ULBypassSpace As Boolean

        Dim VarSpaceInc As Integer
        Dim ColorSpaceName As String

        Dim pX As Integer, pY As Integer    'Temporary cache for holding converted X and Y during StartText Operator processing


        ' VarSpaceInc stays 65535 until an SVI sequence sets it, and it is passed unchanged to the
        ' text handler.
        ColorSpaceName = ""
        VarSpaceInc = &HFFFF
        ReDim trnDATA(0)

        'Read bytes from offset
        ReDim buffer(0 To afpFieldLength - 1)
        Call FileNum_Binary_GetBytes(AFP2PDF_CurrFileState.afpFileNumber, afpFieldOffset, -1, buffer)
        ' Control sequences begin at offset 9 when byte 3 is &HD3 and at offset 8 otherwise.
        If buffer(3) = &HD3 Then offsetByte = &H9 Else offsetByte = &H8

        'Read PTX control sequence data by handling concatenation
        BSUmmID = 0
        ' The segmented reader gets the buffer. After this call, bptLen is treated as the usable
        ' length of buffer and ptxDataLen is returned to the caller as retAdvanceNumBytes.
        ReDim buffer(0)
        ptxDataLen = 0
        Call modAFP.AFPfile_ReadFieldData_Segmented("", afpFieldOffset, buffer, bptLen, 0, ptxDataLen, AFP2PDF_CurrFileState.afpFileNumber)

        offsetByte = 0 'reset to 0 offset since the new buffer is SF struct alligned
        afpFieldLength = bptLen
        retAdvanceNumBytes = ptxDataLen

        ' The loop runs while at least two bytes remain. Each pass reads the code and length at
        ' offsetByte, the handler parses from that same offset, and the cursor then moves by
        ' ctrlseqLen whatever the handler did.
        Do While offsetByte < afpFieldLength - 1
            'Call sub to read next control sequence
            Call modAFP.AFPfield_ReadControlSequence_Bytes(buffer, offsetByte, _
                                                    controlSeqCode, ctrlseqLen)
            'Select action per control sequence code
            Select Case controlSeqCode

                Case &HF2 'BSU
                    Call modAFP.PTOCA_GetBSUinfo_Bytes(buffer, offsetByte, BSUmmID)
                    ' Requiring BSUmmID > 0 means an ID of 0 never turns on suppression, even when
                    ' mmSupressionID is also 0. Nothing in these methods turns suppression off
                    ' again after it is set.
                    If BSUmmID > 0 And BSUmmID = mmSupressionID Then
                        AFP2PDF_CurrTextState.SupressionEnabled = True
                    End If
                Case &HC6 'AMI
                    'NEW POSTION - ABSOLUTE IN-LINE
                    Call modAFP.PTOCA_GetAMIinfo_Bytes(buffer, offsetByte, ptxILpos)
                    ' Every position change is copied into AFP2PDF_CurrTextState so the shared
                    ' state matches the locals that the drawing calls receive.
                    AFP2PDF_CurrTextState.ILpos = ptxILpos
                Case &HD2 'AMB
                    'NEW POSTION - ABSOLUTE BASE-LINE
                    Call modAFP.PTOCA_GetAMBinfo_Bytes(buffer, offsetByte, ptxBLpos)
                    AFP2PDF_CurrTextState.BLpos = ptxBLpos
                Case &HC8 'RMI
                    'NEW POSITION - RELATIVE IN-LINE
                    Call modAFP.PTOCA_GetRMIinfo_Bytes(buffer, offsetByte, relMoveInc)
                    ' Relative moves add to the current value; for example, ILpos 100 with an
                    ' increment of -20 gives 80.
                    ptxILpos = ptxILpos + relMoveInc
                    AFP2PDF_CurrTextState.ILpos = ptxILpos
                Case &HD4 'RMB
                    'NEW POSITION - RELATIVE BASE-LINE
                    Call modAFP.PTOCA_GetRMBinfo_Bytes(buffer, offsetByte, relMoveInc)
                    ' Relative baseline moves add the signed increment to the current baseline,
                    ' the same way RMI does for the inline position.
                    ptxBLpos = ptxBLpos + relMoveInc
                    AFP2PDF_CurrTextState.BLpos = ptxBLpos
                Case &HF6 'STO
                    'SET TEXT ORIENTATION
                    'Convert from IB to XY w/ current rotation
                    Call modAFP.AFPcoordinate_GetXYfromIB(ptxILpos, ptxBLpos, ptxILrotation, ptxBLrotation, AFP2PDF_CurrPageState.pgdWidth, AFP2PDF_CurrPageState.pgdHeight, pX, pY)
                    'Set new rotation then convert back from XY to IB with new rotation
                    Call modAFP.PTOCA_GetSTOinfo_Bytes(buffer, offsetByte, ptxILrotation, ptxBLrotation)
                    ' pX,pY were computed with the old rotation and are now converted back with
                    ' the new one. The physical point on the page stays the same while its inline
                    ' and baseline coordinates are re-expressed for the new orientation.
                    Call modAFP.AFPcoordinate_GetIBfromXY(pX, pY, ptxILrotation, ptxBLrotation, AFP2PDF_CurrPageState.pgdWidth, AFP2PDF_CurrPageState.pgdHeight, ptxILpos, ptxBLpos)
                    'Update text state
                    AFP2PDF_CurrTextState.ILRotation = ptxILrotation
                    AFP2PDF_CurrTextState.BLrotation = ptxBLrotation
                Case &HF0 'SCFL
                    'SET CODED FONT LOCAL
                    Call modAFP.PTOCA_GetSCFLinfo_Bytes(buffer, offsetByte, ptxFontID)
                    ' The font ID is only recorded here; it takes effect when later TRN or RPS
                    ' sequences pass ptxFontID to the text handler.
                    AFP2PDF_CurrTextState.FontNumber = ptxFontID
                Case &HC0 'SIM
                    'SET INTER-LINE MARGIN
                    Call modAFP.PTOCA_GetSIMinfo_Bytes(buffer, offsetByte, ptxILmargin)
                    AFP2PDF_CurrTextState.ILmargin = ptxILmargin
                Case &HD0 'SBI
                    'SET BASE-LINE INCREMENT
                    Call modAFP.PTOCA_GetSBIinfo_Bytes(buffer, offsetByte, ptxBLinc)
                    AFP2PDF_CurrTextState.BLincrement = ptxBLinc
                Case &HD8 'BRI
                    'BASELINE RETURN
                    ptxILpos = ptxILmargin
                    ' With the line above, a baseline return moves the inline position back to the
                    ' SIM margin and the baseline forward by the SBI increment. For example,
                    ' margin 50, BLpos 400 and increment 240 give ILpos 50 and BLpos 640.
                    ptxBLpos = ptxBLpos + ptxBLinc
                    AFP2PDF_CurrTextState.ILpos = ptxILpos
                    AFP2PDF_CurrTextState.BLpos = ptxBLpos
                Case &H74 'STC
                    'SET TEXT COLOR
                    Call modAFP.PTOCA_GetSTCinfo_Bytes(buffer, offsetByte, ptxColorR, ptxColorG, ptxColorB, ColorSpaceName)

                    'Use the spot brown color when one is defined
                    If ColorSpaceName = "BROWN" Then
                        ' When the colour space is BROWN and a spotBrown colour is configured, its
                        ' RGB replaces the parsed values. Without one, the parsed values are kept.
                        If Not IsNothing(AFP2PDF_CurrFileState.spotBrown) Then
                            ptxColorR = AFP2PDF_CurrFileState.spotBrown.R
                            ptxColorG = AFP2PDF_CurrFileState.spotBrown.G
                            ptxColorB = AFP2PDF_CurrFileState.spotBrown.B
                        End If
                    End If

                    'Default UNKNOWN or missing color spaces
                    If ColorSpaceName = "UNKNOWN" Or ColorSpaceName = "" Then
                        ' An UNKNOWN or empty colour-space name replaces the parsed RGB with the
                        ' fixed values 100, 125, 100. This check runs after the BROWN check, and
                        ' the two names never overlap.
                        ptxColorR = 100
                        ptxColorG = 125
                        ptxColorB = 100
                    End If
                    ' VB's RGB packs the three components into a single integer, red in the low
                    ' byte, for the shared text state. The separate ptxColor values are what the
                    ' drawing calls receive.
                    AFP2PDF_CurrTextState.ColorRGB = RGB(ptxColorR, ptxColorG, ptxColorB)
                Case &H80 'SEC
                    'SET EXTENDED COLOR
                    Call modAFP.PTOCA_GetSECinfo_Bytes(buffer, offsetByte, ptxColorR, ptxColorG, ptxColorB, 0, 0, 0, 0, 0)
                    ' The trailing zeros fill the parser's remaining arguments; only the RGB
                    ' values are used here.
                    AFP2PDF_CurrTextState.ColorRGB = RGB(ptxColorR, ptxColorG, ptxColorB)
                Case &HC2 'SIA
                    'SET INTERCHARACTER ADJUSTMENT
                    Call modAFP.PTOCA_GetSIAinfo_Bytes(buffer, offsetByte, ptxIntercharAdjust)
                    AFP2PDF_CurrTextState.CharIncAdjust = ptxIntercharAdjust
                Case &HC4 'SVI
                    'SET VARIABLE SPACE CHARACTER INCREMENT
                    Call modAFP.PTOCA_GetSVIinfo_Bytes(buffer, offsetByte, VarSpaceInc)
                    ' VarSpaceInc is local to this call, so each PTX field starts again at 65535
                    ' unless it contains its own SVI.
                    AFP2PDF_CurrTextState.VarSpaceInc = VarSpaceInc
                Case &H76 'USC
                    'BEGIN UNDERSCORE
                    Call modAFP.PTOCA_GetUSCinfo_Bytes(buffer, offsetByte, ULenable, ULmarginEnable, ULBypassAMI, ULBypassSpace)
                    AFP2PDF_CurrTextState.UL_BypassAMI = ULBypassAMI
                    AFP2PDF_CurrTextState.UL_BypassRMI = ULmarginEnable
                    AFP2PDF_CurrTextState.UL_BypassSpace = ULBypassSpace
                    AFP2PDF_CurrTextState.UL_Enabled = ULenable
                Case &H72 'OVS
                    ' As with underscore, only OSenable reaches the text handler; the character
                    ' value and bypass flags are stored in the shared state.
                    Call modAFP.PTOCA_GetOVSinfo_Bytes(buffer, offsetByte, OScharVal, OSenable, OSmarginEnable, OSBypassAMI, OSBypassSpace)
                    AFP2PDF_CurrTextState.OS_BypassAMI = OSBypassAMI
                    AFP2PDF_CurrTextState.OS_BypassRMI = OSmarginEnable
                    AFP2PDF_CurrTextState.OS_BypassSpace = OSBypassSpace
                    AFP2PDF_CurrTextState.OS_CharVal = OScharVal
                    AFP2PDF_CurrTextState.OS_Enabled = OSenable
                Case &HE4 'DIR
                    'DRAW ITALIC RULE
                    Call modAFP.PTOCA_GetDIRinfo_Bytes(buffer, offsetByte, dirORGvert, dirORGhorz)
                    ' The two values parsed from the DIR sequence are passed along with the
                    ' current position, rotation, colour and origin offsets.
                    Call AFP2PDF_DoBPT_PTX_DIR(dirORGvert, dirORGhorz, ptxILpos, ptxBLpos, ptxILrotation, ptxBLrotation, ptxColorR, ptxColorG, ptxColorB, originXoffset, originYoffset)
                Case &HE6 'DBR
                    'DRAW BAR RULE
                    Call modAFP.PTOCA_GetDBRinfo_Bytes(buffer, offsetByte, dirORGvert, dirORGhorz)
                    ' The first parsed value goes in as the rule length and the second as the rule
                    ' width, and the rectangle is written to the PDF at once.
                    Call AFP2PDF_DoBPT_PTX_DBR(dirORGvert, dirORGhorz, ptxILpos, ptxBLpos, ptxILrotation, ptxBLrotation, ptxColorR, ptxColorG, ptxColorB, originXoffset, originYoffset)
                Case &HDA 'TRN
                    'TRANSPARENT DATA
                    Call modAFP.PTOCA_GetTRNinfo_Bytes(buffer, offsetByte, trnDATA, trnDATAlen)

                    ' Plain TRN data is drawn with 0 as the last argument; only RPS passes a
                    ' parsed IntelliTX value.
                    Call AFP2PDF_DoBPT_PTX_TRN(ptxILpos, ptxBLpos, ptxILrotation, ptxBLrotation, ptxFontID, trnDATA, trnDATAlen, ptxColorR, ptxColorG, ptxColorB, originXoffset, originYoffset,
                                               cachedAFPfonts, cachedPDFfonts, cachedFontMAX, cacheMapIndex, mcfAFPfontMaxNum, ULenable, OSenable, ptxIntercharAdjust, VarSpaceInc, 0)

                Case &HEE 'RPS
                    'REPEATING STRING OF CHARACTERS
                    IntelliTX = 0
                    ' IntelliTX is reset before each RPS so the parser starts from 0 and no value
                    ' from an earlier RPS is reused.
                    Call modAFP.PTOCA_GetRPSinfo_Bytes(buffer, offsetByte, trnDATA, trnDATAlen, IntelliTX)
                    Call AFP2PDF_DoBPT_PTX_TRN(ptxILpos, ptxBLpos, ptxILrotation, ptxBLrotation, ptxFontID, trnDATA, trnDATAlen, ptxColorR, ptxColorG, ptxColorB, originXoffset, originYoffset,
                                               cachedAFPfonts, cachedPDFfonts, cachedFontMAX, cacheMapIndex, mcfAFPfontMaxNum, ULenable, OSenable, ptxIntercharAdjust, VarSpaceInc, IntelliTX)
                ' Sequences not listed here are ignored but still skipped by their length.
                Case Else
            End Select
            'Increment to next control sequence
            offsetByte = offsetByte + ctrlseqLen
        Loop
    End Sub

    '=========================================================================
    '=========Modified version of helper function AFP2PDF_DoBPT_PTX ==========
    '=========================================================================
    Private Function AFP2PDF_DoBPT2_PTX2(ByVal afpFieldLength As Integer, _
                                        ByVal afpFieldOffset As Long, _
                                        ByVal originXoffset As Integer, _
                                        ByVal originYoffset As Integer, _
                                        ByRef cachedAFPfonts() As AFPfont, _
                                        ByRef cachedPDFfonts() As PDFfont, _
                                        ByVal cachedFontMAX As Integer, _
                                        ByRef cacheMapIndex() As Integer, _
                                        ByVal mcfAFPfontMaxNum As Integer, _
                                        ByRef ptxILpos As Integer, _
                                        ByRef ptxBLpos As Integer, _
                                        ByRef ptxILrotation As Integer, _
                                        ByRef ptxBLrotation As Integer, _
                                        ByRef ptxFontID As Integer, _
                                        ByRef ptxILmargin As Integer, _
                                        ByRef ptxBLinc As Integer, _
                                        ByRef ptxIntercharAdjust As Integer, _
                                        ByRef ptxColorR As Integer, _
                                        ByRef ptxColorG As Integer, _
                                        ByRef ptxColorB As Integer, _
                                        ByVal mmSupressionID As Integer) As String

        ' Decodes the control sequences of a single PTX field and returns the PDF stream text they
        ' produce. Text comes from AFP2PDF_DoBPT2_PTX2_TRN2, italic rules from
        ' AFP2PDF_DoBPT2_PTX2_DIR2 and bar rules from AFP2PDF_DoBPT2_PTX2_DBR2, appended in the
        ' order the sequences appear. Only the bytes of this field are read (afpFieldLength from
        ' the field header), and the caller wraps the result in begin/end text.
        Dim buffer() As Byte
        Dim offsetByte As Integer
        Dim controlSeqCode As Integer
        Dim ctrlseqLen As Integer
        Dim BSUmmID As Integer
        Dim relMoveInc As Integer

        Dim ptxDataOffset As Integer  'Current read offset

        Dim IntelliTX As Integer
        Dim dirORGvert As Integer, dirORGhorz As Integer
        Dim trnDATA() As Byte
        Dim trnDATAlen As Integer

        Dim OScharVal As Integer
        Dim OSenable As Boolean
        Dim OSmarginEnable As Boolean
        Dim OSBypassAMI As Boolean
        Dim OSBypassSpace As Boolean

        Dim ULenable As Boolean
        Dim ULmarginEnable As Boolean
        Dim ULBypassAMI As Boolean
        Dim ULBypassSpace As Boolean

        Dim VarSpaceInc As Integer
        Dim ColorSpaceName As String

        Dim pX As Integer, pY As Integer    'Temporary cache for holding converted X and Y during StartText Operator processing

        Dim rtString As String = ""

        ColorSpaceName = ""
        VarSpaceInc = &HFFFF
        ReDim trnDATA(0)

        'Read bytes from offset
        ReDim buffer(0 To afpFieldLength - 1)
        Call FileNum_Binary_GetBytes(AFP2PDF_CurrFileState.afpFileNumber, afpFieldOffset, -1, buffer)
        ' The field header decides where the sequences start: offset 9 when byte 3 is &HD3,
        ' otherwise 8.
        If buffer(3) = &HD3 Then offsetByte = &H9 Else offsetByte = &H8

        ' ptxDataOffset is the read cursor for the whole loop. Each parser reads from it, and it
        ' moves only by ctrlseqLen.
        ptxDataOffset = offsetByte

        ' Parsing stops when fewer than two bytes remain in the field, so one trailing byte is
        ' never read as a sequence.
        Do While ptxDataOffset < afpFieldLength - 1
            'Call sub to read each control sequence one by one
            Call modAFP.AFPfield_ReadControlSequence_Bytes(buffer, ptxDataOffset, _
                                                    controlSeqCode, ctrlseqLen)
            'Select action per control sequence code
            Select Case controlSeqCode
                Case &HF2 'BSU
                    Call modAFP.PTOCA_GetBSUinfo_Bytes(buffer, ptxDataOffset, BSUmmID)
                    ' A zero BSU ID never enables suppression. Once enabled, it makes the rule
                    ' builders return empty strings for the rest of the object.
                    If BSUmmID > 0 And BSUmmID = mmSupressionID Then
                        AFP2PDF_CurrTextState.SupressionEnabled = True
                    End If
                Case &HC6 'AMI
                    Call modAFP.PTOCA_GetAMIinfo_Bytes(buffer, ptxDataOffset, ptxILpos)
                    AFP2PDF_CurrTextState.ILpos = ptxILpos
                Case &HD2 'AMB
                    Call modAFP.PTOCA_GetAMBinfo_Bytes(buffer, ptxDataOffset, ptxBLpos)
                    AFP2PDF_CurrTextState.BLpos = ptxBLpos
                Case &HC8 'RMI
                    Call modAFP.PTOCA_GetRMIinfo_Bytes(buffer, ptxDataOffset, relMoveInc)
                    ' The relative inline move is added to the position carried ByRef from the
                    ' caller, so it builds on earlier PTX fields of the same object.
                    ptxILpos = ptxILpos + relMoveInc
                    AFP2PDF_CurrTextState.ILpos = ptxILpos
                Case &HD4 'RMB
                    Call modAFP.PTOCA_GetRMBinfo_Bytes(buffer, ptxDataOffset, relMoveInc)
                    ptxBLpos = ptxBLpos + relMoveInc
                    AFP2PDF_CurrTextState.BLpos = ptxBLpos
                Case &HF6 'STO
                    'Convert from IB to XY w/ current rotation
                    Call modAFP.AFPcoordinate_GetXYfromIB(ptxILpos, ptxBLpos, ptxILrotation, ptxBLrotation, AFP2PDF_CurrPageState.pgdWidth, AFP2PDF_CurrPageState.pgdHeight, pX, pY)
                    'Set new rotation then convert back from XY to IB with new rotation
                    Call modAFP.PTOCA_GetSTOinfo_Bytes(buffer, ptxDataOffset, ptxILrotation, ptxBLrotation)
                    ' Re-expressing the position after the rotation changes keeps later relative
                    ' moves and text anchored at the same physical point.
                    Call modAFP.AFPcoordinate_GetIBfromXY(pX, pY, ptxILrotation, ptxBLrotation, AFP2PDF_CurrPageState.pgdWidth, AFP2PDF_CurrPageState.pgdHeight, ptxILpos, ptxBLpos)
                    AFP2PDF_CurrTextState.ILRotation = ptxILrotation
                    AFP2PDF_CurrTextState.BLrotation = ptxBLrotation
                Case &HF0 'SCFL
                    Call modAFP.PTOCA_GetSCFLinfo_Bytes(buffer, ptxDataOffset, ptxFontID)
                    AFP2PDF_CurrTextState.FontNumber = ptxFontID
                Case &HC0 'SIM
                    Call modAFP.PTOCA_GetSIMinfo_Bytes(buffer, ptxDataOffset, ptxILmargin)
                    AFP2PDF_CurrTextState.ILmargin = ptxILmargin
                Case &HD0 'SBI
                    Call modAFP.PTOCA_GetSBIinfo_Bytes(buffer, ptxDataOffset, ptxBLinc)
                    AFP2PDF_CurrTextState.BLincrement = ptxBLinc
                Case &HD8 'BRI
                    ' Baseline return uses the margin and increment from the caller's ByRef
                    ' locals, so SIM or SBI values set in an earlier PTX field still apply.
                    ptxILpos = ptxILmargin
                    ptxBLpos = ptxBLpos + ptxBLinc
                    AFP2PDF_CurrTextState.ILpos = ptxILpos
                    AFP2PDF_CurrTextState.BLpos = ptxBLpos
                Case &H74 'STC
                    ' No spot-colour substitution is made here. A BROWN colour space keeps the
                    ' parsed RGB, and only UNKNOWN or empty names fall back to the fixed values.
                    Call modAFP.PTOCA_GetSTCinfo_Bytes(buffer, ptxDataOffset, ptxColorR, ptxColorG, ptxColorB, ColorSpaceName)

                    'Default UNKNOWN or missing color spaces
                    If ColorSpaceName = "UNKNOWN" Or ColorSpaceName = "" Then
                        ptxColorR = 100
                        ptxColorG = 125
                        ptxColorB = 100
                    End If
                    AFP2PDF_CurrTextState.ColorRGB = RGB(ptxColorR, ptxColorG, ptxColorB)
                Case &H80 'SEC
                    Call modAFP.PTOCA_GetSECinfo_Bytes(buffer, ptxDataOffset, ptxColorR, ptxColorG, ptxColorB, 0, 0, 0, 0, 0)
                    AFP2PDF_CurrTextState.ColorRGB = RGB(ptxColorR, ptxColorG, ptxColorB)
                Case &HC2 'SIA
                    Call modAFP.PTOCA_GetSIAinfo_Bytes(buffer, ptxDataOffset, ptxIntercharAdjust)
                    AFP2PDF_CurrTextState.CharIncAdjust = ptxIntercharAdjust
                Case &HC4 'SVI
                    Call modAFP.PTOCA_GetSVIinfo_Bytes(buffer, ptxDataOffset, VarSpaceInc)
                    AFP2PDF_CurrTextState.VarSpaceInc = VarSpaceInc
                Case &H76 'USC
                    Call modAFP.PTOCA_GetUSCinfo_Bytes(buffer, ptxDataOffset, ULenable, ULmarginEnable, ULBypassAMI, ULBypassSpace)
                    AFP2PDF_CurrTextState.UL_BypassAMI = ULBypassAMI
                    AFP2PDF_CurrTextState.UL_BypassRMI = ULmarginEnable
                    AFP2PDF_CurrTextState.UL_BypassSpace = ULBypassSpace
                    AFP2PDF_CurrTextState.UL_Enabled = ULenable
                Case &H72 'OVS
                    Call modAFP.PTOCA_GetOVSinfo_Bytes(buffer, ptxDataOffset, OScharVal, OSenable, OSmarginEnable, OSBypassAMI, OSBypassSpace)
                    AFP2PDF_CurrTextState.OS_BypassAMI = OSBypassAMI
                    AFP2PDF_CurrTextState.OS_BypassRMI = OSmarginEnable
                    AFP2PDF_CurrTextState.OS_BypassSpace = OSBypassSpace
                    AFP2PDF_CurrTextState.OS_CharVal = OScharVal
                    AFP2PDF_CurrTextState.OS_Enabled = OSenable
                Case &HE4 'DIR
                    'DRAW ITALIC RULE
                    Call modAFP.PTOCA_GetDIRinfo_Bytes(buffer, ptxDataOffset, dirORGvert, dirORGhorz)
                    ' Each drawing helper returns PDF stream text, which is appended to rtString
                    ' in sequence order so rules and text keep their relative drawing order.
                    rtString = rtString & AFP2PDF_DoBPT2_PTX2_DIR2(dirORGvert, dirORGhorz, ptxILpos, ptxBLpos, ptxILrotation, ptxBLrotation, ptxColorR, ptxColorG, ptxColorB, originXoffset, originYoffset)
                Case &HE6 'DBR
                    'DRAW BAR RULE
                    Call modAFP.PTOCA_GetDBRinfo_Bytes(buffer, ptxDataOffset, dirORGvert, dirORGhorz)
                    ' The first DBR value is used as the rule length and the second as the width,
                    ' matching the parameter order of AFP2PDF_DoBPT2_PTX2_DBR2.
                    rtString = rtString & AFP2PDF_DoBPT2_PTX2_DBR2(dirORGvert, dirORGhorz, ptxILpos, ptxBLpos, ptxILrotation, ptxBLrotation, ptxColorR, ptxColorG, ptxColorB, originXoffset, originYoffset)
                Case &HDA 'TRN
                    Call modAFP.PTOCA_GetTRNinfo_Bytes(buffer, ptxDataOffset, trnDATA, trnDATAlen)
                    ' ULenable, OSenable and VarSpaceInc are locals, so a PTX field without its
                    ' own USC, OVS or SVI passes False, False and 65535 here.
                    rtString = rtString & AFP2PDF_DoBPT2_PTX2_TRN2(ptxILpos, ptxBLpos, ptxILrotation, ptxBLrotation, ptxFontID, trnDATA, trnDATAlen, ptxColorR, ptxColorG, ptxColorB, originXoffset, originYoffset, cachedAFPfonts, cachedPDFfonts, cachedFontMAX, cacheMapIndex, mcfAFPfontMaxNum, ULenable, OSenable, ptxIntercharAdjust, VarSpaceInc, 0)
                Case &HEE 'RPS
                    IntelliTX = 0
                    Call modAFP.PTOCA_GetRPSinfo_Bytes(buffer, ptxDataOffset, trnDATA, trnDATAlen, IntelliTX)
                    ' An RPS is rendered through the same text builder as TRN, with the parsed
                    ' IntelliTX as the last argument instead of 0.
                    rtString = rtString & AFP2PDF_DoBPT2_PTX2_TRN2(ptxILpos, ptxBLpos, ptxILrotation, ptxBLrotation, ptxFontID, trnDATA, trnDATAlen, ptxColorR, ptxColorG, ptxColorB, originXoffset, originYoffset, cachedAFPfonts, cachedPDFfonts, cachedFontMAX, cacheMapIndex, mcfAFPfontMaxNum, ULenable, OSenable, ptxIntercharAdjust, VarSpaceInc, IntelliTX)
            End Select
            'Increment to next control sequence
            ptxDataOffset = ptxDataOffset + ctrlseqLen
        Loop
        ' This returns an empty string when the field holds no drawing sequences or when
        ' suppression is active for every rule and the text builder adds nothing.
        Return rtString

    End Function

    '========= Draws a bar rule directly to the PDF page ========
    Private Sub AFP2PDF_DoBPT_PTX_DBR(ByVal dbrRuleLength As Integer, _
                                      ByVal dbrRuleWidth As Integer, _
                                      ByVal ptxILpos As Integer, _
                                      ByVal ptxBLpos As Integer, _
                                      ByVal ptxILrotation As Integer, _
                                      ByVal ptxBLrotation As Integer, _
                                      ByVal ptxColorR As Integer, _
                                      ByVal ptxColorG As Integer, _
                                      ByVal ptxColorB As Integer, _
                                      ByVal originXoffset As Integer, _
                                      ByVal originYoffset As Integer)

        ' Draws a bar rule straight into the PDF file as a filled rectangle. It exits without
        ' drawing when suppression is enabled. The rule is placed from the current inline/baseline
        ' position, rotation, rule length and width, then scaled from AFP units to PDF points.
        Dim pIX As Integer, pBY As Integer
        Dim imgX As Double, imgY As Double, imgCX As Double, imgCY As Double
        Dim pX1 As Integer, pY1 As Integer, pX2 As Integer, pY2 As Integer
        Dim scaleX As Double, scaleY As Double

        'Display drawing
        If AFP2PDF_CurrTextState.SupressionEnabled Then Exit Sub

        'Convert coordinates to PDF units
        Call modAFP.AFPcoordinate_GetXYfromIB(ptxILpos, ptxBLpos, ptxILrotation, ptxBLrotation, AFP2PDF_CurrPageState.pgdWidth, AFP2PDF_CurrPageState.pgdHeight, pIX, pBY)
        ' The current position is first turned into page X,Y. From that point, the page size, the
        ' rotations and the rule length and width, the call returns the corners (pX1,pY1) and
        ' (pX2,pY2).
        Call modAFP.AFP_GetDBRrect(pIX, pBY, AFP2PDF_CurrPageState.pgdWidth, AFP2PDF_CurrPageState.pgdHeight, ptxILrotation, ptxBLrotation, dbrRuleLength, dbrRuleWidth, pX1, pY1, pX2, pY2)
        ' PDF uses 72 points per inch, so at 1440 DPI the scale is 0.05 and 1000 units become 50
        ' points.
        scaleX = 72 / AFP2PDF_CurrPageState.pgdDPIx
        ' With equal resolutions the horizontal scale is reused; otherwise the vertical scale is
        ' computed from the vertical DPI.
        If AFP2PDF_CurrPageState.pgdDPIx = AFP2PDF_CurrPageState.pgdDPIy Then
            scaleY = scaleX
        Else
            scaleY = 72 / AFP2PDF_CurrPageState.pgdDPIy
        End If

        'Convert coordinates to PDF units
        imgX = (pX1 + originXoffset) * scaleX
        ' AFP Y grows downward while PDF Y grows upward from the bottom, so the scaled Y is
        ' subtracted from the page height. For example, pY1 1440 at 1440 DPI on a 792-point page
        ' gives 792 - 72 = 720.
        imgY = AFP2PDF_CurrPageState.pdfPageHeight - ((pY1 + originYoffset) * scaleY)
        ' Width and height are the corner differences scaled separately per axis; the origin
        ' offsets cancel out of these extents.
        imgCX = (pX2 - pX1) * scaleX
        imgCY = (pY2 - pY1) * scaleY

        'Send to PDF:
        Call modPDF.PDFwrite_AddPageObject_Rect("", imgX, imgY, imgCX, imgCY, ptxColorR, ptxColorG, ptxColorB, AFP2PDF_CurrFileState.pdfFileNumber)

    End Sub

    ' Builds the PDF stream entry for a bar rule and returns it as a string
    Private Function AFP2PDF_DoBPT2_PTX2_DBR2(ByVal dbrRuleLength As Integer, _
                                       ByVal dbrRuleWidth As Integer, _
                                       ByVal ptxILpos As Integer, _
                                       ByVal ptxBLpos As Integer, _
                                       ByVal ptxILrotation As Integer, _
                                       ByVal ptxBLrotation As Integer, _
                                       ByVal ptxColorR As Integer, _
                                       ByVal ptxColorG As Integer, _
                                       ByVal ptxColorB As Integer, _
                                       ByVal originXoffset As Integer, _
                                       ByVal originYoffset As Integer) As String

        ' Works out the same rectangle as AFP2PDF_DoBPT_PTX_DBR, but returns it as a PDF stream
        ' entry for AFP2PDF_DoBPT2_PTX2 to append instead of writing it.
        Dim pIX As Integer, pBY As Integer
        Dim imgX As Double, imgY As Double, imgCX As Double, imgCY As Double
        Dim pX1 As Integer, pY1 As Integer, pX2 As Integer, pY2 As Integer
        Dim scaleX As Double, scaleY As Double

        'Display drawing
        If AFP2PDF_CurrTextState.SupressionEnabled Then
            ' Returning an empty string lets the caller append the result unconditionally, so
            ' suppressed rules add nothing to the text stream.
            Return ""
        End If

        'Convert coordinates to PDF units
        Call modAFP.AFPcoordinate_GetXYfromIB(ptxILpos, ptxBLpos, ptxILrotation, ptxBLrotation, AFP2PDF_CurrPageState.pgdWidth, AFP2PDF_CurrPageState.pgdHeight, pIX, pBY)
        ' The corners come from the current position converted to page X,Y for the current
        ' rotation, with the rule length along the inline direction as set up by AFP_GetDBRrect.
        Call modAFP.AFP_GetDBRrect(pIX, pBY, AFP2PDF_CurrPageState.pgdWidth, AFP2PDF_CurrPageState.pgdHeight, ptxILrotation, ptxBLrotation, dbrRuleLength, dbrRuleWidth, pX1, pY1, pX2, pY2)
        scaleX = 72 / AFP2PDF_CurrPageState.pgdDPIx
        If AFP2PDF_CurrPageState.pgdDPIx = AFP2PDF_CurrPageState.pgdDPIy Then
            scaleY = scaleX
        Else
            scaleY = 72 / AFP2PDF_CurrPageState.pgdDPIy
        End If

        'Convert coordinates to PDF units
        imgX = (pX1 + originXoffset) * scaleX
        ' The origin offsets shift the rule into the object's placement on the page before the Y
        ' axis is flipped against pdfPageHeight.
        imgY = AFP2PDF_CurrPageState.pdfPageHeight - ((pY1 + originYoffset) * scaleY)
        imgCX = (pX2 - pX1) * scaleX
        imgCY = (pY2 - pY1) * scaleY

        'Send to PDF:
        Dim rtString As String = ""
        ' The stream entry carries the rectangle and its RGB colour so it can sit in the returned
        ' string next to the text operators.
        rtString = modPDF.PDF_BuildStreamEntryEx_Text_AddRect(imgX, imgY, imgCX, imgCY, ptxColorR, ptxColorG, ptxColorB)
        Return rtString

    End Function


End Class
