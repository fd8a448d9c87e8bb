Partial Module modPCL


#Region "PCL symbol constants"

Public Const GL2_FillType_Shading = &HA
Public Const GL2_FillType_UserDefinedPatternRF = &HB
Public Const GL2_FillType_PredefinedPattern = &H15
Public Const GL2_FillType_UserDefinedPatternPCL = &H16
#End Region


#Region "PCL properties acquisition"

''' <summary>
''' Turns a numeric paper-size field into a size name and, for sized entries, a width and height in
''' inches. Val reads the leading number, so a non-numeric field gives 0 and maps to "NextSide".
''' Codes 0 and 101 and any unlisted code set only the name, so the caller's width and height stay
''' as they were. For example, "26" gives "A4", 8.2667 by 11.69.
''' </summary>
Public Sub PCL_GetFieldInfo_PAGE_PaperSize(ByVal fieldData As String, _
                                                     ByRef sizeCode As Integer, _
                                                     ByRef sizeCodeStr As String, _
                                                     ByRef retWidthInches As Double, _
                                                     ByRef retHeightInches As Double)
    ' Val returns a Double and the assignment rounds it to Integer, so a fractional field such as
    ' "2.4" becomes 2 (Letter).
    sizeCode = Val(fieldData)
    Select Case sizeCode
        Case 0
            sizeCodeStr = "NextSide"
        Case 1
            sizeCodeStr = "Executive"
            retWidthInches = 7.25
            retHeightInches = 10.5
        Case 2
            sizeCodeStr = "Letter"
            retWidthInches = 8.5
            retHeightInches = 11
        Case 3
            sizeCodeStr = "Legal"
            retWidthInches = 8.5
            retHeightInches = 14
        Case 6
            sizeCodeStr = "Ledger"
            retWidthInches = 11
            retHeightInches = 17
        Case 26
            sizeCodeStr = "A4"
            retWidthInches = 8.266666666666667
            retHeightInches = 11.69
        Case 27
            sizeCodeStr = "A3"
            retWidthInches = 11.69
            retHeightInches = 16.533333333333335
        Case 100
            sizeCodeStr = "B5"
            retWidthInches = 6.926666666666667
            retHeightInches = 9.84
        Case 80
            sizeCodeStr = "Monarch"
            retWidthInches = 3.8733333333333335
            retHeightInches = 7.5
        Case 81
            sizeCodeStr = "COM10"
            retWidthInches = 4.123333333333333
            retHeightInches = 9.5
        Case 90
            sizeCodeStr = "DL"
            retWidthInches = 4.33
            retHeightInches = 8.66
        Case 91
            sizeCodeStr = "C5"
            retWidthInches = 6.376666666666667
            retHeightInches = 9.013333333333334
        Case 101
            sizeCodeStr = "Custom"
        Case Else
            sizeCodeStr = "UnsupportedValue=" & sizeCode
    End Select
End Sub

''' <summary>
''' Maps a macro-control code to readable text. Most actions act on the macro whose ID was given
''' last by a separate macro-ID command, parsed by PCL_GetFieldInfo_MACRO_MacID. Unlisted codes come
''' back as "UnsupportedValue=" followed by the number.
''' </summary>
Public Sub PCL_GetFieldInfo_MACRO_MacCtrl(ByVal fieldData As String, _
                                                     ByRef ctrlCode As Integer, _
                                                     ByRef ctrlCodeStr As String)
    ctrlCode = Val(fieldData)
    Select Case ctrlCode
        Case 0
            ctrlCodeStr = "Start Macro Definition (Last ID Specified)"
        Case 1
            ctrlCodeStr = "Stop Macro Definition"
        Case 2
            ctrlCodeStr = "Execute Macro (Last ID Specified)"
        Case 3
            ctrlCodeStr = "Call Macro (Last ID Specified)"
        Case 4
            ctrlCodeStr = "Enable Macro for Automatic Overlay (Last ID Specified)"
        Case 5
            ctrlCodeStr = "Disable Automatic Overlay"
        Case 6
            ctrlCodeStr = "Delete All Macros"
        Case 7
            ctrlCodeStr = "Delete All Temporary Macros"
        Case 8
            ctrlCodeStr = "Delete Macro (Last ID Specified)"
        Case 9
            ctrlCodeStr = "Make Macro Temporary (Last ID Specified)"
        Case 10
            ctrlCodeStr = "Make Macro Permanent (Last ID Specified)"
        Case Else
            ctrlCodeStr = "UnsupportedValue=" & ctrlCode
    End Select
End Sub

''' <summary>
''' Takes an already-parsed class number, unlike the FieldInfo routines that parse a string, and
''' names the glyph encoding. Unknown classes get the "UnsupportedValue=" text.
''' </summary>
Public Sub PCL_GetDescription_CharacterEncodingClass(ByVal ctrlCode As Integer, _
                                                     ByRef ctrlCodeStr As String)
    Select Case ctrlCode
        Case 1
            ctrlCodeStr = "Uncompressed Bitmap"
        Case 2
            ctrlCodeStr = "Compressed Bitmap"
        Case 3
            ctrlCodeStr = "Contour (Intellifont Scalable)"
        Case 4
            ctrlCodeStr = "Compound (Intellifont Scalable)"
        Case 15
            ctrlCodeStr = "TrueType Scalable"
        Case Else
            ctrlCodeStr = "UnsupportedValue=" & ctrlCode
    End Select
End Sub

''' <summary>
''' Names the four orientation codes 0 to 3. Any other value falls to the "UnsupportedValue=" text
''' rather than raising an error.
''' </summary>
Public Sub PCL_GetDescription_CharacterOrientation(ByVal ctrlCode As Integer, _
                                                     ByRef ctrlCodeStr As String)
    Select Case ctrlCode
        Case 0
            ctrlCodeStr = "Portrait"
        Case 1
            ctrlCodeStr = "Landscape"
        Case 2
            ctrlCodeStr = "Reverse Portrait"
        Case 3
            ctrlCodeStr = "Reverse Landscape"
        Case Else
            ctrlCodeStr = "UnsupportedValue=" & ctrlCode
    End Select
End Sub

''' <summary>
''' Names the raster compression method. The listed codes are 0 to 5 and 9. Others, including 6 to
''' 8, give "UnsupportedValue=" with the number.
''' </summary>
Public Sub PCL_GetFieldInfo_RAS_CompMethod(ByVal fieldData As String, _
                                                     ByRef ctrlCode As Integer, _
                                                     ByRef ctrlCodeStr As String)
    ctrlCode = Val(fieldData)
    Select Case ctrlCode
        Case 0
            ctrlCodeStr = "Unencoded"
        Case 1
            ctrlCodeStr = "Run-Length Encoded"
        Case 2
            ctrlCodeStr = "TIFF PackBits"
        Case 3
            ctrlCodeStr = "Delta Row"
        Case 4
            ctrlCodeStr = "Reserved"
        Case 5
            ctrlCodeStr = "Adaptive"
        Case 9
            ctrlCodeStr = "ReplacementDeltaRow"
        Case Else
            ctrlCodeStr = "UnsupportedValue=" & ctrlCode
    End Select
End Sub

''' <summary>
''' Splits one character-download block into its header fields and glyph bytes. Header fields are
''' big-endian 16-bit pairs, and signed ones are folded with two's complement. Continued blocks
''' carry no header metrics, so the consumer must join them until a block with continuation 0
''' arrives.
''' </summary>
Public Sub PCL_GetFieldInfo_UDSS_CharData(ByVal fieldData As String, _
                        ByRef chrFormat As Integer, _
                        ByRef chrContinuation As Integer, _
                        ByRef chrDescriptorSize As Integer, _
                        ByRef chrClass As Integer, _
                        ByRef chrOrientation As Integer, _
                        ByRef chrXoffset As Integer, _
                        ByRef chrYoffset As Integer, _
                        ByRef chrWidth As Integer, _
                        ByRef chrHeight As Integer _
                        , ByRef chrDeltaX As Double, _
                        ByRef chrBytes() As Byte _
    )

    Dim idx As Integer
    Dim retL As Integer
    Dim bts(0) As Byte
    Call ArrayB_FromString(fieldData, bts, retL)
    ' Pads short input to 16 bytes so every fixed header index below can be read. Missing bytes
    ' read as zero rather than throwing.
    If bts.Length < 16 Then ReDim Preserve bts(15)
    

    ' The glyph length is the reported byte count minus the 16-byte header. For example, retL 20
    ' keeps 4 bytes, bts(16) to bts(19).
    idx = retL - 16
    
    chrFormat = bts(0)
    chrContinuation = bts(1)

    'Only provide the metrics if the sub-field is not continued
    If chrContinuation = 0 Then
        chrDescriptorSize = bts(2)
        chrClass = bts(3)
        chrOrientation = bts(4)
        ' Worked example: bytes FF F6 give 65526, which the two's-complement step below turns into
        ' -10.
        chrXoffset = bts(6) * 256 + bts(7)
        'Twos-complement
        If chrXoffset > 32767 Then chrXoffset = chrXoffset - 65536
        chrYoffset = bts(8) * 256 + bts(9)
        'Twos-complement
        If chrYoffset > 32767 Then chrYoffset = chrYoffset - 65536
        chrWidth = bts(10) * 256 + bts(11)
        chrHeight = bts(12) * 256 + bts(13)
        ' Worked example: bytes 00 28 give 40 quarter points, so chrDeltaX ends as 10.
        chrDeltaX = bts(14) * 256 + bts(15)
        'Twos-complement
        If chrDeltaX > 32767 Then chrDeltaX = chrDeltaX - 65536
        'Spec defines this value as quarter points
        chrDeltaX = chrDeltaX / 4
    Else
        ' For a continued block, only the format and continuation bytes count as header, so the
        ' kept length is retL minus 2.
        idx = retL - 2
        'No metrics are provided if the subfield is continued
        'continued must be aggregated by the consumer until chrContinuation = 0
        chrDescriptorSize = 0
        ' Zeroing every metric means a caller never sees stale values from an earlier block when
        ' continuation is non-zero.
        chrClass = 0
        chrOrientation = 0
        chrXoffset = 0
        chrYoffset = 0
        chrWidth = 0
        chrHeight = 0
        chrDeltaX = 0
    End If
    
    ' Caps the length at what exists past position 16, so Array.Copy never reads beyond bts. With
    ' retL 30 but only 20 bytes decoded, idx drops from 14 to 4.
    If idx > bts.Length - 16 Then idx = bts.Length - 16
    ' When the input had 16 bytes or fewer, idx can go negative. Clamping to 0 makes ReDim(-1)
    ' produce an empty array, so the copy moves nothing.
    If idx < 0 Then idx = 0
    ReDim chrBytes(idx - 1)
    Array.Copy(bts, 16, chrBytes, 0, chrBytes.Length)
    
End Sub

''' <summary>
''' Converts a position from the rotated PCL frame (IL, BL) to page X/Y. PCLcoordinate_GetIBfromXY
''' reverses it: for rotations 0, 90, 180 and 270 each formula here solves back exactly. Any other
''' rotation passes the values through unchanged.
''' </summary>
Public Sub PCLcoordinate_GetXYfromIB(ByVal coordinateIL As Double, _
                                ByVal coordinateBL As Double, _
                                ByVal RotationIL As Integer, _
                                ByVal pgWidth As Integer, _
                                ByVal pgHeight As Integer, _
                          ByRef coordinateX As Double, _
                          ByRef coordinateY As Double)
    Dim val As Integer

    'Offset for PCL apps that have unit-of-measure in decipoints or 1/720ths of an inch and
    'When adding a PCL overlay, will by default position the overlay to (0,0) UL corner
    'The IG scales have 2/3 to .5 inch margin, so PCL overlay must compensate
    val = RotationIL - 90
    ' Wraps the shifted rotation into 0 to 359. For example, rotation 0 gives -90, which becomes
    ' 270.
    If val < 0 Then val = val + 360
    If val >= 360 Then val = val - 360
    
    Select Case RotationIL
        Case 0
            ' Rotation 0 only shifts X by 25 units; BL is used as Y directly.
            coordinateX = coordinateIL + 25
            coordinateY = coordinateBL
        Case 90
            ' Worked example for 90: IL 100, BL 300 on a page 3300 high gives X 275 and Y 3200.
            coordinateX = coordinateBL - 25
            coordinateY = pgHeight - coordinateIL
        Case 180
            ' For 180 the IL axis runs right to left from the page width, with a 50-unit
            ' correction.
            coordinateX = pgWidth - coordinateIL - 50
            coordinateY = coordinateBL
        Case 270
            ' For 270 the BL axis runs right to left from the page width, with a 125-unit
            ' correction; IL becomes Y unchanged.
            coordinateX = pgWidth - coordinateBL - 125
            coordinateY = coordinateIL
        Case Else
            coordinateX = coordinateIL
            coordinateY = coordinateBL
    End Select
End Sub

''' <summary>
''' Converts page X/Y back to the rotated frame. For each handled rotation it first mirrors the axis
''' as needed, then applies the same 25, 50 or 125 correction that PCLcoordinate_GetXYfromIB
''' subtracts or adds. The mirror branch is chosen by val, which is derived from RotationIL.
''' </summary>
Public Sub PCLcoordinate_GetIBfromXY(ByVal coordinateX As Double, _
                                ByVal coordinateY As Double, _
                                ByVal RotationIL As Integer, _
                                ByVal pgWidth As Integer, _
                                ByVal pgHeight As Integer, _
                          ByRef coordinateIL As Double, _
                          ByRef coordinateBL As Double)
    Dim val As Integer

    'Offset for PCL apps that have unit-of-measure in decipoints or 1/720ths of an inch and
    'When adding a PCL overlay, will by default position the overlay to (0,0) UL corner
    'The IG scales have 2/3 to .5 inch margin, so PCL overlay must compensate
    val = RotationIL - 90
    If val < 0 Then val = val + 360
    If val >= 360 Then val = val - 360
    
    Select Case RotationIL
        Case 0
            ' Inverse of the rotation-0 case: X 125 gives IL 100.
            coordinateIL = coordinateX - 25
            coordinateBL = coordinateY
        Case 90
            ' With RotationIL 90, val is always 0 here, so this first branch is the one taken.
            ' Example: X 275, Y 3200, height 3300 gives BL 300 and IL 100.
            If val = 0 Then
                coordinateBL = coordinateX
                coordinateIL = pgHeight - coordinateY
            ElseIf val = 180 Then
                coordinateBL = pgWidth - coordinateX
                coordinateIL = pgHeight - coordinateY
            End If
            ' Adds the 25 back after the branch, so the correction applies whichever mirror was
            ' chosen.
            coordinateBL = coordinateBL + 25
        Case 180
            ' RotationIL 180 always yields val 90, so the second branch sets IL from the width and
            ' keeps Y as BL. The 50 is then removed.
            If val = 270 Then
                coordinateIL = pgWidth - coordinateX
                coordinateBL = pgHeight - coordinateY
            ElseIf val = 90 Then
                coordinateIL = pgWidth - coordinateX
                coordinateBL = coordinateY
            End If
            coordinateIL = coordinateIL - 50
        Case 270
            ' RotationIL 270 always yields val 180, so BL is mirrored from the page width and IL
            ' takes Y. The 125 is then removed.
            If val = 180 Then
                coordinateBL = pgWidth - coordinateX
                coordinateIL = coordinateY
            ElseIf val = 0 Then
                coordinateBL = coordinateX
                coordinateIL = coordinateY
            End If
            coordinateBL = coordinateBL - 125
        Case Else
            coordinateIL = coordinateX
            coordinateBL = coordinateY
    End Select
End Sub

''' <summary>
''' Applies a relative move given along the IL and BL axes to a page X/Y position, turning the
''' deltas by the rotation. Because val follows RotationIL, each rotation uses exactly one branch: 0
''' adds IL to X and subtracts BL from Y, 90 adds BL to X and subtracts IL from Y, 180 subtracts IL
''' from X and adds BL to Y, and 270 subtracts BL from X and adds IL to Y. Other rotations return
''' the position unchanged.
''' </summary>
Public Sub PCLcoordinate_Move(ByVal posX As Double, _
                              ByVal posY As Double, _
                              ByVal pgWidth As Integer, _
                              ByVal pgHeight As Integer, _
                              ByVal RotationIL As Integer, _
                              ByVal ILmove As Integer, _
                              ByVal BLmove As Integer, _
                          ByRef newX As Double, _
                          ByRef newY As Double)
    Dim val As Integer

    'Offset for PCL apps that have unit-of-measure in decipoints or 1/720ths of an inch and
    'When adding a PCL overlay, will by default position the overlay to (0,0) UL corner
    'The IG scales have 2/3 to .5 inch margin, so PCL overlay must compensate
    val = RotationIL - 90
    If val < 0 Then val = val + 360
    If val >= 360 Then val = val - 360
    
    Dim defMarginL As Integer = 25 * 3
    Dim defMarginB As Integer = 25 * 2
    ' Page width and height are reduced by 75 and 50 units on the local ByVal copies; the caller's
    ' values are not changed.
    pgWidth = pgWidth - defMarginL
    pgHeight = pgHeight - defMarginB
    Select Case RotationIL
        Case 0
            ' For rotation 0, val is 270, so the ElseIf branch runs. Example: pos (1000, 2000)
            ' with IL 30 and BL 10 becomes (1030, 1990).
            If val = 90 Then
                newX = posX + ILmove
                newY = posY + BLmove
            ElseIf val = 270 Then
                newX = posX + ILmove
                newY = posY - BLmove
            End If
        Case 90
            ' Example for 90: pos (1000, 2000) with IL 30 and BL 10 becomes (1010, 1970).
            If val = 0 Then
                newX = posX + BLmove
                newY = posY - ILmove
            ElseIf val = 180 Then
                newX = posX - BLmove
                newY = posY - ILmove
            End If
        Case 180
            If val = 270 Then
                newX = posX - ILmove
                newY = posY - BLmove
            ElseIf val = 90 Then
                newX = posX - ILmove
                newY = posY + BLmove
            End If
        Case 270
            If val = 180 Then
                newX = posX - BLmove
                newY = posY + ILmove
            ElseIf val = 0 Then
                newX = posX + BLmove
                newY = posY + ILmove
            End If
        Case Else
            newX = posX
            newY = posY
    End Select
End Sub


''' <summary>
''' Decodes a font-descriptor block into its fields. Offsets are fixed byte positions, and two-byte
''' values are big-endian. Three one-byte fields are signed, and three values are stored in quarter
''' units and divided by 4.
''' </summary>
Public Sub PCL_GetFieldInfo_UDSS_Descript(ByVal fieldData As String, _
                        ByRef hdrFormat As Integer, _
                        ByRef fontType As Integer, _
                        ByRef baselinePos As Integer, _
                        ByRef cellWidth As Integer, _
                        ByRef cellHeight As Integer, _
                        ByRef fonOrientation As Integer, _
                        ByRef fonSpacing As Integer, _
                        ByRef symbolSet As Integer, _
                        ByRef fonPitch As Double, _
                        ByRef fonHeight As Integer, _
                        ByRef xHeight As Integer, _
                        ByRef widthType As Integer, _
                        ByRef fonStyle As Integer, _
                        ByRef stokeWeight As Integer, _
                        ByRef typeFace As Integer, _
                        ByRef ulPos As Integer, _
                        ByRef ulWidth As Integer, _
                        ByRef txHeight As Double, _
                        ByRef txWidth As Double, _
                        ByRef firstCode As Integer, _
                        ByRef lastCode As Integer, _
                        ByRef fontNumber As Integer, _
                        ByRef fontName As String, _
                        ByRef scaleFactor As Integer)
    Dim retL As Integer
    Dim bts(0) As Byte
    Call ArrayB_FromString(fieldData, bts, retL)
    ' Pads to 70 bytes so every index up to 69 is readable. A short descriptor yields zeros for
    ' the absent fields instead of an exception.
    If bts.Length < 70 Then ReDim Preserve bts(69)
    
    hdrFormat = bts(2)
    fontType = bts(3)
    ' Bytes 4 and 5 are not read, and neither are 32 to 35 or 40 to 44.
    baselinePos = bts(6) * 256 + bts(7)
    cellWidth = bts(8) * 256 + bts(9)
    cellHeight = bts(10) * 256 + bts(11)
    fonOrientation = bts(12)
    fonSpacing = bts(13)
    symbolSet = bts(14) * 256 + bts(15)
    ' Example: bytes 00 30 give 48, which becomes a pitch of 12 after the division below.
    fonPitch = bts(16) * 256 + bts(17)
    'Spec defines this value as quarter points
    fonPitch = fonPitch / 4
    fonHeight = bts(18) * 256 + bts(19)
    xHeight = bts(20) * 256 + bts(21)
    widthType = bts(22)
    ' One-byte two's complement: 0xFE (254) becomes -2.
    If widthType > 127 Then widthType = widthType - 256
    fonStyle = bts(23)
    
    stokeWeight = bts(24)
    If stokeWeight > 127 Then stokeWeight = stokeWeight - 256
    typeFace = bts(25)
    txHeight = bts(26) * 256 + bts(27)
    'Spec defines this value as quarter points
    txHeight = txHeight / 4
    txWidth = bts(28) * 256 + bts(29)
    'Spec defines this value as quarter points
    txWidth = txWidth / 4
    ulPos = bts(30)
    If ulPos > 127 Then ulPos = ulPos - 256
    ulWidth = bts(31)
    
    firstCode = bts(36) * 256 + bts(37)
    lastCode = bts(38) * 256 + bts(39)
    ' Three-byte big-endian value. Bytes 01 02 03 give 65536 + 512 + 3 = 66051.
    fontNumber = bts(45) * 256 * 256 + bts(46) * 256 + bts(47)
    
    ' Mid is 1-based, so characters 49 to 64 match zero-based bytes 48 to 63, the 16-byte name. It
    ' is read from the original string, not from bts.
    fontName = Mid(fieldData, 49, 16)
    ' Null padding is turned into spaces first so that Trim can strip it along with ordinary
    ' spaces.
    fontName = Replace(fontName, vbNullChar, " ")
    fontName = Trim(fontName)
    
    'Don't use these - use cellHeight and cellWidth  computed from vert, horiz
    scaleFactor = bts(64) * 256 + bts(65)
    Dim vertjust, horizjust As Integer
    vertjust = bts(66) * 256 + bts(67)
    horizjust = bts(68) * 256 + bts(69)
End Sub


''' <summary>
''' Names the paper-source code. Only 0 to 3 are listed; any other value returns "UnsupportedValue="
''' with the number.
''' </summary>
Public Sub PCL_GetFieldInfo_PAGE_PaperSrc(ByVal fieldData As String, _
                                                     ByRef srcCode As Integer, _
                                                     ByRef srcCodeStr As String)
    srcCode = Val(fieldData)
    Select Case srcCode
        Case 0
            srcCodeStr = "EjectPage"
        Case 1
            srcCodeStr = "PaperCassette"
        Case 2
            srcCodeStr = "ManualFeed"
        Case 3
            srcCodeStr = "ManualEnvelopeFeed"
        Case Else
            srcCodeStr = "UnsupportedValue=" & srcCode
    End Select
End Sub

Public Sub PCL_GetFieldInfo_PAGE_PrintDir(ByVal fieldData As String, _
                                                     ByRef prnRotation As Integer)
    ' Stores the print-direction number as parsed, without checking it against 0, 90, 180 or 270.
    prnRotation = Val(fieldData)
End Sub

Public Sub PCL_GetFieldInfo_PAGE_PerfSkip(ByVal fieldData As String, _
                                                     ByRef perfEnabled As Boolean)
    ' Only a value of exactly 1 enables skipping. Zero, other numbers and non-numeric text all
    ' give False.
    Select Case Val(fieldData)
        Case 0
            perfEnabled = False
        Case 1
            perfEnabled = True
        Case Else
            perfEnabled = False
    End Select
End Sub

''' <summary>
''' Push and pop codes 0 and 1. Any other number is reported as unsupported.
''' </summary>
Public Sub PCL_GetFieldInfo_CUR_PushPopXY(ByVal fieldData As String, _
                                                     ByRef pushpopCode As Integer, _
                                                     ByRef pushpopCodeStr As String)
    pushpopCode = Val(fieldData)
    Select Case pushpopCode
        Case 0
            pushpopCodeStr = "Push"
        Case 1
            pushpopCodeStr = "Pop"
        Case Else
            pushpopCodeStr = "UnsupportedValue=" & pushpopCode
    End Select
End Sub

Public Sub PCL_GetFieldInfo_CUR_LineTerm(ByVal fieldData As String, _
                                                     ByRef termCode As Integer, _
                                                     ByRef termCodeStr As String)
    ' Describes how CR, LF and FF are expanded for each of the three line-termination modes.
    termCode = Val(fieldData)
    Select Case termCode
        Case 0
            termCodeStr = "CR=CR, LF=LF, FF=FF"
        Case 1
            termCodeStr = "CR=CR+LF, LF=LF, FF=FF"
        Case 2
            termCodeStr = "CR=CR, LF=CR+LF, FF=CR+LF"
        Case Else
            termCodeStr = "UnsupportedValue=" & termCode
    End Select
End Sub

Public Sub PCL_GetFieldInfo_JOB_UEL(ByVal fieldData As String, _
                                                     ByRef uelStr As String)
    ' Builds a readable form of the universal-exit command by placing the field between "Esc%" and
    ' "X". For example, "-12345" gives "Esc%-12345X".
    uelStr = "Esc%" + fieldData + "X"
End Sub

Public Sub PCL_GetFieldInfo_JOB_NumCopies(ByVal fieldData As String, _
                                                     ByRef copyCount As Integer)
    ' Val takes only the leading number, so "3 copies" gives 3 and "" gives 0.
    copyCount = Val(fieldData)
End Sub

Public Sub PCL_GetFieldInfo_FONT_SelID(ByVal fieldData As String, _
                                                     ByRef fontidVal As Integer)
    fontidVal = Val(fieldData)
End Sub

''' <summary>
''' The field starts with a character count, and the ID is that many characters from the end of the
''' string. For example, "5ABCDE" gives len 5 and alphaID "ABCDE".
''' </summary>
Public Sub PCL_GetFieldInfo_FMAN_FontStrID(ByVal fieldData As String, _
                                                     ByRef alphaID As String)
    Dim len As Integer
    len = Val(fieldData)
    alphaID = Right(fieldData, len)
End Sub

Public Sub PCL_GetFieldInfo_FMAN_FontID(ByVal fieldData As String, _
                                                     ByRef fontidVal As Integer)
    fontidVal = Val(fieldData)
End Sub

Public Sub PCL_GetFieldInfo_MACRO_MacID(ByVal fieldData As String, _
                                                     ByRef macroidVal As Integer)
    macroidVal = Val(fieldData)
End Sub

''' <summary>
''' Names the font-management action. Codes 2 to 5 act on the font ID given last; code 3 also needs
''' the last character code.
''' </summary>
Public Sub PCL_GetFieldInfo_FMAN_FontCtrl(ByVal fieldData As String, _
                                                     ByRef ctrlVal As Integer, _
                                                     ByRef ctrlValStr As String)
    ctrlVal = Val(fieldData)
    Select Case ctrlVal
        Case 0
            ctrlValStr = "Delete Soft Fonts"
        Case 1
            ctrlValStr = "Delete Temporary Soft Fonts"
        Case 2
            ctrlValStr = "Delete Soft Font (Last ID specified)"
        Case 3
            ctrlValStr = "Delete Char Code (Last ID and CharCode specified)"
        Case 4
            ctrlValStr = "Make Soft Font Temporary (Last ID specified)"
        Case 5
            ctrlValStr = "Make Soft Font Permanent (Last ID specified)"
        Case 6
            ctrlValStr = "Copy/Assign Current Font as Temporary"
        Case Else
            ctrlValStr = "UnsupportedValue=" & ctrlVal
    End Select
End Sub

Public Sub PCL_GetFieldInfo_JOB_OffsetLE(ByVal fieldData As String, _
                                                     ByRef offsetVal As Double)
    ' Kept as a Double, so a fractional offset such as "12.5" survives intact, unlike the
    ' Integer-typed parsers.
    offsetVal = Val(fieldData)
End Sub

Public Sub PCL_GetFieldInfo_CUR_Vpos_R(ByVal fieldData As String, _
                                                     ByRef posVal As Integer)
    ' Integer-typed position parsers round fractional input through Val. The _DP variants keep the
    ' fraction.
    posVal = Val(fieldData)
End Sub

Public Sub PCL_GetFieldInfo_CUR_Vpos_D(ByVal fieldData As String, _
                                                     ByRef posVal As Integer)
    posVal = Val(fieldData)
End Sub

Public Sub PCL_GetFieldInfo_CUR_Vpos_DP(ByVal fieldData As String, _
                                                     ByRef posVal As Double)
    posVal = Val(fieldData)
End Sub

Public Sub PCL_GetFieldInfo_CUR_Hpos_C(ByVal fieldData As String, _
                                                     ByRef posVal As Integer)
    posVal = Val(fieldData)
End Sub

Public Sub PCL_GetFieldInfo_CUR_Hpos_D(ByVal fieldData As String, _
                                                     ByRef posVal As Integer)
    posVal = Val(fieldData)
End Sub

Public Sub PCL_GetFieldInfo_CUR_Hpos_DP(ByVal fieldData As String, _
                                                     ByRef posVal As Double)
    posVal = Val(fieldData)
End Sub

Public Sub PCL_GetFieldInfo_PAGE_PageLen(ByVal fieldData As String, _
                                                     ByRef pageNumLines As Integer)
    ' Stores the line count as parsed; 0 results from non-numeric input.
    pageNumLines = Val(fieldData)
End Sub

Public Sub PCL_GetFieldInfo_JOB_OffsetSE(ByVal fieldData As String, _
                                                     ByRef offsetVal As Double)
    offsetVal = Val(fieldData)
End Sub

Public Sub PCL_GetFieldInfo_JOB_Resolution(ByVal fieldData As String, _
                                                     ByRef resolutionVal As Integer)
    ' Stores the resolution number as parsed, with no range check.
    resolutionVal = Val(fieldData)
End Sub

#End Region

    
' ----------------------------------------------------------------------------------------------------------
' Procedure : PCLfile_ReadCommandExtendedBytes_FromFileBuffer
' Purpose   : Specialized function that accounts for extended ESC-commands
'             that have embedded numeric data codes in them that may cause the detection of ESC chars.
' ----------------------------------------------------------------------------------------------------------

Public Function PCLfile_ReadCommandExtendedBytes_FromFileBuffer(ByVal openFileNumber As Long, _
                                                   ByVal pclFileName As String, _
                                                   ByVal pclFileOffset As Long, _
                                                   ByRef pclBufferBytes() As Byte, _
                                                   ByRef pclFileBufferOffset As Long, _
                                                   ByRef retNumBytes As Integer) As Byte()
    ' Reads the binary payload that follows an escape command with a byte count, using the
    ' buffered command reader. A file number below 1 makes this routine open the file and close it
    ' before returning. Otherwise the caller's handle is used and left open.
    Dim offsetBinary As Long
    Dim offsetLen As Integer
    Dim extLen As String
    Dim closeFileNum As Boolean
    Dim extDataBytes() As Byte

    
    If openFileNumber < 1 Then
        Call FileNum_OpenBINARY(pclFileName, offsetBinary)
    Else
        offsetBinary = openFileNumber
    End If
    
    ' Pre-sizing to one element means the zero-count path returns a one-byte array, not Nothing.
    ReDim extDataBytes(0)

    ' The command text is not needed, so "" is passed. offsetLen receives the span reported for
    ' the whole command, and extLen receives its byte count as text.
    Call PCLfile_ReadCommand_FromFileBuffer(offsetBinary, pclFileName, pclFileOffset, pclBufferBytes, pclFileBufferOffset, "", offsetLen, extLen)
        
    ' The byte count is text and is parsed with Val, so a missing count gives 0 and the error
    ' branch.
    retNumBytes = Val(extLen)
    If retNumBytes = 0 Then
        'End, error
        If openFileNumber < 1 Then
            Call FileNum_Close(offsetBinary)
        End If
        PCLfile_ReadCommandExtendedBytes_FromFileBuffer = extDataBytes
        
    Else
        ' The payload is taken as the last retNumBytes bytes of the command's span. For a command
        ' at offset 1000 with span 12 and count 5, the read starts at 1007.
        ReDim extDataBytes(retNumBytes - 1)
        
        'Read the bytes that follow the ESC-command length bytes
        Call FileNum_Binary_GetBytes(offsetBinary, pclFileOffset + offsetLen - retNumBytes, retNumBytes, extDataBytes)
        
        If openFileNumber < 1 Then
            Call FileNum_Close(offsetBinary)
        End If

        PCLfile_ReadCommandExtendedBytes_FromFileBuffer = extDataBytes
    End If

End Function

' ----------------------------------------------------------------------------------------------------------
' Procedure : PCLfile_ReadCommandExtendedBytes
' Purpose   : Specialized function that accounts for extended ESC-commands
'             that have embedded numeric data codes in them that may cause the detection of ESC chars.
' ----------------------------------------------------------------------------------------------------------

Public Function PCLfile_ReadCommandExtendedBytes(ByVal pclFileName As String, _
                                                   ByVal pclFileOffset As Long, _
                                                   ByRef retNumBytes As Integer, _
                                                   Optional ByVal openFileNumber As Long = 0) As Byte()
    ' Does the same as the buffered version, but gets the command through PCLfile_ReadCommand
    ' instead of a shared buffer. It follows the same rule: it opens and closes the file itself
    ' only when no handle above 0 is passed.
    Dim offsetBinary As Long
    Dim offsetLen As Integer
    Dim extLen As String
    Dim closeFileNum As Boolean
    Dim extDataBytes() As Byte

    If openFileNumber < 1 Then
        Call FileNum_OpenBINARY(pclFileName, offsetBinary)
    Else
        offsetBinary = openFileNumber
    End If
    
    ReDim extDataBytes(0)

    ' Passes the handle so the command read reuses the open file.
    Call PCLfile_ReadCommand(pclFileName, pclFileOffset, "", offsetLen, extLen, offsetBinary)
        
    retNumBytes = Val(extLen)
    If retNumBytes = 0 Then
        'End, error
        If openFileNumber < 1 Then
            Call FileNum_Close(offsetBinary)
        End If
        PCLfile_ReadCommandExtendedBytes = extDataBytes
        
    Else
        ' Sizes the result to exactly the declared count before reading.
        ReDim extDataBytes(retNumBytes - 1)
        
        'Read the bytes that follow the ESC-command length bytes
        Call FileNum_Binary_GetBytes(offsetBinary, pclFileOffset + offsetLen - retNumBytes, retNumBytes, extDataBytes)
        
        If openFileNumber < 1 Then
            Call FileNum_Close(offsetBinary)
        End If

        PCLfile_ReadCommandExtendedBytes = extDataBytes
    End If


End Function

#Region "Find PCL structures in the file - fonts and macros"

''' <summary>
''' Scans the file command by command and records where each downloaded font starts. An ID command
''' remembers its value and offset; the next descriptor command adds that pair to the outputs. The
''' scan can stop early past stopAtOffset. It returns False only when the file cannot be opened.
''' </summary>
Public Function X_PCLfile_GetFontOffsetArray(ByVal pclFileName As String, _
                                           ByRef retFontOffsets() As Long, _
                                           ByRef retFontIDs() As String, _
                                           ByRef retNumFonts As Integer, _
                                           Optional ByVal stopAtOffset As Long = -1, _
                                           Optional ByVal openFileNumber As Long = -1) As Boolean
    Dim fileLen As Integer
    Dim offsetBinary As Long
    Dim fontcmd As String
    Dim extLen As String
    Dim fileLength As Long
    Dim offset As Long
    Dim fontStartOffset As Long
    Dim fontID As String
    Dim numFonts As Integer
    
    Try
        ' A caller-supplied handle is reused and never closed here. Otherwise the file is opened
        ' read-only, with 100000 passed to the opener, and closed at the end.
        If openFileNumber > 0 Then
            offsetBinary = openFileNumber
        Else
            Call FileNum_OpenBINARY_ReadOnly(pclFileName, offsetBinary, 100000)
        End If
    Catch ex As Exception
        X_PCLfile_GetFontOffsetArray = False
        Exit Function
    End Try
    
    fontcmd = ""
    extLen = ""
    
    ' Scanning starts at offset 1, so offsets here follow the 1-based positions used by
    ' PCLfile_ReadCommand.
    offset = 1
    fontcmd = ""
    numFonts = -1
    fontID = ""
    fontStartOffset = 0
    retNumFonts = 0
    ' Both output arrays start with 101 slots and grow by 100 when full. retNumFonts, not the
    ' array length, tells the caller how many entries hold data.
    Dim i As Integer = 100
    ReDim retFontOffsets(i)
    ReDim retFontIDs(i)
        
    ' The length comes from the file system by name, not from the open handle.
    fileLength = New System.IO.FileInfo(pclFileName).Length
    Do While offset < fileLength
        'Find the first ESC-command that follows any possible enclosures
        'This command may only be a Remote avoidance command (e.g., ESC%1X)
        Call PCLfile_ReadCommand(pclFileName, offset, fontcmd, fileLen, extLen, offsetBinary)
        
        ' Any of the three ID commands replaces the remembered ID. A descriptor therefore pairs
        ' with the most recent one; with none yet, it gets "" and offset 0.
        If fontcmd = PCL_FMAN_FontID Or fontcmd = PCL_FONT_SelIDP Or fontcmd = PCL_FONT_SelIDS Then
            fontID = extLen
            fontStartOffset = offset
        ElseIf fontcmd = PCL_UDSS_Descript Then
            If retNumFonts >= retFontOffsets.Length Then
                i += 100
                ReDim Preserve retFontOffsets(i)
                ReDim Preserve retFontIDs(i)
            End If
            retFontOffsets(retNumFonts) = fontStartOffset
            retFontIDs(retNumFonts) = fontID
            retNumFonts = retNumFonts + 1
        End If

        ' Advances by the length the reader reported, so each loop step lands on the next command.
        offset = offset + fileLen
        ' The check runs after the advance, so the command that crosses stopAtOffset is still
        ' examined.
        If stopAtOffset >= 0 AndAlso offset > stopAtOffset Then
            Exit Do
        End If
    Loop
    
    If openFileNumber > 0 Then
        'Remember the existing open file number for future I/O actions
    Else
        Call FileNum_Close(offsetBinary)
    End If

    X_PCLfile_GetFontOffsetArray = True
End Function

''' <summary>
''' Collects the text strings of one page, reading from that page's start offset up to the next
''' page's start offset. Both plain text runs and transparent-data payloads are decoded to strings
''' in file order. It returns False only when the file cannot be opened.
''' </summary>
Public Function PCLfile_GetPageTextArray(ByVal pclFileName As String, _
                                      ByRef pclPageOffsetArray() As Long, _
                                      ByVal pgOffsetIdx As Integer, _
                                      ByRef txtArray() As String, _
                                      ByRef txtCount As Integer, _
                                      Optional ByVal openFileNumber As Long = -1 _
                                      ) As Boolean
    Dim txtEndOffset As Long
    Dim offsetBinary As Long
    Dim cmd As String
    Dim extLen As String
    Dim lenDiscard As Integer
    Dim offset As Long
    Dim socFileOffset As Long
    Dim pgOffsetLen As Integer
    Dim fileLength As Long
    Dim textBytes() As Byte
    Dim textStr As String
    Dim extDataBytes() As Byte
    Dim nextToken As Integer
    Dim bytesReadOffset As Long

    ' The end offset is the first positive entry after this page in the offset array, skipping
    ' zero entries. If none is positive, the value stays non-positive and the scan runs to the end
    ' of the file. The last page gets -1 for the same effect.
    If pgOffsetIdx < pclPageOffsetArray.Length - 1 Then
        txtEndOffset = pclPageOffsetArray(pgOffsetIdx + 1)
        For nextToken = pgOffsetIdx + 1 To pclPageOffsetArray.Length - 1
            If txtEndOffset > 0 Then Exit For
            txtEndOffset = pclPageOffsetArray(nextToken)
        Next
    Else
        txtEndOffset = -1
    End If

    txtCount = 0
    Dim i As Integer = 100
    ' Starts with 101 slots. Growth happens when txtCount passes i, which still leaves room
    ' because the array holds i + 1 items.
    ReDim txtArray(i)
    
    
    Try
        If openFileNumber > 0 Then
            offsetBinary = openFileNumber
        Else
            Call FileNum_OpenBINARY_ReadOnly(pclFileName, offsetBinary, 100000)
        End If
    Catch ex As Exception
        PCLfile_GetPageTextArray = False
        Exit Function
    End Try
    
    cmd = ""
    extLen = ""
    socFileOffset = pclPageOffsetArray(pgOffsetIdx)
    offset = socFileOffset
    pgOffsetLen = 0
    
    fileLength = FileNum_GetFileSize(offsetBinary)
    ReDim extDataBytes(0)

    ' -1 and the one-byte extDataBytes are the initial state of the read buffer. Both are passed
    ' by reference to every buffered call in the loop, so they carry over between commands.
    bytesReadOffset = -1
    
    Do While offset < fileLength
        'Stop criteria
        If offset >= txtEndOffset And txtEndOffset > 0 Then
            Exit Do
        End If

        Call PCLfile_ReadCommand_FromFileBuffer(offsetBinary, pclFileName, offset, extDataBytes, bytesReadOffset, cmd, pgOffsetLen, extLen)
        If cmd = PCL_Text Then
            ' For a text run, pgOffsetLen is the run's byte length, and those bytes are read at
            ' the current offset as the string.
            ReDim textBytes(pgOffsetLen - 1)
            Call FileNum_Binary_GetBytes(offsetBinary, offset, pgOffsetLen, textBytes)
            textStr = ArrayB_GetString(textBytes, 0, textBytes.Length)
            If txtCount > i Then
                i = i + 100
                ReDim Preserve txtArray(i)
            End If
            txtArray(txtCount) = textStr
            txtCount = txtCount + 1
        
        ElseIf cmd = PCL_FONT_TranData Then
            textBytes = PCLfile_ReadCommandExtendedBytes(pclFileName, offset, lenDiscard, offsetBinary)
            ' The transparent-data payload comes from the buffered reader with the shared buffer
            ' state; lenDiscard receives its count.
            textBytes = PCLfile_ReadCommandExtendedBytes_FromFileBuffer(offsetBinary, pclFileName, offset, extDataBytes, bytesReadOffset, lenDiscard)
            textStr = ArrayB_GetString(textBytes, 0, textBytes.Length)
            If txtCount > i Then
                i = i + 100
                ReDim Preserve txtArray(i)
            End If
            txtArray(txtCount) = textStr
            txtCount = txtCount + 1
        End If
        
        ' Advances by the reported length whatever the command was, so unrecognised commands are
        ' skipped.
        offset = offset + pgOffsetLen
    Loop
    
    ' Closes the file only when this routine opened it; a supplied handle remains valid for the
    ' caller.
    If openFileNumber > 0 Then
        'Remember the existing open file number for future I/O actions
    Else
        Call FileNum_Close(offsetBinary)
    End If

    PCLfile_GetPageTextArray = True
End Function

Public Function X_PCLfile_GetPaletteOffsetArray(ByVal pclFileName As String, _
                                           ByRef retPaletteOffsets() As Long, _
                                           ByRef retPaletteIDs() As String, _
                                           ByRef retNumPalettes As Integer, _
                                           Optional ByVal stopAtOffset As Long = -1, _
                                           Optional ByVal openFileNumber As Long = -1) As Boolean

    ' Returns True without assigning any of the ByRef outputs, so callers keep whatever values
    ' they passed in.
    X_PCLfile_GetPaletteOffsetArray = True

End Function

#End Region

End Module
