#Region "Imports"
Imports System.Math
Imports System.Drawing.Color
Imports System.Drawing.Drawing2D
Imports System.Drawing.Graphics
Imports System.Drawing.Imaging
Imports System.Runtime.InteropServices
Imports VB = Microsoft.VisualBasic
#End Region

Partial Friend Class clsConvert_AFP2DC

#Region "AFP Binary-Barcodes"
    ' AFP Binary-Barcode-Data Functions are found in the main clsAFP-Module
#End Region

#Region "DC-Functions for AFP BBC (Binary Barcodes)"

    ''' <summary>
    ''' Walks the structured fields of one bar-code object, starting at afpFileOffset, until an End
    ''' field (&amp;HD3A9EB) or the end of the file. Values from the OBP, OBD, BDD and MBC fields
    ''' are collected into locals. Each BDA field is drawn into a single device context, which is
    ''' created at the first BDA. On return, the ByRef outputs hold the DC handle, its size and dpi,
    ''' the area position and rotation, and the number of bytes consumed. The result is always True.
    ''' </summary>
    Function AFP2DC_DrawBBC(ByVal afpFileNumber As Integer, ByRef afpFileOffset As Long, ByVal afpFileSize As Long,
                            ByRef retImgDC As Integer,
                            ByRef retImgDCwidth As Integer, ByRef retImgDCheight As Integer,
                            ByRef retImgDCdpiX As Integer, ByRef retImgDCdpiY As Integer,
                            ByRef retImgXpos As Integer, ByRef retImgYpos As Integer,
                            ByRef retAreaXrot As Integer, ByRef retObjNumBytes As Integer,
                            Optional ByVal drawDebugMarks As Boolean = False
                           ) As Boolean

        ' Decode and draw the Barcode-Data.
        Dim retValue As Boolean

        ' retImgDC = 0 also marks that no DC exists yet; the first BDA field tests it to create
        ' the DC only once.
        retImgDC = 0
        ' Each loop pass adds the field length it skipped, so after the loop this holds the bytes
        ' of all fields before the End field.
        retObjNumBytes = 0

        Dim StartPosition As Long

        StartPosition = afpFileOffset

        Dim AFPsfid As Integer
        Dim AFPsfLen As Integer

        ' Filled by AFP_GetBDDinfo_Bytes and passed on unchanged to every drawing routine.
        Dim BDDminBarWidth As Double
        Dim BDDminBarHeight As Integer

        Dim BDDdpiX As Integer
        Dim BDDdpiY As Integer


        ' Becomes the DC size and the returned image size; 0 or &HFFFF is replaced by the OBD
        ' object size.
        Dim BDDmaxWidth As Integer
        Dim BDDmaxHeight As Integer

        Dim BDDc1 As Double
        Dim OBPorientation As Integer
        Dim OBPyOrientation As Integer
        Dim BDDmodifier As Integer
        Dim BDDfontLocalId As Integer
        Dim BDDusageFlags As Double

        ' The color-code is "white=0=FF" and "black=1=00".
        Dim BDDexecColorCode As Integer


        ' The OBD object size is only used as a fallback for the BDD maximum width and height.
        Dim OBDxObjectPos As Integer
        Dim OBDyObjectPos As Integer

        Dim OBDxObjectSize As Integer
        Dim OBDyObjectSize As Integer

        ' The OBP area offset is returned as the image position (retImgXpos / retImgYpos).
        Dim OBPxAreaOset As Integer
        Dim OBPyAreaOset As Integer
        Dim OBPxOsetPrintDirection As Integer
        Dim OBPyOsetPrintDirection As Integer
        Dim OBPxOsetInline As Integer
        Dim OBPyOsetInline As Integer

        Dim MBCtextRot As Byte ' Text-Rotation
        ' Counts the BDA fields seen and is also the next free index in BDAsetArray.
        Dim BDAnumBytesSet As Integer = 0
        Dim BDAcodeType As Integer
        Dim BDAdataFlag1 As Boolean
        Dim BDAdataFlag2 As Boolean
        Dim BDAcheckDigit As Boolean
        Dim BDAttdataCode As Boolean
        Dim BDAxOffset As Integer
        Dim BDAyOffset As Integer
        ' Receives the bar-code bytes from AFP_GetBDAinfo_Bytes; only the first BDAdataLength
        ' bytes are used.
        Dim BDAdataPattern(0) As Byte
        Dim BDAdataLength As Integer

        Dim BDAbarcodeDataStr As String = ""
        ' Keeps the raw string of every BDA field in arrival order, one entry per field, before
        ' the EBCDIC conversion.
        Dim BDAsetArray(0) As String

        ' Start at 0 and are handed to every drawing routine, together with the BDA x/y offsets.
        Dim BDAcursorPosX As Integer
        Dim BDAcursorPosY As Integer

        ' Create Color-Palette.
        Dim ColorPalette(1) As Integer
        ' Entry 0 is the white background. Entry 1 starts as black and is replaced by the BDD
        ' color code; only entry 1 is passed to the drawing routines.
        ColorPalette(0) = System.Drawing.ColorTranslator.ToOle(System.Drawing.Color.White)
        ColorPalette(1) = System.Drawing.ColorTranslator.ToOle(System.Drawing.Color.Black)


        ' The loop ends on an End field, or once the offset has moved past afpFileSize; an offset
        ' equal to afpFileSize is still read.
        Do Until afpFileOffset > afpFileSize

            ' Read Identifier and structure-Field-length of the Structured-Field.
            modAFP.AFPfile_ReadField("", afpFileOffset, AFPsfid, AFPsfLen, afpFileNumber)

            ' Each case that reads a field copies its AFPsfLen data bytes into a fresh array.
            ' Fields with identifiers not listed here are skipped by their length.
            Select Case AFPsfid
                ' Exit Do leaves before the offset advance at the bottom of the loop, so the End
                ' field's length is added after the loop and is not counted in retObjNumBytes.
                Case &HD3A9EB ' End
                    Exit Do

                Case &HD3AC6B ' Object-Area-Position (OBP)
                    ' With AFPsfLen = 0 the bounds 0 To -1 give an empty array.
                    Dim AFPsfData(0 To AFPsfLen - 1) As Byte ' Byte-Array Structured-Fiels-Data
                    FileNum_Binary_GetBytes(afpFileNumber, afpFileOffset, -1, AFPsfData)

                    ' Yields the area offset (the returned position) and the orientation (the
                    ' returned rotation).
                    modAFP.AFP_GetOBPinfo_Bytes(AFPsfData,
                            OBPxAreaOset, OBPyAreaOset, OBPorientation, OBPyOrientation,
                            OBPxOsetPrintDirection, OBPyOsetPrintDirection, OBPxOsetInline, OBPyOsetInline, 0)


                Case &HD3A66B ' Object-Area-Descriptor (OBD)
                    Dim AFPsfData(0 To AFPsfLen - 1) As Byte ' Byte-Array Structured-Fiels-Data
                    FileNum_Binary_GetBytes(afpFileNumber, afpFileOffset, -1, AFPsfData)

                    ' Yields the object size, used below if the BDD gives no usable maximum size.
                    modAFP.AFP_GetOBDinfo_Bytes(AFPsfData, AFPsfLen,
                            OBDxObjectSize, OBDyObjectSize, OBDxObjectPos, OBDyObjectPos, 0)


                Case &HD3A6EB ' Bar-Code Data Descriptor (BDD)
                    Dim AFPsfData(0 To AFPsfLen - 1) As Byte ' Byte-Array Structured-Fiels-Data
                    FileNum_Binary_GetBytes(afpFileNumber, afpFileOffset, -1, AFPsfData)

                    ' Both this call and the BDA call receive BDAcodeType, so a BDA field that
                    ' sets it decides which drawing routine is used.
                    modAFP.AFP_GetBDDinfo_Bytes(AFPsfData, AFPsfLen,
                            BDDdpiX, BDDdpiY, BDDmaxWidth, BDDmaxHeight, BDAcodeType, BDDmodifier, BDDfontLocalId,
                            BDDexecColorCode, BDDc1, BDDminBarWidth, BDDminBarHeight, BDDusageFlags)

                    ' The color-code is "white=0=FF" and "black=1=00".
                    ColorPalette(1) = modAFP.AFP_ColorCode2ColorRGB(BDDexecColorCode, 0, 0, 0) ' The color corresponds to the 1=black-Bit

                    ' Example: a BDD width of 0 or 65535 with an OBD x size of 600 gives 600. The
                    ' OBD must come before the BDD for this to take effect; otherwise the fallback
                    ' is 0.
                    If BDDmaxWidth = 0 Or BDDmaxWidth = &HFFFF Then BDDmaxWidth = OBDxObjectSize
                    If BDDmaxHeight = 0 Or BDDmaxHeight = &HFFFF Then BDDmaxHeight = OBDyObjectSize

                Case &HD3ABEB  ' Map Bar-Code (MBC)
                    Dim AFPsfData(0 To AFPsfLen - 1) As Byte ' Byte-Array Structured-Fiels-Data
                    FileNum_Binary_GetBytes(afpFileNumber, afpFileOffset, -1, AFPsfData)

                    ' Only the text rotation is taken from the MBC field.
                    modAFP.AFP_GetMBCinfo_Bytes(AFPsfData, AFPsfLen, MBCtextRot)


                Case &HD3EEEB ' Bar-Code-Data  (BDA)
                    Dim AFPsfData(0 To AFPsfLen - 1) As Byte ' Byte-Array Structured-Fiels-Data
                    FileNum_Binary_GetBytes(afpFileNumber, afpFileOffset, -1, AFPsfData)

                    ' Gives the code type, flags, the x/y offset of the symbol and the data bytes.
                    modAFP.AFP_GetBDAinfo_Bytes(AFPsfData, AFPsfLen,
                            BDAcodeType,
                            BDAdataFlag1, BDAdataFlag2, BDAcheckDigit,
                            BDAttdataCode,
                            BDAxOffset, BDAyOffset, BDAdataPattern, BDAdataLength
                        )

                    ' The first BDAdataLength bytes of the pattern become a string, still in
                    ' EBCDIC at this point.
                    BDAbarcodeDataStr = ArrayB_GetString(BDAdataPattern, 0, BDAdataLength)

                    ' ReDim Preserve grows the array by one while keeping earlier entries. For
                    ' example, the third BDA gives bounds 0 To 2 and writes index 2.
                    ReDim Preserve BDAsetArray(0 To BDAnumBytesSet)
                    BDAsetArray(BDAnumBytesSet) = BDAbarcodeDataStr
                    BDAnumBytesSet = BDAnumBytesSet + 1

                    ' Create the DC
                    If retImgDC = 0 Then
                        ' The DC is created once, with the BDD maximum size, 24 bits per pixel and
                        ' a white fill. Every later BDA draws into the same DC, so a BDD must come
                        ' before the first BDA to give the DC a size.
                        retImgDC = modDC.hDC_Create(BDDmaxWidth, BDDmaxHeight, 24, RGB(255, 255, 255))
                    End If

                    ' Convert the data from EBCDIC to ASCII
                    BDAbarcodeDataStr = modAFP.AFP_ebcdic2ascii_String(BDAbarcodeDataStr)

                    ' Every routine gets the same parameter list: the DC, the converted data, the
                    ' BDD geometry and resolution, the bar color, the BDD options, and the BDA
                    ' offsets and cursor.
                    Select Case BDAcodeType
                        Case 1  ' Code 39.
                            AFP2DC_DrawBBC_Code39(retImgDC, BDAbarcodeDataStr, BDDmaxWidth, BDDmaxHeight,
                                BDDdpiX, BDDdpiY, ColorPalette(1),
                                BDDc1, BDDminBarWidth, BDDminBarHeight, BDDusageFlags, BDDmodifier,
                                BDAxOffset, BDAyOffset, BDAcursorPosX, BDAcursorPosY, drawDebugMarks
                            )

                        Case 2  ' MSI (Variation of Plessey Code)
                            AFP2DC_DrawBBC_MSI(retImgDC, BDAbarcodeDataStr, BDDmaxWidth, BDDmaxHeight,
                                BDDdpiX, BDDdpiY, ColorPalette(1),
                                BDDc1, BDDminBarWidth, BDDminBarHeight, BDDusageFlags, BDDmodifier,
                                BDAxOffset, BDAyOffset, BDAcursorPosX, BDAcursorPosY, drawDebugMarks
                            )

                        Case 3  ' UPC-A
                            AFP2DC_DrawBBC_UPCA(retImgDC, BDAbarcodeDataStr, BDDmaxWidth, BDDmaxHeight,
                                BDDdpiX, BDDdpiY, ColorPalette(1),
                                BDDc1, BDDminBarWidth, BDDminBarHeight, BDDusageFlags, BDDmodifier,
                                BDAxOffset, BDAyOffset, BDAcursorPosX, BDAcursorPosY, drawDebugMarks
                            )

                        Case 5  ' UPC-E
                            AFP2DC_DrawBBC_UPCE(retImgDC, BDAbarcodeDataStr, BDDmaxWidth, BDDmaxHeight,
                                BDDdpiX, BDDdpiY, ColorPalette(1),
                                BDDc1, BDDminBarWidth, BDDminBarHeight, BDDusageFlags, BDDmodifier,
                                BDAxOffset, BDAyOffset, BDAcursorPosX, BDAcursorPosY, drawDebugMarks
                            )

                        Case 6  ' UPC-2
                            AFP2DC_DrawBBC_UPC2(retImgDC, BDAbarcodeDataStr, BDDmaxWidth, BDDmaxHeight,
                                BDDdpiX, BDDdpiY, ColorPalette(1),
                                BDDc1, BDDminBarWidth, BDDminBarHeight, BDDusageFlags, BDDmodifier,
                                BDAxOffset, BDAyOffset, BDAcursorPosX, BDAcursorPosY, drawDebugMarks
                            )

                        Case 7  ' UPC-5
                            AFP2DC_DrawBBC_UPC5(retImgDC, BDAbarcodeDataStr, BDDmaxWidth, BDDmaxHeight,
                                BDDdpiX, BDDdpiY, ColorPalette(1),
                                BDDc1, BDDminBarWidth, BDDminBarHeight, BDDusageFlags, BDDmodifier,
                                BDAxOffset, BDAyOffset, BDAcursorPosX, BDAcursorPosY, drawDebugMarks
                            )

                        Case 8  ' EAN-8
                            AFP2DC_DrawBBC_EAN8(retImgDC, BDAbarcodeDataStr, BDDmaxWidth, BDDmaxHeight,
                                BDDdpiX, BDDdpiY, ColorPalette(1),
                                BDDc1, BDDminBarWidth, BDDminBarHeight, BDDusageFlags, BDDmodifier,
                                BDAxOffset, BDAyOffset, BDAcursorPosX, BDAcursorPosY, drawDebugMarks
                            )

                        Case 9  ' EAN-13
                            AFP2DC_DrawBBC_EAN13(retImgDC, BDAbarcodeDataStr, BDDmaxWidth, BDDmaxHeight,
                                BDDdpiX, BDDdpiY, ColorPalette(1),
                                BDDc1, BDDminBarWidth, BDDminBarHeight, BDDusageFlags, BDDmodifier,
                                BDAxOffset, BDAyOffset, BDAcursorPosX, BDAcursorPosY, drawDebugMarks
                            )

                        Case 10  ' 2 of 5  (Industrial 2 of 5)
                            AFP2DC_DrawBBC_2of5ind(retImgDC, BDAbarcodeDataStr, BDDmaxWidth, BDDmaxHeight,
                                BDDdpiX, BDDdpiY, ColorPalette(1),
                                BDDc1, BDDminBarWidth, BDDminBarHeight, BDDusageFlags, BDDmodifier,
                                BDAxOffset, BDAyOffset, BDAcursorPosX, BDAcursorPosY, drawDebugMarks
                            )

                        Case 11  ' 2 of 5 (Matrix 2 of 5)
                            AFP2DC_DrawBBC_2of5mat(retImgDC, BDAbarcodeDataStr, BDDmaxWidth, BDDmaxHeight,
                                BDDdpiX, BDDdpiY, ColorPalette(1),
                                BDDc1, BDDminBarWidth, BDDminBarHeight, BDDusageFlags, BDDmodifier,
                                BDAxOffset, BDAyOffset, BDAcursorPosX, BDAcursorPosY, drawDebugMarks
                            )

                        Case 12  ' 2 of 5 (Interleaved 2 of 5 )
                            AFP2DC_DrawBBC_2of5int(retImgDC, BDAbarcodeDataStr, BDDmaxWidth, BDDmaxHeight,
                                BDDdpiX, BDDdpiY, ColorPalette(1),
                                BDDc1, BDDminBarWidth, BDDminBarHeight, BDDusageFlags, BDDmodifier,
                                BDAxOffset, BDAyOffset, BDAcursorPosX, BDAcursorPosY, drawDebugMarks
                            )

                        Case 13  ' CODABAR
                            AFP2DC_DrawBBC_Codabar(retImgDC, BDAbarcodeDataStr, BDDmaxWidth, BDDmaxHeight,
                                BDDdpiX, BDDdpiY, ColorPalette(1),
                                BDDc1, BDDminBarWidth, BDDminBarHeight, BDDusageFlags, BDDmodifier,
                                BDAxOffset, BDAyOffset, BDAcursorPosX, BDAcursorPosY, drawDebugMarks
                            )

                        Case 17  ' CODE128
                            AFP2DC_DrawBBC_Code128(retImgDC, BDAbarcodeDataStr, BDDmaxWidth, BDDmaxHeight,
                                BDDdpiX, BDDdpiY, ColorPalette(1),
                                BDDc1, BDDminBarWidth, BDDminBarHeight, BDDusageFlags, BDDmodifier,
                                BDAxOffset, BDAyOffset, BDAcursorPosX, BDAcursorPosY, drawDebugMarks
                            )

                        Case 22  ' EAN2 (Extension of EAN13)
                            AFP2DC_DrawBBC_EAN2(retImgDC, BDAbarcodeDataStr, BDDmaxWidth, BDDmaxHeight,
                                BDDdpiX, BDDdpiY, ColorPalette(1),
                                BDDc1, BDDminBarWidth, BDDminBarHeight, BDDusageFlags, BDDmodifier,
                                BDAxOffset, BDAyOffset, BDAcursorPosX, BDAcursorPosY, drawDebugMarks
                            )

                        Case 23  ' EAN5 (Extension of EAN13)
                            AFP2DC_DrawBBC_EAN5(retImgDC, BDAbarcodeDataStr, BDDmaxWidth, BDDmaxHeight,
                                BDDdpiX, BDDdpiY, ColorPalette(1),
                                BDDc1, BDDminBarWidth, BDDminBarHeight, BDDusageFlags, BDDmodifier,
                                BDAxOffset, BDAyOffset, BDAcursorPosX, BDAcursorPosY, drawDebugMarks
                            )

                        Case 24  ' POSTNET
                            AFP2DC_DrawBBC_Postnet(retImgDC, BDAbarcodeDataStr, BDDmaxWidth, BDDmaxHeight,
                                BDDdpiX, BDDdpiY, ColorPalette(1),
                                BDDc1, BDDminBarWidth, BDDminBarHeight, BDDusageFlags, BDDmodifier,
                                BDAxOffset, BDAyOffset, BDAcursorPosX, BDAcursorPosY, drawDebugMarks
                            )

                        Case 26  ' RM4SCC
                            AFP2DC_DrawBBC_RM4SCC(retImgDC, BDAbarcodeDataStr, BDDmaxWidth, BDDmaxHeight,
                                BDDdpiX, BDDdpiY, ColorPalette(1),
                                BDDc1, BDDminBarWidth, BDDminBarHeight, BDDusageFlags, BDDmodifier,
                                BDAxOffset, BDAyOffset, BDAcursorPosX, BDAcursorPosY, drawDebugMarks
                            )

                        ' Routed to the unsupported-code routine with its last argument fixed to
                        ' False instead of drawDebugMarks.
                        Case 27  ' Japanese Postal Customer Code
                            ' Not yet supported.
                            AFP2DC_DrawBBC_Unsupported(retImgDC, BDAbarcodeDataStr, BDDmaxWidth, BDDmaxHeight,
                                BDDdpiX, BDDdpiY, ColorPalette(1),
                                BDDc1, BDDminBarWidth, BDDminBarHeight, BDDusageFlags, BDDmodifier,
                                BDAxOffset, BDAyOffset, BDAcursorPosX, BDAcursorPosY, False
                            )

                        ' Routed to the unsupported-code routine with its last argument fixed to
                        ' True.
                        Case 28  ' MAXICODE
                            ' Not yet supported.
                            AFP2DC_DrawBBC_Unsupported(retImgDC, BDAbarcodeDataStr, BDDmaxWidth, BDDmaxHeight,
                                BDDdpiX, BDDdpiY, ColorPalette(1),
                                BDDc1, BDDminBarWidth, BDDminBarHeight, BDDusageFlags, BDDmodifier,
                                BDAxOffset, BDAyOffset, BDAcursorPosX, BDAcursorPosY, True
                            )

                        Case 29  ' Intelligent Mail
                            ' Not yet supported.
                            AFP2DC_DrawBBC_Unsupported(retImgDC, BDAbarcodeDataStr, BDDmaxWidth, BDDmaxHeight,
                                BDDdpiX, BDDdpiY, ColorPalette(1),
                                BDDc1, BDDminBarWidth, BDDminBarHeight, BDDusageFlags, BDDmodifier,
                                BDAxOffset, BDAyOffset, BDAcursorPosX, BDAcursorPosY, True
                            )

                        Case 30  ' PDF417
                            ' Not yet supported.
                            AFP2DC_DrawBBC_Unsupported(retImgDC, BDAbarcodeDataStr, BDDmaxWidth, BDDmaxHeight,
                                BDDdpiX, BDDdpiY, ColorPalette(1),
                                BDDc1, BDDminBarWidth, BDDminBarHeight, BDDusageFlags, BDDmodifier,
                                BDAxOffset, BDAyOffset, BDAcursorPosX, BDAcursorPosY, True
                            )

                        Case 31  ' QR-Code
                            ' Not yet supported.
                            AFP2DC_DrawBBC_Unsupported(retImgDC, BDAbarcodeDataStr, BDDmaxWidth, BDDmaxHeight,
                                BDDdpiX, BDDdpiY, ColorPalette(1),
                                BDDc1, BDDminBarWidth, BDDminBarHeight, BDDusageFlags, BDDmodifier,
                                BDAxOffset, BDAyOffset, BDAcursorPosX, BDAcursorPosY, False
                            )

                        Case 32  ' DataMatrix
                            ' Not yet supported.
                            AFP2DC_DrawBBC_Unsupported(retImgDC, BDAbarcodeDataStr, BDDmaxWidth, BDDmaxHeight,
                                BDDdpiX, BDDdpiY, ColorPalette(1),
                                BDDc1, BDDminBarWidth, BDDminBarHeight, BDDusageFlags, BDDmodifier,
                                BDAxOffset, BDAyOffset, BDAcursorPosX, BDAcursorPosY, True
                            )

                        Case 33 ' Code 93
                            AFP2DC_DrawBBC_Code93(retImgDC, BDAbarcodeDataStr, BDDmaxWidth, BDDmaxHeight,
                                BDDdpiX, BDDdpiY, ColorPalette(1),
                                BDDc1, BDDminBarWidth, BDDminBarHeight, BDDusageFlags, BDDmodifier,
                                BDAxOffset, BDAyOffset, BDAcursorPosX, BDAcursorPosY, drawDebugMarks
                            )

                        Case 34  ' OneCode_IMB
                            AFP2DC_DrawBBC_OneCodeIMB(retImgDC, BDAbarcodeDataStr, BDDmaxWidth, BDDmaxHeight,
                                BDDdpiX, BDDdpiY, ColorPalette(1),
                                BDDc1, BDDminBarWidth, BDDminBarHeight, BDDusageFlags, BDDmodifier,
                                BDAxOffset, BDAyOffset, BDAcursorPosX, BDAcursorPosY, drawDebugMarks
                            )

                        ' Also routed to the unsupported-code routine, with False as the last
                        ' argument.
                        Case 35 ' Reserved (cannot be used)
                            AFP2DC_DrawBBC_Unsupported(retImgDC, BDAbarcodeDataStr, BDDmaxWidth, BDDmaxHeight,
                                BDDdpiX, BDDdpiY, ColorPalette(1),
                                BDDc1, BDDminBarWidth, BDDminBarHeight, BDDusageFlags, BDDmodifier,
                                BDAxOffset, BDAyOffset, BDAcursorPosX, BDAcursorPosY, False
                            )

                        ' Code types 4, 14 to 16, 18 to 21, 25 and any above 35 draw nothing,
                        ' although the DC has already been created for them.
                        Case Else
                            ' Ignore it.
                    End Select


            End Select

            ' Advances to the next structured field by the length returned from AFPfile_ReadField.
            afpFileOffset = afpFileOffset + AFPsfLen
            retObjNumBytes = retObjNumBytes + AFPsfLen
        Loop


        ' The outputs take the values of the last BDD and OBP fields read; if a field was missing,
        ' its outputs stay 0.
        retImgDCwidth = BDDmaxWidth
        retImgDCheight = BDDmaxHeight
        retImgDCdpiX = BDDdpiX
        retImgDCdpiY = BDDdpiY

        retImgXpos = OBPxAreaOset
        retImgYpos = OBPyAreaOset


        ' Only the OBP x orientation is returned; the y orientation is not passed out.
        retAreaXrot = OBPorientation


        ' Step over the last structured field
        afpFileOffset = afpFileOffset + AFPsfLen
        ' No path sets False, so callers cannot detect a failed read from the return value.
        retValue = True

        Return retValue
    End Function
#End Region

#Region "DC-Functions for 2D-Barcode DataMatrix"

    ''' <summary>
    ''' Returns the error-correction code-word count for a symbol size given as "rowsxcols". A
    ''' string not listed returns 0, the default of the Long result. Example: "12x12" gives 7, which
    ''' with its 5 data words from GetDataCodeWordCount makes 12 code words.
    ''' </summary>
    Private Function AFP2DC_DrawBBC_DataMatrix_GetECCcodeWordCount(ByVal boxSize As String) As Long
        ' Get the number of ECC-Code-Words.

        Select Case boxSize
            ' The square sizes come first; the rectangular sizes follow below.
            Case "10x10"
                Return 5
            Case "12x12"
                Return 7
            Case "14x14"
                Return 10
            Case "16x16"
                Return 12
            Case "18x18"
                Return 14
            Case "20x20"
                Return 18
            Case "22x22"
                Return 20
            Case "24x24"
                Return 24
            Case "26x26"
                Return 28
            Case "32x32"
                Return 36
            Case "36x36"
                Return 42
            Case "40x40"
                Return 48
            Case "44x44"
                Return 56
            Case "48x48"
                Return 68
            Case "52x52"
                Return 84
            Case "64x64"
                Return 112
            Case "72x72"
                Return 144
            Case "80x80"
                Return 192
            Case "88x88"
                Return 224
            Case "96x96"
                Return 272
            Case "104x104"
                Return 336
            Case "120x120"
                Return 408
            Case "132x132"
                Return 496
            Case "144x144"
                Return 620

            ' The rectangular sizes are only found by an exact string; the auto-size routine never
            ' produces them.
            Case "18x8"
                Return 7
            Case "32x8"
                Return 11
            Case "26x12"
                Return 14
            Case "36x12"
                Return 18
            Case "36x16"
                Return 24
            Case "48x16"
                Return 28
        End Select
    End Function

    ''' <summary>
    ''' Encodes the input as Data Matrix code words: digit pairs, single ASCII characters, shifted
    ''' or Base-256-style runs for characters above 127, then padding and randomizing. Each code
    ''' word becomes one character of the result (via Chr). Error-correction words are not added
    ''' here. If boxSize is empty, it is filled in with the smallest square size that fits.
    ''' </summary>
    Private Function AFP2DC_DrawBBC_DataMatrix_StringToCodeWords(ByVal inputString As String, ByRef boxSize As String) As String
        ' Convert inputString to Datamatrix-Code-words
        ' Return a string which has the codeWords as characters.

        Dim ci As Integer ' Counter-integer
        Dim ci2 As Integer

        Dim codeWordString As String = ""
        ' Fixed buffer of 60001 entries; input that needs more code words than that raises an
        ' index error. Entries hold numbers as text.
        Dim codeWords(60000) As String
        Dim codeWordsIx As Integer



        ' Get the length of the input-string. 
        Dim inputLen As Integer
        ' inputLen fixes the loop end; ci is advanced inside the loop when two or more characters
        ' are consumed at once.
        inputLen = Len(inputString)
        codeWordsIx = 0

        Dim intData As Integer
        Dim padValue As Integer
        Dim numericCount As Integer
        Dim numericCount2 As Integer
        Dim numericDataMode As Integer
        Dim inputChar As String
        Dim inputAscValue As Integer

        ' Each branch may consume more than one character by raising ci; the For then adds 1 more.
        For ci = 1 To inputLen
            inputChar = Mid(inputString, ci, 1)
            inputAscValue = Asc(inputChar)
            ' numericDataMode is reset to 0 within the same iteration that sets it to 5, so this
            ' branch is taken on every pass.
            If (numericDataMode = 0) Then

                ' Two digits are coded as one code word.
                If inputAscValue > 47 And inputAscValue < 58 And ci < inputLen Then
                    Dim inputChar2 As String
                    Dim inputAscValue2 As Integer
                    inputChar2 = Mid(inputString, ci + 1, 1)
                    inputAscValue2 = Asc(inputChar2)
                    If inputAscValue2 > 47 And inputAscValue2 < 58 Then
                        ' Two digits become one word, value + 130. Example: "07" gives 7 + 130 =
                        ' 137, and ci skips the second digit.
                        intData = Val(inputChar & inputChar2) + 130
                        ' Str puts a leading space before positive numbers (" 137"); Val ignores
                        ' it when the words are read back.
                        codeWords(codeWordsIx) = Str(intData)
                        codeWordsIx = codeWordsIx + 1
                        ci = ci + 1
                    Else
                        ' A digit followed by a non-digit is coded alone as its ASCII value + 1,
                        ' for example "5" gives 54.
                        intData = inputAscValue + 1
                        codeWords(codeWordsIx) = Str(intData)
                        codeWordsIx = codeWordsIx + 1
                    End If

                ElseIf inputAscValue < 128 Then
                    ' Add character as per ASCII +1
                    codeWords(codeWordsIx) = Str(inputAscValue + 1)
                    ' ASCII characters below 128 are stored as their code + 1, for example "A"
                    ' (65) gives 66.
                    codeWordsIx = codeWordsIx + 1
                ElseIf inputAscValue > 127 Then
                    ' Add character as per FNC4, value -128
                    numericCount = 0
                    ' Counts how many characters from here on are above 127, stopping at the first
                    ' one that is not.
                    For ci2 = ci To inputLen
                        If Asc(Mid(inputString, ci2, 1)) > 127 Then
                            numericCount = numericCount + 1
                        Else
                            Exit For
                        End If
                    Next

                    ' Runs of four or more such characters are written as "231", a length, the raw
                    ' values and a closing "254". Shorter runs are handled one character at a time
                    ' by the Else branch.
                    If numericCount >= 4 Then
                        codeWords(codeWordsIx) = "231"
                        codeWordsIx = codeWordsIx + 1
                        numericDataMode = 5
                        ' Lengths up to 249 take a single word. Example: a run of 5 gives "231", "
                        ' 5".
                        If numericCount < 250 Then
                            codeWords(codeWordsIx) = Str(numericCount)
                            codeWordsIx = codeWordsIx + 1
                        Else
                            ' The run length is capped at 1555 before being split into two words,
                            ' so longer runs only have their first 1555 characters written here.
                            If numericCount > 1555 Then
                                ' Convert the integer count of numeric codeWords to two code words.
                                ' For example, if there are 255 consecutive numeric codeWords, then 
                                '  count = Int(255 / 250)  + 249 = 250
                                '  count = 255 Mod 250 = 5
                                ' Hence, the string is coded as 250 , 5.
                                numericCount = 1555
                            End If
                            ' Example: a run of 300 gives 300 \ 250 + 249 = 250, then 300 Mod 250
                            ' = 50.
                            codeWords(codeWordsIx) = Str(CInt(numericCount \ 250) + 249)
                            codeWordsIx = codeWordsIx + 1
                            codeWords(codeWordsIx) = Str(numericCount Mod 250)
                            codeWordsIx = codeWordsIx + 1
                        End If
                        ' The characters are copied as their plain values, without the +1 used for
                        ' ASCII words.
                        For ci2 = ci To ci + numericCount - 1
                            codeWords(codeWordsIx) = Str(Asc(Mid(inputString, ci2, 1)))
                            codeWordsIx = codeWordsIx + 1
                        Next ci2
                        ' The literal "254" (without Str's leading space) follows the run; the
                        ' randomizing loop below treats it as part of the run.
                        codeWords(codeWordsIx) = "254"
                        codeWordsIx = codeWordsIx + 1
                        numericDataMode = 0
                        ' Together with the For's own step, this moves ci past the whole run.
                        ci = ci + numericCount - 1
                    Else
                        ' A single high character is written as "235" followed by its value - 127;
                        ' for example, 200 gives 235, 73.
                        codeWords(codeWordsIx) = "235"
                        codeWordsIx = codeWordsIx + 1
                        codeWords(codeWordsIx) = Str(inputAscValue - 127)
                        codeWordsIx = codeWordsIx + 1
                    End If
                End If
            End If
            ' Ends early when the digit-pair or run branches have moved ci past the input.
            If ci > inputLen Then Exit For
        Next

        ' Calc lenght and padding of codeWords.
        If boxSize = "" Then
            ' The literals 0, 0 are passed for the size outputs, so an empty input or more than
            ' 1558 words gives "0x0".
            boxSize = AFP2DC_DrawBBC_DataMatrix_GetAutoSize(codeWordsIx, 0, 0)
        End If
        Dim numPad As Integer = 0
        Dim remainingLen As Integer
        ' The data capacity of the chosen size; an unknown size gives 0, and then no padding is
        ' added.
        remainingLen = AFP2DC_DrawBBC_DataMatrix_GetDataCodeWordCount(boxSize)
        Dim startPadPos As Integer
        startPadPos = 0

        ' Free data positions are filled with the pad value 129.
        If codeWordsIx < remainingLen Then
            For ci = 1 To remainingLen - codeWordsIx
                codeWords(codeWordsIx) = "129"
                ' startPadPos is the index of the second pad word; with only one pad it stays 0
                ' and the randomizing below is skipped.
                If ci = 2 Then startPadPos = codeWordsIx
                codeWordsIx = codeWordsIx + 1
                numPad = numPad + 1
            Next
        End If

        ' Every pad word after the first is randomized; the first stays 129.
        If (startPadPos <> 0) And (numPad >= 2) Then
            For ci = 1 To numPad - 1
                ' ci + startPadPos is the 1-based position of the word at index ci - 1 +
                ' startPadPos. Example: 3 data words in "12x12" put pads at indices 3 and 4, so
                ' startPadPos = 4. Position 5 gives (149 * 5 Mod 253) + 1 = 240, and 129 + 240 =
                ' 369, which is above 254, so the word becomes 115.
                padValue = ((149 * (ci + startPadPos)) Mod 253) + 1
                intData = Val(codeWords(ci - 1 + startPadPos)) + padValue
                If intData <= 254 Then
                    codeWords(ci - 1 + startPadPos) = Str(intData)
                Else
                    ' Sums above 254 wrap by subtracting 254, keeping pads within 1 to 254.
                    codeWords(ci - 1 + startPadPos) = Str(intData - 254)
                End If
            Next
        End If

        Dim parmLen As Integer

        ' Randomizes each run started by "231". Only the literal "231" written above matches: Str
        ' values carry a leading space and never compare equal.
        For ci = 0 To codeWordsIx
            If codeWords(ci) = "231" Then
                numericCount = Val(codeWords(ci + 1))
                If numericCount > 249 Then
                    numericCount2 = Val(codeWords(ci + 2))
                    ' Two length words: for 250, 50 this gives (250 - 249) * 250 + 50 + 1 = 301
                    ' words to randomize after the "231".
                    parmLen = ((numericCount - 249) * 250) + numericCount2
                    parmLen = parmLen + 1
                Else
                    ' One length word: a run of 5 gives 7, covering the length word, the 5 values
                    ' and the closing "254".
                    parmLen = numericCount
                    parmLen = parmLen + 2
                End If
                ' ci2 + 1 is the 1-based position of each word in the sequence.
                For ci2 = ci + 1 To ci + parmLen
                    '------------------------------------
                    padValue = ((149 * (ci2 + 1)) Mod 255) + 1
                    ' Example: position 2 gives (149 * 2 Mod 255) + 1 = 44; a length word of 5
                    ' becomes 49.
                    intData = Val(codeWords(ci2)) + padValue
                    If intData <= 255 Then
                        codeWords(ci2) = Trim(Str(intData))
                    Else
                        ' Sums above 255 wrap by subtracting 256, keeping the word in 0 to 255.
                        codeWords(ci2) = Trim(Str(intData - 256))
                    End If
                    '------------------------------------
                Next
                ' Skips the randomized words so that a value that now equals "231" is not treated
                ' as a new run.
                ci = ci + parmLen - 1
            End If
        Next

        ' Join the codeWords to a string
        For ci = 1 To codeWordsIx
            ' Each word, including pads, becomes one character via Chr, so the result length
            ' equals codeWordsIx.
            codeWordString = codeWordString & Chr(Val(codeWords(ci - 1)))
        Next

        Return codeWordString
    End Function

    ''' <summary>
    ''' Picks the smallest square symbol whose data capacity holds numCodeWords and returns it as
    ''' "XxY", also setting the two ByRef outputs. The limits match the capacities in
    ''' GetDataCodeWordCount. Example: 6 words exceed the 5 of 12x12 and fit the 8 of 14x14, giving
    ''' "14x14".
    ''' </summary>
    Private Function AFP2DC_DrawBBC_DataMatrix_GetAutoSize(ByVal numCodeWords As Integer,
                                                          ByRef AutoSize_X As Integer,
                                                          ByRef AutoSize_Y As Integer) As String

        ' This function calculates the symbol size for the number of code words.
        ' It also sets the X and Y size.

        If numCodeWords = 0 Then
            ' Zero words give "0x0", for which the capacity lookup returns 0.
            AutoSize_X = 0
            AutoSize_Y = 0

        ElseIf numCodeWords <= 3 Then
            AutoSize_X = 10
            AutoSize_Y = 10

        ElseIf numCodeWords <= 5 Then
            AutoSize_X = 12
            AutoSize_Y = 12

        ElseIf numCodeWords <= 8 Then
            AutoSize_X = 14
            AutoSize_Y = 14

        ElseIf numCodeWords <= 12 Then
            AutoSize_X = 16
            AutoSize_Y = 16

        ElseIf numCodeWords <= 18 Then
            AutoSize_X = 18
            AutoSize_Y = 18

        ElseIf numCodeWords <= 22 Then
            AutoSize_X = 20
            AutoSize_Y = 20

        ElseIf numCodeWords <= 30 Then
            AutoSize_X = 22
            AutoSize_Y = 22

        ElseIf numCodeWords <= 36 Then
            AutoSize_X = 24
            AutoSize_Y = 24

        ElseIf numCodeWords <= 44 Then
            AutoSize_X = 26
            AutoSize_Y = 26

        ElseIf numCodeWords <= 62 Then
            AutoSize_X = 32
            AutoSize_Y = 32

        ElseIf numCodeWords <= 86 Then
            AutoSize_X = 36
            AutoSize_Y = 36

        ElseIf numCodeWords <= 114 Then
            AutoSize_X = 40
            AutoSize_Y = 40

        ElseIf numCodeWords <= 144 Then
            AutoSize_X = 44
            AutoSize_Y = 44

        ElseIf numCodeWords <= 174 Then
            AutoSize_X = 48
            AutoSize_Y = 48

        ElseIf numCodeWords <= 204 Then
            AutoSize_X = 52
            AutoSize_Y = 52

        ElseIf numCodeWords <= 280 Then
            AutoSize_X = 64
            AutoSize_Y = 64

        ElseIf numCodeWords <= 368 Then
            AutoSize_X = 72
            AutoSize_Y = 72

        ElseIf numCodeWords <= 456 Then
            AutoSize_X = 80
            AutoSize_Y = 80

        ElseIf numCodeWords <= 576 Then
            AutoSize_X = 88
            AutoSize_Y = 88

        ElseIf numCodeWords <= 696 Then
            AutoSize_X = 96
            AutoSize_Y = 96

        ElseIf numCodeWords <= 816 Then
            AutoSize_X = 104
            AutoSize_Y = 104

        ElseIf numCodeWords <= 1050 Then
            AutoSize_X = 120
            AutoSize_Y = 120

        ElseIf numCodeWords <= 1304 Then
            AutoSize_X = 132
            AutoSize_Y = 132

        ElseIf numCodeWords <= 1558 Then
            ' Above 1558 no branch matches; the outputs keep the caller's values, which makes
            ' "0x0" when the caller passes 0.
            AutoSize_X = 144
            AutoSize_Y = 144

        End If

        ' The square case always returns two equal numbers; rectangular sizes are never returned.
        Return AutoSize_X & "x" & AutoSize_Y
    End Function

    ''' <summary>
    ''' Returns the data code-word capacity for a symbol size string. This sets how many pad words
    ''' the encoder adds. A string not listed falls out of the Select and returns 0.
    ''' </summary>
    Private Function AFP2DC_DrawBBC_DataMatrix_GetDataCodeWordCount(ByVal boxSize As String) As Integer
        ' Get the number of Datamatrix data code words for boxSize.

        Select Case boxSize
            Case "10x10"
                Return 3
            Case "12x12"
                Return 5
            Case "14x14"
                Return 8
            Case "16x16"
                Return 12
            Case "18x18"
                Return 18
            Case "20x20"
                Return 22
            Case "22x22"
                Return 30
            Case "24x24"
                Return 36
            Case "26x26"
                Return 44
            Case "32x32"
                Return 62
            Case "36x36"
                Return 86
            Case "40x40"
                Return 114
            Case "44x44"
                Return 144
            Case "48x48"
                Return 174
            Case "52x52"
                Return 204
            Case "64x64"
                Return 280
            Case "72x72"
                Return 368
            Case "80x80"
                Return 456
            Case "88x88"
                Return 576
            Case "96x96"
                Return 696
            Case "104x104"
                Return 816
            Case "120x120"
                Return 1050
            Case "132x132"
                Return 1304
            Case "144x144"
                Return 1558

            ' The rectangular sizes are only used when a caller passes one of these exact strings
            ' as boxSize.
            Case "18x8"
                Return 5
            Case "32x8"
                Return 10
            Case "26x12"
                Return 16
            Case "36x12"
                Return 22
            Case "36x16"
                Return 32
            Case "48x16"
                Return 49
        End Select
    End Function
#End Region

End Class
