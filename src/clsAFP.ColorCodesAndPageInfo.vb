' Builds and reads fields of an AFP print stream and converts its color codes. The field builders
' size a text body, convert it to EBCDIC and put the result of AFP_CreateFieldPrefix in front of
' it. The coordinate routines map positions and moves for an inline/baseline rotation pair (0, 90,
' 180, 270) onto page X and Y. The color routines turn numeric codes into an OLE color plus
' separate red, green and blue out-values, and turn codes into names and names into codes. The
' file scanners walk a file field by field, stepping by the length AFPfile_ReadField reports; when
' openFileNumber is below 1 they open and close the file themselves, otherwise they use the
' caller's open file number and leave it open.
Option Strict Off
Option Explicit On

Partial Friend Class clsAFP

    ''' <summary>
    ''' Field type identifiers. AFP_BPT and AFP_EPT are matched in AFP_CreateBasicField to give an
    ''' empty body, and AFP_FND is the type handed to AFP_CreateFieldPrefix by AFP_BuildFNDstring.
    ''' </summary>
    Public Const AFP_BPT As Integer = &HD3A89B
    Public Const AFP_EPT As Integer = &HD3A99B
    Public Const AFP_FND As Integer = &HD3A689

    Public Const MODCA_TRIP_FCI As Integer = &H20    'Fully-Qualified Character ID - TLE

    Public Const GOCA_ORD_SPT As Integer = &H28      '(40) - GOCA Ordering Syntax Set - Pattern Value

    Public Const PTOCA_CS_SVI As Integer = &HC4      '(196) - PTOCA Control Sequence Set - Set Variable Space Addition

    ''' <summary>
    ''' Builds one complete field. Its body is the 32-character EBCDIC face name, a weight byte, a
    ''' width byte, the same two-byte size pair written three times, and 40 NUL characters, so the
    ''' body is 32+1+1+6+40 = 80 characters long. The prefix is put in front of that body.
    ''' </summary>
    Public Function AFP_BuildFNDstring(ByVal fontFaceName As String, ByVal fontPtSize As Integer, _
                                       Optional ByVal fontBold As Boolean = False, _
                                       Optional ByVal fontCondensed As Boolean = False, _
                                       Optional ByVal fontExpanded As Boolean = False) As String

        Dim fndField As String
        Dim ffBytePrefix As String
        ' Only elements 0 and 1 are filled by the call below and appended to the body.
        Dim ff4Bytes(0 To 3) As Byte

        ' The face name is forced to exactly 32 characters before EBCDIC
        ' conversion. It is padded with spaces or cut, so the fields after it always start at the
        ' same position.
        If Len(fontFaceName) < 32 Then
            fontFaceName = fontFaceName & Space(32 - Len(fontFaceName))
        ElseIf Len(fontFaceName) > 32 Then
            fontFaceName = Left(fontFaceName, 32)
        End If
        ' Padding happens before conversion, so the pad spaces are converted along with the name
        ' instead of staying ASCII spaces.
        fontFaceName = AFP_ascii2ebcdic_String(fontFaceName)

        '   Add the other settings
        Dim fontSettings As String = fontFaceName
        ' The weight byte is 7 when fontBold is True and 5 otherwise.
        If (fontBold = True) Then
            fontSettings = fontSettings & Chr(&H7)  'Font Weight
        Else
            fontSettings = fontSettings & Chr(&H5)  'Font Weight
        End If

        'Check everything else (width)
        If (fontExpanded = True) Then
            ' Expanded takes precedence. If both fontExpanded and fontCondensed are True the width
            ' byte is 7. Condensed alone gives 3, and neither gives 5.
            fontSettings = fontSettings & Chr(&H7)
        Else
            If (fontCondensed = True) Then
                fontSettings = fontSettings & Chr(&H3)
            Else
                fontSettings = fontSettings & Chr(&H5)
            End If
        End If

        'place the font height
        Call AFP_4BytesFromLONG(fontPtSize * 10, 0, 0, ff4Bytes(0), ff4Bytes(1))
        ' The point size is scaled by ten before it is split, so 12 pt becomes 120. The same two
        ' bytes are then used for height, width and orientation.
        fontSettings = fontSettings & Chr(ff4Bytes(0)) & Chr(ff4Bytes(1))

        'font width
        fontSettings = fontSettings & Chr(ff4Bytes(0)) & Chr(ff4Bytes(1))

        'font orientation
        fontSettings = fontSettings & Chr(ff4Bytes(0)) & Chr(ff4Bytes(1))

        ' The 40 NUL characters finish the fixed 80-character body.
        fontSettings = fontSettings & New String(Chr(&H0), 40)


        ' The prefix is built from the completed body, so every body byte must be appended before
        ' this call.
        ffBytePrefix = AFP_CreateFieldPrefix(AFP_FND, fontSettings)

        fndField = ffBytePrefix & fontSettings

        AFP_BuildFNDstring = fndField

    End Function
    ''' <summary>
    ''' Sets one coordinate to an absolute baseline position. The value goes onto the axis along
    ''' which the baseline runs for this rotation pair. When the baseline is 180 or 270 the value is
    ''' measured back from pgWidth or pgHeight, and when it is 0 or 90 it is used as given.
    ''' </summary>
    Public Sub AFP_CoordinateSet_BL(ByVal posX As Integer, ByVal posY As Integer, ByVal pgWidth As Integer, ByVal pgHeight As Integer, _
                                ByVal ILRotation As Integer, ByVal BLrotation As Integer, ByVal blValue As Integer, _
                                ByRef newX As Integer, ByRef newY As Integer)

        ' Each branch tests a pair of rotations in 90-degree steps. A
        ' supported pair sets only one of newX or newY. The other keeps whatever value the caller
        ' already held in it, so callers must load both before the call. For example, inline 90
        ' and baseline 180 with pgWidth 2550 and blValue 300 give newX = 2250 and leave newY as it
        ' was.
        If (ILRotation = 0 And BLrotation = 90) Then
            newY = blValue
        ElseIf (ILRotation = 90 And BLrotation = 180) Then
            newX = pgWidth - blValue
        ElseIf (ILRotation = 90 And BLrotation = 0) Then
            newX = blValue
        ElseIf (ILRotation = 180 And BLrotation = 90) Then
            newY = blValue
        ElseIf (ILRotation = 270 And BLrotation = 0) Then
            newX = blValue
        ElseIf (ILRotation = 180 And BLrotation = 270) Then
            newY = pgHeight - blValue
        ElseIf (ILRotation = 0 And BLrotation = 270) Then
            newY = pgHeight - blValue
        ElseIf (ILRotation = 270 And BLrotation = 180) Then
            newX = pgWidth - blValue
        Else
            'invalid or unsupported rotation - set to input values
            newX = posX
            newY = posY
        End If

    End Sub
    ''' <summary>
    ''' Inline counterpart of AFP_CoordinateSet_BL, with the same contract: a supported pair sets
    ''' only one output and leaves the other as the caller loaded it. Inline 0 or 90 uses ilValue
    ''' directly, while inline 180 or 270 measures back from the far edge. For example, inline 270
    ''' and baseline 0 with pgHeight 3300 and ilValue 300 give newY = 3000.
    ''' </summary>
    Public Sub AFP_CoordinateSet_IL(ByVal posX As Integer, ByVal posY As Integer, ByVal pgWidth As Integer, ByVal pgHeight As Integer, _
                                ByVal ILRotation As Integer, ByVal BLrotation As Integer, ByVal ilValue As Integer, _
                                ByRef newX As Integer, ByRef newY As Integer)

        'Calculate a "basic" set of coordinate manipulations
        If (ILRotation = 0 And BLrotation = 90) Then
            newX = ilValue
        ElseIf (ILRotation = 90 And BLrotation = 180) Then
            newY = ilValue
        ElseIf (ILRotation = 90 And BLrotation = 0) Then
            newY = ilValue
        ElseIf (ILRotation = 180 And BLrotation = 90) Then
            newX = pgWidth - ilValue
        ElseIf (ILRotation = 270 And BLrotation = 0) Then
            newY = pgHeight - ilValue
        ElseIf (ILRotation = 180 And BLrotation = 270) Then
            newX = pgWidth - ilValue
        ElseIf (ILRotation = 0 And BLrotation = 270) Then
            newX = ilValue
        ElseIf (ILRotation = 270 And BLrotation = 180) Then
            newY = pgHeight - ilValue
        Else
            'invalid or unsupported rotation - set to input values
            newX = posX
            newY = posY
        End If

    End Sub
    ''' <summary>
    ''' Applies a relative inline move and baseline move to the current position, with signs chosen
    ''' by the rotation pair. For example, inline 0 and baseline 90 at (100, 200) with ILmove 50 and
    ''' BLmove 10 give (150, 210). If RotationIL is listed but RotationBL is not in its inner
    ''' Select, neither output is assigned and both keep the caller's values.
    ''' </summary>
    Public Sub AFP_CoordinateMove(ByVal posX As Integer, ByVal posY As Integer, ByVal pgWidth As Integer, ByVal pgHeight As Integer, _
                                  ByVal RotationIL As Integer, ByVal RotationBL As Integer, ByVal ILmove As Integer, ByVal BLmove As Integer, _
                                  ByRef newX As Integer, ByRef newY As Integer)

        'Text moves are relative to the CURRENT position/orientation

        Select Case RotationIL
            Case 0
                Select Case RotationBL
                    Case 90                     'left-to-right
                        ' Under inline 0 the inline move always goes along +X, and the baseline
                        ' direction decides whether the baseline move adds to or subtracts from Y.
                        newX = posX + ILmove
                        newY = posY + BLmove
                    Case 270                    'top-to-bottom
                        newX = posX + ILmove
                        newY = posY - BLmove
                End Select
            Case 90
                Select Case RotationBL
                    Case 180                    'left-to-right
                        ' Under inline 90 the two moves trade axes: the inline move goes along +Y
                        ' and the baseline move goes along X.
                        newX = posX - BLmove
                        newY = posY + ILmove
                    Case 0                      'top-to-bottom
                        newX = posX + BLmove
                        newY = posY + ILmove
                End Select
            Case 180
                Select Case RotationBL
                    Case 270                    'left-to-right
                        newX = posX - ILmove
                        newY = posY - BLmove
                    Case 90                     'top-to-bottom
                        newX = posX - ILmove
                        newY = posY + BLmove
                End Select
            Case 270
                Select Case RotationBL
                    Case 0                      'left-to-right
                        newX = posX + BLmove
                        newY = posY - ILmove
                    Case 180                    'top-to-bottom
                        newX = posX - BLmove
                        newY = posY - ILmove
                End Select
            ' Only an inline rotation outside 0, 90, 180 and 270 reaches this branch and copies
            ' the inputs.
            Case Else                           'unsupported rotation combination
                newX = posX
                newY = posY
        End Select

    End Sub
    ''' <summary>
    ''' Builds a field around arbitrary text. The body is forced to a length chosen by field type,
    ''' converted to EBCDIC when EncodeToEBCDIC is True, and then prefixed. Passing False lets a
    ''' caller supply a body that is already in its final byte form.
    ''' </summary>
    Public Function AFP_CreateBasicField(ByVal fieldType As Integer, ByVal FieldText As String, Optional ByVal EncodeToEBCDIC As Boolean = True) As String
        ' Use this if you just want to insert an arbitrary field in the AFPFILE string

        Dim afpField As String

        Dim ffBytePrefix As String
        Dim ffFieldLength As Integer


        ' Most types get a body of 8 characters. "ABC" becomes an 8-character body, while AFP_BPT
        ' and AFP_EPT always get an empty body whatever text is passed.
        ffFieldLength = 8               'A minimum 8 bytes
        Select Case fieldType
            Case AFP_BPT
                ffFieldLength = 0
            Case AFP_EPT
                ffFieldLength = 0
            Case AFP_NOP
                ' For AFP_NOP the target length is the text's own length, so the sizing step
                ' leaves the text as it is.
                ffFieldLength = Len(FieldText)
        End Select
        ' The text is sized before conversion, so the length rule applies to characters in the
        ' caller's text.
        FieldText = AFP_FixStrLen(FieldText, ffFieldLength)
        If (EncodeToEBCDIC = True) Then
            FieldText = AFP_ascii2ebcdic_String(FieldText)
        End If
        ' The prefix is computed from the final encoded body, so sizing and conversion must both
        ' happen before this step.
        ffBytePrefix = AFP_CreateFieldPrefix(fieldType, FieldText)

        afpField = ffBytePrefix & FieldText

        AFP_CreateBasicField = afpField

    End Function
    ''' <summary>
    ''' Maps a text color code to an OLE color integer, and writes the same color as separate 0–255
    ''' red, green and blue values. ColorTranslator.ToOle and RGB both pack the result as red +
    ''' green*256 + blue*65536. For example, code &amp;HE gives 196 + 160*256 + 32*65536 = 2138308.
    ''' </summary>
    Public Function AFP_ColorCode2ColorRGB(ByVal afpColorCode As Integer, ByRef cRed As Integer, ByRef cGreen As Integer, ByRef cBlue As Integer) As Integer

        'AFP Color Code to OLE Color conversion
        'Also pass back (ByRef) the RGB values expressed as integers - NOT hex-string
        '   e.g.  cRed = CInt("&H" & Left(Hex(ColorRGB),2))

        If (afpColorCode = &H0) Or (afpColorCode = &HFF00) Or (afpColorCode = &HFF07) Or (afpColorCode = &HFFFF) Then
            ' Codes 1 through 6 are accepted both as a plain value and with &HFF in the high byte,
            ' so &H2 and &HFF02 both give red.
            AFP_ColorCode2ColorRGB = ColorTranslator.ToOle(Color.Black)
            cRed = 0
            cGreen = 0
            cBlue = 0
        ElseIf (afpColorCode = &H1) Or (afpColorCode = &HFF01) Then
            AFP_ColorCode2ColorRGB = ColorTranslator.ToOle(Color.Blue)
            cRed = 0
            cGreen = 0
            cBlue = 255
        ElseIf (afpColorCode = &H2) Or (afpColorCode = &HFF02) Then
            AFP_ColorCode2ColorRGB = ColorTranslator.ToOle(Color.Red)
            cRed = 255
            cGreen = 0
            cBlue = 0
        ElseIf (afpColorCode = &H3) Or (afpColorCode = &HFF03) Then
            AFP_ColorCode2ColorRGB = ColorTranslator.ToOle(Color.Magenta)
            cRed = 255
            cGreen = 0
            cBlue = 255
        ElseIf (afpColorCode = &H4) Or (afpColorCode = &HFF04) Then
            AFP_ColorCode2ColorRGB = ColorTranslator.ToOle(Color.Lime)
            cRed = 0
            cGreen = 255
            cBlue = 0
        ElseIf (afpColorCode = &H5) Or (afpColorCode = &HFF05) Then
            AFP_ColorCode2ColorRGB = ColorTranslator.ToOle(Color.Cyan)
            cRed = 0
            cGreen = 255
            cBlue = 255
        ElseIf (afpColorCode = &H6) Or (afpColorCode = &HFF06) Then
            AFP_ColorCode2ColorRGB = ColorTranslator.ToOle(Color.Yellow)
            cRed = 255
            cGreen = 255
            cBlue = 0
        ElseIf (afpColorCode = &H7) Then
            ' Here code 7 gives white, while GOCA_ColorCode2ColorRGB maps 7 to black.
            AFP_ColorCode2ColorRGB = ColorTranslator.ToOle(Color.White)
            cRed = 255
            cGreen = 255
            cBlue = 255
        ElseIf (afpColorCode = &HFF07) Then
            AFP_ColorCode2ColorRGB = ColorTranslator.ToOle(Color.Black)
            cRed = 0
            cGreen = 0
            cBlue = 0
        ElseIf (afpColorCode = &H8) Then
            ' Plain 8 gives black and &HFF08 gives white, which is the reverse of the pair 7 and
            ' &HFF07.
            AFP_ColorCode2ColorRGB = ColorTranslator.ToOle(Color.Black)
            cRed = 0
            cGreen = 0
            cBlue = 0
        ElseIf (afpColorCode = &HFF08) Then
            AFP_ColorCode2ColorRGB = ColorTranslator.ToOle(Color.White)
            cRed = 255
            cGreen = 255
            cBlue = 255
        ElseIf (afpColorCode = &H9) Then
            ' Codes 9 through &H10 are matched only in their plain form. &HFF09 and higher fall
            ' through to the black default.
            AFP_ColorCode2ColorRGB = RGB(&H0, &H0, &HAA)
            cRed = 0
            cGreen = 0
            cBlue = 170
        ElseIf (afpColorCode = &HA) Then
            AFP_ColorCode2ColorRGB = RGB(&HFF, &H80, &H0)
            cRed = 255
            cGreen = 128
            cBlue = 0
        ElseIf (afpColorCode = &HB) Then
            AFP_ColorCode2ColorRGB = RGB(&HAA, &H0, &HAA)
            cRed = 170
            cGreen = 0
            cBlue = 170
        ElseIf (afpColorCode = &HC) Then
            AFP_ColorCode2ColorRGB = RGB(&H0, &H92, &H0)
            cRed = 0
            cGreen = 146
            cBlue = 0
        ElseIf (afpColorCode = &HD) Then
            AFP_ColorCode2ColorRGB = RGB(&H0, &H92, &HAA)
            cRed = 0
            cGreen = 146
            cBlue = 170
        ElseIf (afpColorCode = &HE) Then
            AFP_ColorCode2ColorRGB = RGB(&HC4, &HA0, &H20)
            cRed = 196
            cGreen = 160
            cBlue = 32
        ElseIf (afpColorCode = &HF) Then
            AFP_ColorCode2ColorRGB = RGB(&H83, &H83, &H83)
            cRed = 131
            cGreen = 131
            cBlue = 131
        ElseIf (afpColorCode = &H10) Then
            AFP_ColorCode2ColorRGB = RGB(&H90, &H30, &H0)
            cRed = 144
            cGreen = 48
            cBlue = 0
        Else
            ' Unknown codes return black with all three components 0, so the result alone cannot
            ' tell an unknown code from black.
            AFP_ColorCode2ColorRGB = ColorTranslator.ToOle(Color.Black)
            cRed = 0
            cGreen = 0
            cBlue = 0
        End If

    End Function
    ''' <summary>
    ''' Covers a smaller set of codes than AFP_ColorCode2ColorRGB. Only 0 to 8 and &amp;HFF02 to
    ''' &amp;HFF06 are matched, and 7 and 8 are both black. Anything else, including &amp;HFF01 and
    ''' codes 9 and up, returns black.
    ''' </summary>
    Public Function GOCA_ColorCode2ColorRGB(ByVal afpColorCode As Integer, ByRef cRed As Integer, ByRef cGreen As Integer, ByRef cBlue As Integer) As Integer

        'GOCA Color Code to OLE Color conversion
        'Also pass back (ByRef) the RGB values expressed as integers - NOT hex-string
        '   e.g.  cRed = CInt("&H" & Left(Hex(ColorRGB),2))

        If (afpColorCode = &H0) Then
            GOCA_ColorCode2ColorRGB = ColorTranslator.ToOle(Color.Black)
            cRed = 0
            cGreen = 0
            cBlue = 0
        ElseIf (afpColorCode = &H1) Then
            GOCA_ColorCode2ColorRGB = ColorTranslator.ToOle(Color.Blue)
            cRed = 0
            cGreen = 0
            cBlue = 255
        ElseIf (afpColorCode = &H2) Or (afpColorCode = &HFF02) Then
            GOCA_ColorCode2ColorRGB = ColorTranslator.ToOle(Color.Red)
            cRed = 255
            cGreen = 0
            cBlue = 0
        ElseIf (afpColorCode = &H3) Or (afpColorCode = &HFF03) Then
            GOCA_ColorCode2ColorRGB = ColorTranslator.ToOle(Color.Magenta)
            cRed = 255
            cGreen = 0
            cBlue = 255
        ElseIf (afpColorCode = &H4) Or (afpColorCode = &HFF04) Then
            GOCA_ColorCode2ColorRGB = ColorTranslator.ToOle(Color.Lime)
            cRed = 0
            cGreen = 255
            cBlue = 0
        ElseIf (afpColorCode = &H5) Or (afpColorCode = &HFF05) Then
            GOCA_ColorCode2ColorRGB = ColorTranslator.ToOle(Color.Cyan)
            cRed = 0
            cGreen = 255
            cBlue = 255
        ElseIf (afpColorCode = &H6) Or (afpColorCode = &HFF06) Then
            GOCA_ColorCode2ColorRGB = ColorTranslator.ToOle(Color.Yellow)
            cRed = 255
            cGreen = 255
            cBlue = 0
        ElseIf (afpColorCode = &H7) Then
            GOCA_ColorCode2ColorRGB = ColorTranslator.ToOle(Color.Black)
            cRed = 0
            cGreen = 0
            cBlue = 0
        ElseIf (afpColorCode = &H8) Then
            GOCA_ColorCode2ColorRGB = ColorTranslator.ToOle(Color.Black)
            cRed = 0
            cGreen = 0
            cBlue = 0
        Else
            GOCA_ColorCode2ColorRGB = ColorTranslator.ToOle(Color.Black)
            cRed = 0
            cGreen = 0
            cBlue = 0
        End If

    End Function
    ''' <summary>
    ''' Extends GOCA_ColorCode2ColorRGB with &amp;HFF07 (black), &amp;HFF08 (white) and codes 9
    ''' through &amp;H10. Those codes use the same RGB values as AFP_ColorCode2ColorRGB, but plain 7
    ''' stays black here.
    ''' </summary>
    Public Function GOCA_ExtendedColorCode2ColorRGB(ByVal afpColorCode As Integer, ByRef cRed As Integer, ByRef cGreen As Integer, ByRef cBlue As Integer) As Integer

        'GOCA Extended Color Code to OLE Color conversion
        'Also pass back (ByRef) the RGB values expressed as integers - NOT hex-string
        '   e.g.  cRed = CInt("&H" & Left(Hex(ColorRGB),2))

        If (afpColorCode = &H0) Then                            'Black
            GOCA_ExtendedColorCode2ColorRGB = ColorTranslator.ToOle(Color.Black)
            cRed = 0
            cGreen = 0
            cBlue = 0
        ElseIf (afpColorCode = &H1) Then                        'Blue
            GOCA_ExtendedColorCode2ColorRGB = ColorTranslator.ToOle(Color.Blue)
            cRed = 0
            cGreen = 0
            cBlue = 255
        ElseIf (afpColorCode = &H2) Or (afpColorCode = &HFF02) Then     'Red
            GOCA_ExtendedColorCode2ColorRGB = ColorTranslator.ToOle(Color.Red)
            cRed = 255
            cGreen = 0
            cBlue = 0
        ElseIf (afpColorCode = &H3) Or (afpColorCode = &HFF03) Then     'Magenta
            GOCA_ExtendedColorCode2ColorRGB = ColorTranslator.ToOle(Color.Magenta)
            cRed = 255
            cGreen = 0
            cBlue = 255
        ElseIf (afpColorCode = &H4) Or (afpColorCode = &HFF04) Then     'Green
            GOCA_ExtendedColorCode2ColorRGB = ColorTranslator.ToOle(Color.Lime)
            cRed = 0
            cGreen = 255
            cBlue = 0
        ElseIf (afpColorCode = &H5) Or (afpColorCode = &HFF05) Then     'Cyan
            GOCA_ExtendedColorCode2ColorRGB = ColorTranslator.ToOle(Color.Cyan)
            cRed = 0
            cGreen = 255
            cBlue = 255
        ElseIf (afpColorCode = &H6) Or (afpColorCode = &HFF06) Then     'Yellow
            GOCA_ExtendedColorCode2ColorRGB = ColorTranslator.ToOle(Color.Yellow)
            cRed = 255
            cGreen = 255
            cBlue = 0
        ElseIf (afpColorCode = &H7) Then                        'Black
            GOCA_ExtendedColorCode2ColorRGB = ColorTranslator.ToOle(Color.Black)
            cRed = 0
            cGreen = 0
            cBlue = 0
        ElseIf (afpColorCode = &H8) Then                        'Black
            GOCA_ExtendedColorCode2ColorRGB = ColorTranslator.ToOle(Color.Black)
            cRed = 0
            cGreen = 0
            cBlue = 0
        ElseIf (afpColorCode = &HFF07) Then                     'Black
            GOCA_ExtendedColorCode2ColorRGB = ColorTranslator.ToOle(Color.Black)
            cRed = 0
            cGreen = 0
            cBlue = 0
        ElseIf (afpColorCode = &HFF08) Then                     'White
            GOCA_ExtendedColorCode2ColorRGB = ColorTranslator.ToOle(Color.White)
            cRed = 255
            cGreen = 255
            cBlue = 255
        ElseIf (afpColorCode = &H9) Then                        'Dark Blue
            GOCA_ExtendedColorCode2ColorRGB = RGB(&H0, &H0, &HAA)
            cRed = 0
            cGreen = 0
            cBlue = 170
        ElseIf (afpColorCode = &HA) Then                        'Orange
            GOCA_ExtendedColorCode2ColorRGB = RGB(&HFF, &H80, &H0)
            cRed = 255
            cGreen = 128
            cBlue = 0
        ElseIf (afpColorCode = &HB) Then                        'Purple
            GOCA_ExtendedColorCode2ColorRGB = RGB(&HAA, &H0, &HAA)
            cRed = 170
            cGreen = 0
            cBlue = 170
        ElseIf (afpColorCode = &HC) Then                        'Dark Green
            GOCA_ExtendedColorCode2ColorRGB = RGB(&H0, &H92, &H0)
            cRed = 0
            cGreen = 146
            cBlue = 0
        ElseIf (afpColorCode = &HD) Then                        'Dark Turquoise
            GOCA_ExtendedColorCode2ColorRGB = RGB(&H0, &H92, &HAA)
            cRed = 0
            cGreen = 146
            cBlue = 170
        ElseIf (afpColorCode = &HE) Then                        'Mustard
            GOCA_ExtendedColorCode2ColorRGB = RGB(&HC4, &HA0, &H20)
            cRed = 196
            cGreen = 160
            cBlue = 32
        ElseIf (afpColorCode = &HF) Then                        'Gray
            GOCA_ExtendedColorCode2ColorRGB = RGB(&H83, &H83, &H83)
            cRed = 131
            cGreen = 131
            cBlue = 131
        ElseIf (afpColorCode = &H10) Then                       'Brown
            GOCA_ExtendedColorCode2ColorRGB = RGB(&H90, &H30, &H0)
            cRed = 144
            cGreen = 48
            cBlue = 0
        Else
            GOCA_ExtendedColorCode2ColorRGB = ColorTranslator.ToOle(Color.Black)
            cRed = 0
            cGreen = 0
            cBlue = 0
        End If


    End Function
    ''' <summary>
    ''' Maps a color name to its code. Names that match no case return 0, the same code as
    ''' "DEFAULT".
    ''' </summary>
    Public Function AFP_ColorName2ColorCode(ByVal colorName As String) As Integer


        ' Spaces are removed before upper-casing, so "Dark Blue" and "darkblue" both become
        ' "DARKBLUE" and give 9.
        colorName = UCase(Replace(colorName, " ", ""))

        AFP_ColorName2ColorCode = 0

        Select Case colorName
            Case "DEFAULT"
                AFP_ColorName2ColorCode = 0
            Case "BLUE"
                AFP_ColorName2ColorCode = &H1
            Case "RED"
                AFP_ColorName2ColorCode = &H2
            Case "MAGENTA"
                AFP_ColorName2ColorCode = &H3
            Case "GREEN"
                AFP_ColorName2ColorCode = &H4
            Case "CYAN"
                AFP_ColorName2ColorCode = &H5
            Case "YELLOW"
                AFP_ColorName2ColorCode = &H6
            Case "WHITE"
                AFP_ColorName2ColorCode = &H7
            Case "BLACK"
                AFP_ColorName2ColorCode = &H8
            Case "DARKBLUE"
                AFP_ColorName2ColorCode = &H9
            Case "ORANGE"
                AFP_ColorName2ColorCode = &HA
            Case "PURPLE"
                AFP_ColorName2ColorCode = &HB
            Case "DARKGREEN"
                AFP_ColorName2ColorCode = &HC
            Case "DARKTURQUOISE"
                AFP_ColorName2ColorCode = &HD
            Case "MUSTARD"
                AFP_ColorName2ColorCode = &HE
            Case "GRAY"
                AFP_ColorName2ColorCode = &HF
            Case "BROWN"
                AFP_ColorName2ColorCode = &H10
        End Select

    End Function
    ''' <summary>
    ''' Gives the display name for a code. Multi-word names keep their spaces, as in "DARK BLUE".
    ''' Plain and &amp;HFF-prefixed forms of 1 to 6 share a name, &amp;HFF07 reports "DEFAULT",
    ''' &amp;HFF08 reports "PAPER COLOR", and anything unmatched gives "UNKNOWN".
    ''' </summary>
    Public Function AFP_ColorCode2ColorName(ByVal afpColorCode As Integer) As String

        If (afpColorCode = &H0) Or (afpColorCode = &HFF00) Or (afpColorCode = &HFFFF) Then
            AFP_ColorCode2ColorName = "DEFAULT"
        ElseIf (afpColorCode = &H1) Or (afpColorCode = &HFF01) Then
            AFP_ColorCode2ColorName = "BLUE"
        ElseIf (afpColorCode = &H2) Or (afpColorCode = &HFF02) Then
            AFP_ColorCode2ColorName = "RED"
        ElseIf (afpColorCode = &H3) Or (afpColorCode = &HFF03) Then
            AFP_ColorCode2ColorName = "MAGENTA"
        ElseIf (afpColorCode = &H4) Or (afpColorCode = &HFF04) Then
            AFP_ColorCode2ColorName = "GREEN"
        ElseIf (afpColorCode = &H5) Or (afpColorCode = &HFF05) Then
            AFP_ColorCode2ColorName = "CYAN"
        ElseIf (afpColorCode = &H6) Or (afpColorCode = &HFF06) Then
            AFP_ColorCode2ColorName = "YELLOW"
        ElseIf (afpColorCode = &H7) Then
            AFP_ColorCode2ColorName = "WHITE"
        ElseIf (afpColorCode = &HFF07) Then
            AFP_ColorCode2ColorName = "DEFAULT"
        ElseIf (afpColorCode = &H8) Then
            AFP_ColorCode2ColorName = "BLACK"
        ElseIf (afpColorCode = &HFF08) Then
            AFP_ColorCode2ColorName = "PAPER COLOR"
        ElseIf (afpColorCode = &H9) Then
            AFP_ColorCode2ColorName = "DARK BLUE"
        ElseIf (afpColorCode = &HA) Then
            AFP_ColorCode2ColorName = "ORANGE"
        ElseIf (afpColorCode = &HB) Then
            AFP_ColorCode2ColorName = "PURPLE"
        ElseIf (afpColorCode = &HC) Then
            AFP_ColorCode2ColorName = "DARK GREEN"
        ElseIf (afpColorCode = &HD) Then
            AFP_ColorCode2ColorName = "DARK TURQUOISE"
        ElseIf (afpColorCode = &HE) Then
            AFP_ColorCode2ColorName = "MUSTARD"
        ElseIf (afpColorCode = &HF) Then
            AFP_ColorCode2ColorName = "GREY"
        ElseIf (afpColorCode = &H10) Then
            AFP_ColorCode2ColorName = "BROWN"
        Else
            AFP_ColorCode2ColorName = "UNKNOWN"
        End If


    End Function
    ''' <summary>
    ''' GOCA version of the name lookup. It only recognises 0 to 8, the &amp;HFF forms of 0 to 8,
    ''' and &amp;HFFFF. Both 7 and 8 are "BLACK", and codes 9 and up give "UNKNOWN".
    ''' </summary>
    Public Function GOCA_ColorCode2ColorName(ByVal afpColorCode As Integer) As String

        If (afpColorCode = &H0) Or (afpColorCode = &HFF00) Or (afpColorCode = &HFFFF) Then
            GOCA_ColorCode2ColorName = "DEFAULT"
        ElseIf (afpColorCode = &H1) Or (afpColorCode = &HFF01) Then
            GOCA_ColorCode2ColorName = "BLUE"
        ElseIf (afpColorCode = &H2) Or (afpColorCode = &HFF02) Then
            GOCA_ColorCode2ColorName = "RED"
        ElseIf (afpColorCode = &H3) Or (afpColorCode = &HFF03) Then
            GOCA_ColorCode2ColorName = "MAGENTA"
        ElseIf (afpColorCode = &H4) Or (afpColorCode = &HFF04) Then
            GOCA_ColorCode2ColorName = "GREEN"
        ElseIf (afpColorCode = &H5) Or (afpColorCode = &HFF05) Then
            GOCA_ColorCode2ColorName = "CYAN"
        ElseIf (afpColorCode = &H6) Or (afpColorCode = &HFF06) Then
            GOCA_ColorCode2ColorName = "YELLOW"
        ElseIf (afpColorCode = &H7) Then
            GOCA_ColorCode2ColorName = "BLACK"
        ElseIf (afpColorCode = &H8) Then
            GOCA_ColorCode2ColorName = "BLACK"
        ElseIf (afpColorCode = &HFF07) Then
            GOCA_ColorCode2ColorName = "DEFAULT"
        ElseIf (afpColorCode = &HFF08) Then
            GOCA_ColorCode2ColorName = "PAPER COLOR"
        Else
            GOCA_ColorCode2ColorName = "UNKNOWN"
        End If


    End Function
    ''' <summary>
    ''' Scans fields from afpStartOffset, using 1-based file positions. At each field it reads the
    ''' type and length and then jumps ahead by that length. It returns the offset of the first
    ''' field whose type equals afpFieldType, or -1 if the scan ends without a match.
    ''' </summary>
    Public Function AFPfile_FindFieldByType(ByVal afpFileName As String, ByVal afpFieldType As Integer, _
                                         Optional ByVal afpStartOffset As Long = 1, Optional ByVal openFileNumber As Integer = -1) As Long

        Dim afpOffset As Long

        Dim ffType As Integer
        Dim ffLen As Integer
        Dim fileNum As Integer             '   use existing open file number
        Dim fileLen As Long
        Dim qrefCount As Integer

        afpOffset = afpStartOffset
        ' This -1 stays as the result if the open fails and control reaches NoFileFound.
        AFPfile_FindFieldByType = -1

        If (openFileNumber < 1) Then
            ' The error handler covers only opening the file and reading its size; On Error GoTo 0
            ' turns it off for the scan itself.
            On Error GoTo NoFileFound
            Call FileNum_OpenBINARY_ReadOnly(afpFileName, fileNum)
            fileLen = FileNum_GetFileSize(fileNum)
            On Error GoTo 0
        Else
            fileNum = openFileNumber
            ' A caller-supplied file number is used as it is and is not closed at the end of this
            ' function.
            fileLen = FileNum_GetFileSize(fileNum)
        End If

        qrefCount = 0
        ' ff stays -1 unless a matching field is found, so reaching the end of the file or a bad
        ' length returns -1.
        Dim ff As Long = -1
        Do
            ' Positions are 1-based, so an offset equal to fileLen is still read and only an
            ' offset past it ends the scan.
            If (afpOffset > fileLen) Then        'EOF
                Exit Do
            End If
            Call AFPfile_ReadField(afpFileName, afpOffset, ffType, ffLen, fileNum)
            ' A length below 1 would never move the offset forward, so the scan stops here instead
            ' of looping forever.
            If (ffLen < 1) Then                  'malformed field length
                Exit Do
            End If
            If (ffType = afpFieldType) Then
                ff = afpOffset
                Exit Do
            Else
                qrefCount = qrefCount + 1
                ' The message queue is pumped after every 100
                ' non-matching fields. This keeps the window responsive during long scans.
                ' DoEvents can run other event handlers in the middle of this loop.
                If (qrefCount >= 100) Then
                    qrefCount = 0
                    Application.DoEvents()
                End If
            End If

            ' Each step moves by the length just read. A field at offset 1 with length 100 puts
            ' the next one at 101.
            afpOffset = afpOffset + ffLen
        Loop
        AFPfile_FindFieldByType = ff


        ' Only a file opened by this function is closed here.
        If (openFileNumber < 1) Then
            Call FileNum_Close(fileNum)
        End If
        ' Exit Function keeps a successful call from running the NoFileFound cleanup below.
        Exit Function

NoFileFound:
        If (openFileNumber < 1) Then
            Call FileNum_Close(fileNum)
        End If
        AFPfile_FindFieldByType = -1

    End Function


    ''' <summary>
    ''' Walks a page from bpgOffset to its end-page field and reports its size, units, name and byte
    ''' span. A page-descriptor (PGD) field sets the size and units outright. A begin-page (BPG)
    ''' field can point to a resource object whose extents replace them only when larger. IMM fields
    ''' only record a name that a BPG met later in this scan will use. It returns False only when
    ''' opening the file or reading its size fails.
    ''' </summary>
    Public Function AFPread_GetObjectExtents_BPG(ByVal afpFileName As String, ByVal bpgOffset As Long, _
                                             ByRef bpgWidth As Integer, ByRef bpgHeight As Integer, _
                                             ByRef bpgDPIx As Integer, ByRef bpgDPIy As Integer, ByRef bpgExtentBYTES As Integer, _
                                             ByRef bpgName As String, _
                                             ByVal ExternalResourcePaths As String, _
                                             Optional ByVal openFileNumber As Integer = -1) As Boolean


        'This function cycles through every field in a page (up to the EPG)
        '   bpgWidth/bpgHeight = total page dimensions

        Dim fType As Integer
        Dim fLen As Integer

        Dim bpgBytes() As Byte

        Dim pgVRF As String       'Name returned by the IMM
        Dim pgRRG As String       'Page Referenced Resource Group File
        Dim pgW As Integer
        Dim pgH As Integer

        Dim bpgXmax As Integer, bpgYmax As Integer

        Dim bmmResFile As String
        Dim bmmOffset As Long
        Dim bmmLPU As Integer, bmmLPV As Integer

        Dim bmmExtentX As Integer, bmmExtentY As Integer
        Dim bmmLogPgX0 As Integer, bmmLogPgY0 As Integer
        Dim bmmOffsetY As Integer, bmmOffsetX As Integer

        Dim fileNum As Integer             '   use existing open file number
        Dim fileLen As Long

        Dim bpgPos As Long
        Dim bpgBMMoffsetBYTES As Integer
        Dim imExtentBYTES As Integer
        Dim imOffsetBYTES As Integer
        Dim aLPI As Integer, bLPI As Integer

        bpgWidth = 0
        bpgHeight = 0
        bpgDPIx = 0
        bpgDPIy = 0
        bpgName = ""
        bpgExtentBYTES = 0

        bpgPos = bpgOffset
        ' Only the open and size steps jump to NoBPGfound, because On Error GoTo 0 follows them.
        On Error GoTo NoBPGfound
        If (openFileNumber < 1) Then
            Call FileNum_OpenBINARY_ReadOnly(afpFileName, fileNum)
        Else
            fileNum = openFileNumber
        End If
        fileLen = FileNum_GetFileSize(fileNum)
        On Error GoTo 0

        pgRRG = ""
        pgVRF = ""
        bmmResFile = ""

        ' Units start at 1 and maxima at 0, so the first positive ratio checked below always
        ' replaces them.
        aLPI = 1
        bLPI = 1
        Do
            If (bpgPos >= fileLen) Then
                'eof
                Exit Do
            End If
            Call AFPfile_ReadField("", bpgPos, fType, fLen, fileNum)
            If (fLen < 1) Then
                'malformed field length
                Exit Do
            End If
            ' The length is added before the type test, so the total includes the end-page field.
            ' For example, BPG 20 + PGD 30 + EPG 16 bytes gives 66.
            bpgExtentBYTES = bpgExtentBYTES + fLen
            If (fType = AFP_EPG) Then
                'End of page
                Exit Do
            ElseIf (fType = AFP_BPG) Then
                'Begin Page
                ReDim bpgBytes(0 To fLen - 1)

                ' The whole field is read into a buffer sized to its length before its parts are
                ' pulled out.
                Call FileNum_Binary_GetBytes(fileNum, bpgPos, -1, bpgBytes)
                Call AFP_GetBPGinfo_Bytes(bpgBytes, fLen, bpgName, pgRRG, pgW, pgH)
                ' The page name is extracted in EBCDIC and converted to ASCII only here.
                bpgName = AFP_ebcdic2ascii_String(bpgName)

                ' pgVRF holds whatever name the most recent IMM field earlier in this scan
                ' supplied. With none read yet it is empty, and only the BPG's own pgRRG is used.
                If (pgVRF <> "") And (pgRRG = "") Then
                    'Some applications use pgVRF to point directly to the Resource Group or
                    '   redundantly specify both pgVRF and pgRRG - very inconsistent
                    pgRRG = pgVRF
                End If
                If (pgRRG <> "") Then
                    ' A width below 1 is replaced by the height before it is passed on to the BMM
                    ' lookup.
                    If (pgW < 1) Then
                        pgW = pgH
                    End If

                    '   now check the RRG file to get the extents of the subordinate objects
                    Call AFPread_GetResourceInfo_EBCDIC(afpFileName, pgRRG, bmmResFile, bmmOffset, 0, ExternalResourcePaths)
                    If (bmmOffset > 0) Then
                        If (bmmResFile = afpFileName) Then
                            ' bpgBMMoffsetBYTES is passed as the open-file argument of
                            ' AFPread_GetObjectExtents_BMM. It is the current file number when the
                            ' object sits in this same file, or -1 so the callee opens the other
                            ' file itself.
                            bpgBMMoffsetBYTES = fileNum             'the object file is already open
                        Else
                            bpgBMMoffsetBYTES = -1                  'the object is outside this file - open it once
                        End If
                        Call AFPread_GetObjectExtents_BMM(bmmResFile, bmmOffset, pgW, _
                                                    bmmLogPgX0, bmmLogPgY0, _
                                                    bmmLPU, bmmLPV, _
                                                    bmmExtentX, bmmExtentY, _
                                                    0, "", ExternalResourcePaths, bpgBMMoffsetBYTES)
                        ' These copies of the last object's origin are checked after the loop to
                        ' decide whether its extent is added.
                        bmmOffsetX = bmmLogPgX0
                        bmmOffsetY = bmmLogPgY0
                        ' The product test keeps a zero unit value from being used as a divisor in
                        ' the ratio comparisons.
                        If (bmmLPU * bmmLPV) > 0 Then

                            'Use the image dimensions in the RRG to set the overall page size
                            If (bmmLogPgX0 / bmmLPU > bpgXmax / aLPI) Then
                                bpgXmax = bmmLogPgX0 + imOffsetBYTES
                                aLPI = bmmLPU
                            End If
                            If (bmmLogPgY0 / bmmLPV > bpgYmax / bLPI) Then
                                bpgYmax = bmmLogPgY0 + imExtentBYTES
                                bLPI = bmmLPV
                            End If
                        End If
                    End If
                End If
            ElseIf (fType = AFP_PGD) Then
                ReDim bpgBytes(0 To fLen - 1)
                Call FileNum_Binary_GetBytes(fileNum, bpgPos, -1, bpgBytes)
                ' The PGD's origins and units are read into the same variables the BMM call uses,
                ' so later code sees whichever of the two ran last.
                Call AFP_GetPGDinfo_Bytes(bpgBytes, bmmLogPgX0, bmmLogPgY0, bmmLPU, bmmLPV)
                ' Both are zeroed here, so the sums below and in the BPG branch equal the logical
                ' origins alone.
                imOffsetBYTES = 0
                imExtentBYTES = 0
                ' A PGD with usable units overwrites earlier values without any ratio test, unlike
                ' the BPG branch.
                If (bmmLPU * bmmLPV) > 0 Then
                    'initialize values - this PGD always wins
                    bpgXmax = bmmLogPgX0 + imOffsetBYTES      'left page margin - LogicalPageXAddRes + imOffsetBYTES
                    aLPI = bmmLPU                             'page width - LogicalPageUnits
                    bpgYmax = bmmLogPgY0 + imExtentBYTES      'top page margin - LogicalPageYAddRes + imExtentBYTES
                    bLPI = bmmLPV                             'page height - LogicalPageValues
                End If
            ElseIf (fType = AFP_IMM) Then
                ReDim bpgBytes(0 To fLen - 1)
                Call FileNum_Binary_GetBytes(fileNum, bpgPos, -1, bpgBytes)
                ' The name recorded here only takes effect if a BPG field comes later in this
                ' scan.
                Call AFP_GetIMMinfo_Bytes(bpgBytes, pgVRF)
            End If

            ' The position moves by the reported length, in the same way as in
            ' AFPfile_FindFieldByType.
            bpgPos = bpgPos + fLen
        Loop

        ' The file is closed before the results are computed, and only when this function opened
        ' it.
        If (openFileNumber < 1) Then
            Call FileNum_Close(fileNum)
        End If

        ' When the last object origin is 0 or below, its extent is added to the maximum. If no
        ' object was read, both values are still 0 and the sum does not change.
        If (bmmOffsetX <= 0) Then
            bpgXmax = bpgXmax + bmmExtentX
        End If
        If (bmmOffsetY <= 0) Then
            bpgYmax = bpgYmax + bmmExtentY
        End If

        bpgWidth = bpgXmax
        bpgHeight = bpgYmax
        ' The reported DPI values are the unit values of whichever source won above, and stay 1
        ' when none did.
        bpgDPIx = aLPI
        bpgDPIy = bLPI


        ' True means the scan ran, not that a page or any PGD was found; sizes may still be 0.
        AFPread_GetObjectExtents_BPG = True

        Exit Function

' On failure every out-value is cleared, so callers get no values left over from an earlier call.
NoBPGfound:
        bpgWidth = 0
        bpgHeight = 0
        bpgDPIx = 0
        bpgDPIy = 0
        bpgName = ""
        bpgExtentBYTES = 0
        If (openFileNumber < 1) Then
            Call FileNum_Close(fileNum)
        End If
        AFPread_GetObjectExtents_BPG = False
    End Function

    Public Function AFPread_GetPageInfo(ByVal afpFileName As String, ByVal afpPageOffset As Long, _
                                   ByRef afpPageW As Integer, ByRef afpPageH As Integer, _
                                   ByRef afpPageDPIx As Integer, ByRef afpPageDPIy As Integer, _
                                   ByRef afpPageName As String, _
                                   ByVal ExternalResourcePaths As String) As Boolean
        ' Thin wrapper that passes a literal 0 for the ByRef byte span, so that result is thrown
        ' away. It passes no open file number, so the callee opens and closes the file itself.
        AFPread_GetPageInfo = AFPread_GetObjectExtents_BPG(afpFileName, afpPageOffset, afpPageW, afpPageH, afpPageDPIx, afpPageDPIy, 0, _
                                               afpPageName, ExternalResourcePaths)
    End Function

End Class
