Option Strict Off
Option Explicit On

Imports VB = Microsoft.VisualBasic
Partial Friend Class clsConvert_AFP2DC

    'PTOCA interpreator (BPT-IO)

    'NOTE: This program code requires references: clsAFP.vb


    Private Function AFP2DC_DoBPT(ByVal imageDC As Integer, ByVal pgWidth As Integer, ByVal pgHeight As Integer, ByVal afpFileNumber As Integer, ByRef afpFileOffset As Long, ByVal afpFileSize As Long, ByRef mcfAFPfontArray() As AFPfont, ByVal PageDPIx As Integer, ByVal PageDPIy As Integer, ByVal imageDPIx As Integer, ByVal imageDPIy As Integer, ByVal mmapSupressionID As Integer, ByVal lndOffsetIL As Integer, ByVal lndOffsetBL As Integer, ByVal lndOrientIL As Integer, ByVal lndOrientBL As Integer) As Boolean
        Dim loopNum As Integer
        Dim AFPfieldLen As Integer
        Dim cmdIDcode As Integer
        Dim cmdLen As Integer
        Dim dataLen As Integer
        Dim dataPos As Integer
        Dim useFont As AFPfont
        Dim pgDataBytes() As Byte
        Dim pgDataLen As Integer
        Dim pgDataPos As Long
        Dim PTOCAdata() As Byte
        Dim BSU_value As Integer
        Dim ptCoordinateX As Double
        Dim ptCoordinateY As Double
        Dim sfOffsetIL As Integer
        Dim sfOffsetBL As Integer
        Dim sfSlope As Integer
        Dim sfRotation As Integer
        Dim sfColorR As Integer
        Dim sfColorG As Integer
        Dim sfColorB As Integer
        Dim sfColorName As String = ""
        Dim ptOutBytes(0) As Byte
        Dim ptCharPos As Integer
        Dim ptCharInc As Integer
        Dim ptCurrPos As Integer
        Dim ptCurrInc As Integer
        Dim newTempBLoffset As Boolean
        Dim newBLoffset As Integer
        Dim AFPfontIndex As Integer

        ' Each call starts from the defaults in AFP2DC_ClearTextState, so position, orientation,
        ' font number, color, suppression and temporary baseline offset never carry over from an
        ' earlier text object through the class-level AFP2DC_CurrTextState.
        Call AFP2DC_ClearTextState(AFP2DC_CurrTextState)

        ' The caller's landscape offsets and orientations are kept in the text state. The local
        ' offsets are then zeroed, so the DBR and DIR draw calls below receive 0 for both offset
        ' arguments.
        AFP2DC_CurrTextState.LND_OffsetIL = lndOffsetIL
        AFP2DC_CurrTextState.LND_OffsetBL = lndOffsetBL
        AFP2DC_CurrTextState.LND_OrientIL = lndOrientIL
        AFP2DC_CurrTextState.LND_OrientBL = lndOrientBL
        lndOffsetIL = 0
        lndOffsetBL = 0

        pgDataPos = afpFileOffset
        ' Highest valid index of the font array. SCFL and TRN index the array only when the
        ' current font number lies in 0..AFPfontIndex.
        AFPfontIndex = ArrayAFPfont_GetUBound(mcfAFPfontArray)

        Dim pixelFactorX As Single
        Dim pixelFactorY As Single

        ' Ratio of page DPI to image DPI; for example, PageDPIx 1440 over imageDPIx 300 gives 4.8.
        ' The rule draws receive these factors.
        pixelFactorX = PageDPIx / imageDPIx
        pixelFactorY = PageDPIy / imageDPIy

        ' The page size is scaled by the same ratio; with factor 4.8 a width of 2550 becomes
        ' 12240, rounded back to Integer under Option Strict Off. These scaled sizes are what the
        ' coordinate conversions and all draw calls receive.
        pgWidth = pgWidth * pixelFactorX
        pgHeight = pgHeight * pixelFactorY

        ' useFont stays Nothing until an SCFL sequence selects a font, so text drawn before any
        ' SCFL is passed a Nothing font.
        useFont = Nothing
        ReDim PTOCAdata(0)

        ' Reads fields one by one from afpFileOffset until the ending field code is met or the
        ' offset passes afpFileSize.
        Do While afpFileOffset <= afpFileSize
            'Get Field
            Call modAFP.AFPfile_ReadField("", afpFileOffset, cmdIDcode, AFPfieldLen, afpFileNumber)

            ' This field code ends the loop without advancing; the skip after the loop then moves
            ' past it using the length ReadField reported.
            If cmdIDcode = &HD3A99B Then
                'Exit Loop
                Exit Do
            Else
                ' Only this field code is parsed as control sequences. Its data is gathered into
                ' PTOCAdata, with pgDataLen as the byte count and dataPos as the amount the file
                ' offset is advanced afterwards.
                If cmdIDcode = &HD3EE9B Then
                    Call modAFP.AFPfile_ReadFieldData_Segmented("", afpFileOffset, PTOCAdata, pgDataLen, dataLen, dataPos, afpFileNumber)

                    ptCurrPos = 0
                    pgDataBytes = PTOCAdata
                    AFPfieldLen = pgDataLen
                    ptCharPos = ptCurrPos

                    ' Walks the control sequences and stops once fewer than two bytes remain. Each
                    ' pass advances ptCharPos by the cmdLen reported for that sequence, including
                    ' ids that the Select ignores.
                    Do While ptCharPos < (AFPfieldLen - 1)
                        ' Reads the id and length of the sequence at ptCharPos. The handlers below
                        ' are given the same ptCharPos, which this loop moves by cmdLen at the
                        ' bottom.
                        Call modAFP.AFPfield_ReadControlSequence_Bytes(pgDataBytes, ptCharPos, cmdIDcode, cmdLen)
                        Select Case cmdIDcode
                            Case 242 'BSU
                                Call modAFP.PTOCA_GetBSUinfo_Bytes(pgDataBytes, ptCharPos, BSU_value)
                                ' Suppression turns on only for a positive BSU id equal to
                                ' mmapSupressionID, while ESU turns it off whatever its id. Only
                                ' the DBR and DIR rule draws check the flag, so TRN and RPS text
                                ' is drawn either way.
                                If BSU_value > 0 And BSU_value = mmapSupressionID Then
                                    AFP2DC_CurrTextState.SupressionEnabled = True
                                End If

                            Case 244 'ESU
                                Call modAFP.PTOCA_GetESUinfo_Bytes(pgDataBytes, ptCharPos, BSU_value)
                                AFP2DC_CurrTextState.SupressionEnabled = False

                            ' AMI and AMB set an absolute inline or baseline position, while RMI
                            ' and RMB below add the read amount to the current one.
                            Case 198 'AMI
                                Call modAFP.PTOCA_GetAMIinfo_Bytes(pgDataBytes, ptCharPos, BSU_value)
                                AFP2DC_CurrTextState.ILposition = BSU_value

                            Case 210 'AMB
                                Call modAFP.PTOCA_GetAMBinfo_Bytes(pgDataBytes, ptCharPos, BSU_value)
                                AFP2DC_CurrTextState.BLposition = BSU_value

                            Case 200 'RMI
                                Call modAFP.PTOCA_GetRMIinfo_Bytes(pgDataBytes, ptCharPos, BSU_value)
                                AFP2DC_CurrTextState.ILposition = AFP2DC_CurrTextState.ILposition + BSU_value

                            Case 212 'RMB
                                Call modAFP.PTOCA_GetRMBinfo_Bytes(pgDataBytes, ptCharPos, BSU_value)
                                AFP2DC_CurrTextState.BLposition = AFP2DC_CurrTextState.BLposition + BSU_value

                            ' An orientation change keeps the current point fixed on the page: the
                            ' position is turned into page X/Y with the old rotations, then back
                            ' into IL/BL with the new ones.
                            Case 246 'STO
                                Call modAFP.PTOCA_GetSTOinfo_Bytes(pgDataBytes, ptCharPos, sfRotation, sfSlope)

                                'get the unrotated coordinates ...
                                Call AFP2DC_GetXYfromIB(AFP2DC_CurrTextState.ILposition, AFP2DC_CurrTextState.BLposition, AFP2DC_CurrTextState.ILRotation, AFP2DC_CurrTextState.BLrotation, pgWidth, pgHeight, ptCoordinateX, ptCoordinateY)

                                'apply new rotation
                                AFP2DC_CurrTextState.ILRotation = sfRotation
                                AFP2DC_CurrTextState.BLrotation = sfSlope

                                'get new IL and BL coordinates
                                Call AFP2DC_GetIBfromXY(ptCoordinateX, ptCoordinateY, AFP2DC_CurrTextState.ILRotation, AFP2DC_CurrTextState.BLrotation, pgWidth, pgHeight, AFP2DC_CurrTextState.ILposition, AFP2DC_CurrTextState.BLposition)

                            ' SIM sets the inline margin that BLN returns to, and SBI sets the
                            ' baseline step that BLN adds.
                            Case 192 'SIM
                                Call modAFP.PTOCA_GetSIMinfo_Bytes(pgDataBytes, ptCharPos, AFP2DC_CurrTextState.ILmargin)

                            Case 208 'SBI
                                Call modAFP.PTOCA_GetSBIinfo_Bytes(pgDataBytes, ptCharPos, AFP2DC_CurrTextState.BLincrement)

                            ' New line: for example, BLposition 2000 with BLincrement 240 becomes
                            ' 2240, and ILposition resets to ILmargin.
                            Case 216 'BLN
                                AFP2DC_CurrTextState.BLposition = AFP2DC_CurrTextState.BLposition + AFP2DC_CurrTextState.BLincrement
                                AFP2DC_CurrTextState.ILposition = AFP2DC_CurrTextState.ILmargin

                            ' DBR and DIR draw from the current IL/BL position with the current
                            ' rotations and color. They pass the two values read from the sequence
                            ' plus the pixel factors, and nothing is drawn while suppression is
                            ' on.
                            Case 230 'DBR
                                'rule
                                Call modAFP.PTOCA_GetDBRinfo_Bytes(pgDataBytes, ptCharPos, sfOffsetIL, sfOffsetBL)
                                If Not AFP2DC_CurrTextState.SupressionEnabled Then
                                    Call AFP2DC_DoBPT_DrawDBR(imageDC, pgWidth, pgHeight, AFP2DC_CurrTextState.ILposition, AFP2DC_CurrTextState.BLposition, AFP2DC_CurrTextState.ILRotation, AFP2DC_CurrTextState.BLrotation, sfOffsetIL, sfOffsetBL, AFP2DC_CurrTextState.ColorRGB, pixelFactorX, pixelFactorY, lndOffsetIL, lndOffsetBL)
                                End If

                            Case 228 'DIR
                                'rule
                                Call modAFP.PTOCA_GetDIRinfo_Bytes(pgDataBytes, ptCharPos, sfOffsetIL, sfOffsetBL)
                                If Not AFP2DC_CurrTextState.SupressionEnabled Then
                                    Call AFP2DC_DoBPT_DrawDIR(imageDC, pgWidth, pgHeight, AFP2DC_CurrTextState.ILposition, AFP2DC_CurrTextState.BLposition, AFP2DC_CurrTextState.ILRotation, AFP2DC_CurrTextState.BLrotation, sfOffsetIL, sfOffsetBL, AFP2DC_CurrTextState.ColorRGB, pixelFactorX, pixelFactorY, lndOffsetIL, lndOffsetBL)
                                End If

                            ' The text bytes are drawn with the current font. Afterwards useFont
                            ' is stored back into the array slot for the current font number when
                            ' that number is in range, so the slot matches the font the text was
                            ' drawn with.
                            Case 218 'TRN
                                'get the control bytes
                                Call modAFP.PTOCA_GetTRNinfo_Bytes(pgDataBytes, ptCharPos, ptOutBytes, ptCharInc)

                                'draw it ...
                                Call AFP2DC_DoBPT_DrawText(imageDC, ptOutBytes, ptCharInc, useFont, pgWidth, pgHeight, PageDPIx, PageDPIy, imageDPIx, imageDPIy, ptCharInc)

                                If AFP2DC_CurrTextState.FontNumber >= 0 And AFP2DC_CurrTextState.FontNumber <= AFPfontIndex Then
                                    mcfAFPfontArray(AFP2DC_CurrTextState.FontNumber) = useFont
                                End If


                            ' RPS draws the same way but passes ptCurrInc, the third value from
                            ' the repeat-string read, as the last argument, where TRN passes
                            ' ptCharInc again. The font array is not updated here.
                            Case 238 'RPS
                                'repeat string
                                Call modAFP.PTOCA_GetRPSinfo_Bytes(pgDataBytes, ptCharPos, ptOutBytes, ptCharInc, ptCurrInc)

                                'draw it ...
                                Call AFP2DC_DoBPT_DrawText(imageDC, ptOutBytes, ptCharInc, useFont, pgWidth, pgHeight, PageDPIx, PageDPIy, imageDPIx, imageDPIy, ptCurrInc)

                            ' The adjustment is only stored in the text state; nothing in this
                            ' function applies it.
                            Case 194 'SIA
                                'PTOCA TRN adjust increment
                                Call modAFP.PTOCA_GetSIAinfo_Bytes(pgDataBytes, ptCharPos, AFP2DC_CurrTextState.CharIncAdjust)

                            ' BROWN is replaced by the file's spot brown when that color is set,
                            ' and an UNKNOWN or empty name gets a fixed 100,125,100. RGB then
                            ' packs R + G*256 + B*65536, so 100,125,100 gives 6585700.
                            Case 116 'STC
                                'text color

                                Call modAFP.PTOCA_GetSTCinfo_Bytes(pgDataBytes, ptCharPos, sfColorR, sfColorG, sfColorB, sfColorName)
                                If sfColorName = "BROWN" Then
                                    If Not AFP2DC_CurrFileState.spotBrown.IsEmpty Then
                                        sfColorR = AFP2DC_CurrFileState.spotBrown.R
                                        sfColorG = AFP2DC_CurrFileState.spotBrown.G
                                        sfColorB = AFP2DC_CurrFileState.spotBrown.B
                                    End If
                                End If
                                If sfColorName = "UNKNOWN" Or sfColorName = "" Then
                                    sfColorR = 100
                                    sfColorG = 125
                                    sfColorB = 100
                                End If
                                AFP2DC_CurrTextState.ColorRGB = RGB(sfColorR, sfColorG, sfColorB)

                            ' Only the RGB outputs are used; the five zero arguments fill the
                            ' remaining parameters.
                            Case 128 'SEC
                                Call modAFP.PTOCA_GetSECinfo_Bytes(pgDataBytes, ptCharPos, sfColorR, sfColorG, sfColorB, 0, 0, 0, 0, 0)
                                AFP2DC_CurrTextState.ColorRGB = RGB(sfColorR, sfColorG, sfColorB)

                            ' Overstrike and underscore settings, like SVI below, are only
                            ' recorded in the text state here.
                            Case 114 'OVS
                                'overstrike
                                Call modAFP.PTOCA_GetOVSinfo_Bytes(pgDataBytes, ptCharPos, AFP2DC_CurrTextState.OS_CharVal, AFP2DC_CurrTextState.OS_Enabled, AFP2DC_CurrTextState.OS_BypassRMI, AFP2DC_CurrTextState.OS_BypassAMI, AFP2DC_CurrTextState.OS_BypassSpace)

                            Case 118 'USC
                                Call modAFP.PTOCA_GetUSCinfo_Bytes(pgDataBytes, ptCharPos, AFP2DC_CurrTextState.UL_Enabled, AFP2DC_CurrTextState.UL_BypassRMI, AFP2DC_CurrTextState.UL_BypassAMI, AFP2DC_CurrTextState.UL_BypassSpace)


                            Case 196 'SVI
                                Call modAFP.PTOCA_GetSVIinfo_Bytes(pgDataBytes, ptCharPos, AFP2DC_CurrTextState.VarSpaceInc)

                            ' An in-range font number selects that array entry, and any other
                            ' number gets a font from AFP2DC_GetEmptyAFPfont, so useFont is set
                            ' after any SCFL.
                            Case 240 'SCFL
                                Call modAFP.PTOCA_GetSCFLinfo_Bytes(pgDataBytes, ptCharPos, AFP2DC_CurrTextState.FontNumber)
                                If AFP2DC_CurrTextState.FontNumber >= 0 And AFP2DC_CurrTextState.FontNumber <= AFPfontIndex Then

                                    useFont = mcfAFPfontArray(AFP2DC_CurrTextState.FontNumber)

                                Else
                                    Call AFP2DC_GetEmptyAFPfont(useFont)
                                End If

                            ' These are accepted and skipped; ptCharPos still moves past them by
                            ' cmdLen.
                            Case 248, 43 'NOP, escape

                            ' A move flagged temporary adds to the running tempBLoffset, so +30
                            ' twice gives 60. Any other TBM resets it to 0.
                            Case 120 'TBM
                                'temporary baseline move
                                Call modAFP.PTOCA_GetTBMinfo_Bytes(pgDataBytes, ptCharPos, newBLoffset, newTempBLoffset)

                                If Not newTempBLoffset Then
                                    'clear temp BL
                                    AFP2DC_CurrTextState.tempBLoffset = 0
                                Else
                                    'use temp BL
                                    AFP2DC_CurrTextState.tempBLoffset = AFP2DC_CurrTextState.tempBLoffset + newBLoffset
                                End If

                        End Select

                        ' Yields to the Windows message loop, first after 102 sequences and then
                        ' every 101, so the UI stays responsive on long text objects.
                        If loopNum > 100 Then
                            loopNum = 0
                            System.Windows.Forms.Application.DoEvents()
                        End If
                        loopNum = loopNum + 1

                        ptCharPos = ptCharPos + cmdLen

                    Loop

                    ' Advances past the whole field data by the amount reported from the segmented
                    ' read, not by the single field length.
                    afpFileOffset = afpFileOffset + dataPos
                Else
                    'skip field
                    afpFileOffset = afpFileOffset + AFPfieldLen

                End If
            End If
        Loop


        'skip BT field
        afpFileOffset = afpFileOffset + AFPfieldLen

        'OK
        AFP2DC_DoBPT = True

        ' The result is only ever set to True, so reaching the ending field and running past
        ' afpFileSize both return True.
        Return AFP2DC_DoBPT
    End Function


    ''' <summary>
    ''' Inverse of AFP2DC_GetXYfromIB for the eight IL/BL rotation pairs handled; for example, IL 0
    ''' with BL 270, X 1000, Y 3000 and pageHeight 15840 gives IL 1000 and BL 12840. A known IL
    ''' rotation with an unhandled BL rotation assigns nothing, so the ByRef outputs keep the
    ''' caller's values. An unknown IL rotation copies X and Y straight through.
    ''' </summary>
    Public Sub AFP2DC_GetIBfromXY(ByVal coordinateX As Double, ByVal coordinateY As Double, ByVal RotationIL As Integer, ByVal RotationBL As Integer, ByVal pageWidth As Integer, ByVal pageHeight As Integer, ByRef coordinateIL As Double, ByRef coordinateBL As Double)
        'This performs the opposite of the BPT-IO function AFP2DC_GetXYfromIB
        Select Case RotationIL
            Case 0 'IL==0
                Select Case RotationBL
                    Case 90 'BL==90
                        coordinateIL = coordinateX
                        coordinateBL = coordinateY
                    Case 270 'BL==270
                        coordinateIL = coordinateX
                        coordinateBL = pageHeight - coordinateY
                End Select
            Case 90 'IL = 90
                Select Case RotationBL
                    ' For IL 90 with BL 180, the baseline is measured from the right edge: X 2000
                    ' on a page 12240 wide gives BL 10240, and IL takes Y unchanged.
                    Case 180 'BL==180
                        coordinateBL = pageWidth - coordinateX
                        coordinateIL = coordinateY
                    Case 0 'BL==0
                        coordinateBL = coordinateX
                        coordinateIL = coordinateY
                End Select
            Case 180 'IL == 180
                Select Case RotationBL
                    Case 270 'BL==270
                        coordinateIL = pageWidth - coordinateX
                        coordinateBL = pageHeight - coordinateY
                    Case 90 'BL==90
                        coordinateIL = pageWidth - coordinateX
                        coordinateBL = coordinateY
                End Select
            Case 270 'IL = 270
                Select Case RotationBL
                    Case 0  'BL==0
                        coordinateBL = coordinateX
                        ' With IL 270, the inline value is measured from the bottom edge, so IL is
                        ' pageHeight minus Y in both of its cases.
                        coordinateIL = pageHeight - coordinateY
                    Case 180 'BL==180
                        coordinateBL = pageWidth - coordinateX
                        coordinateIL = pageHeight - coordinateY
                End Select
            Case Else
                coordinateIL = coordinateX
                coordinateBL = coordinateY
        End Select
    End Sub

    '{---------------------------------------------------------
    'convert bytes to a string
    '---------------------------------------------------------}
    Private Function ArrayB_GetString(ByRef byteArray() As Byte, ByVal strStartPos As Integer, ByVal strLength As Integer) As String
        Dim txtString As String
        ' A length below 1 returns an empty string without reading the array.
        If (strLength < 1) Then
            ArrayB_GetString = ""
        Else
            ' one character per byte, as Chr gives it (the ANSI code page), from strStartPos on
            If strLength > byteArray.Length - strStartPos Then strLength = byteArray.Length - strStartPos
            ' The length has already been clamped to the bytes left after strStartPos: with a
            ' 10-byte array, start 8 and length 5, only 2 characters are returned.
            txtString = System.Text.Encoding.GetEncoding(System.Globalization.CultureInfo.CurrentCulture.TextInfo.ANSICodePage).GetString(byteArray, strStartPos, strLength)
            ArrayB_GetString = txtString
        End If
    End Function

    ''' <summary>
    ''' Resets every field the interpreter uses. The default IL rotation 0 with BL rotation 90 is
    ''' the pair for which AFP2DC_GetIBfromXY passes X and Y through unchanged.
    ''' </summary>
    Private Sub AFP2DC_ClearTextState(ByRef currTextState As AFP2DC_PTOCAstate)
        'reset vars
        currTextState.SupressionEnabled = False
        currTextState.tempBLoffset = 0
        currTextState.ILposition = 0
        currTextState.BLposition = 0
        currTextState.ILRotation = 0
        currTextState.BLrotation = 90
        currTextState.ILmargin = 0
        currTextState.BLincrement = 0
        currTextState.FontNumber = 0
        ' The color is held as a packed OLE color, the same form that RGB() produces for STC and
        ' SEC.
        currTextState.ColorRGB = ColorTranslator.ToOle(Color.Black)
        currTextState.VarSpaceInc = 65535

        currTextState.CharIncAdjust = 0

        currTextState.UL_Enabled = False
        currTextState.UL_BypassRMI = False
        currTextState.UL_BypassAMI = False
        currTextState.UL_BypassSpace = False

        currTextState.OS_Enabled = False
        currTextState.OS_BypassRMI = False
        currTextState.OS_BypassAMI = False
        currTextState.OS_BypassSpace = False
        currTextState.OS_CharVal = -1

        ' The landscape fields default to the same 0/90 orientation pair and zero offsets;
        ' AFP2DC_DoBPT overwrites them with its arguments right after clearing.
        currTextState.LND_OffsetBL = 0
        currTextState.LND_OffsetIL = 0
        currTextState.LND_OrientIL = 0
        currTextState.LND_OrientBL = 90

    End Sub

End Class
