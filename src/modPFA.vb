Option Strict Off
Option Explicit On 
Imports VB = Microsoft.VisualBasic
Imports WinAPI = Microsoft.Win32
Imports System

''' <summary>
''' Reads and writes PFM metrics and Type 1 PFA/PFB font data. Multi-byte values in PFM and PFB
''' headers are little-endian. Numbers inside charstrings are big-endian.
''' </summary>
Module modPFA

    ' for AddFontResourceEx() and RemoveFontResourceEx()
    '   dwFl: must be FR_PRIVATE as constant defined below
    '   pdv: reserved, must be 0

    ''' <summary>
    ''' A font added with this flag is visible only to the calling process and is removed when that
    ''' process exits.
    ''' </summary>
    Private Const FR_PRIVATE As Integer = &H10
    Private Const FR_NOT_ENUM As Integer = &H20 ' Can be used only with FR_PRIVATE

    Private Const HWND_BROADCAST As Integer = -1
    Private Const WM_FONTCHANGE As Integer = &H1D
    Private Const SMTO_NORMAL As Integer = &H0
    Private Const SMTO_BLOCK As Integer = &H1
    Private Const SMTO_ABORTIFHUNG As Integer = &H2


    ''' <summary>
    ''' Splits longVar into bytes with BitConverter, which uses machine byte order. On little-endian
    ''' Windows machines byteArr(0) is the low byte. Callers pass a throwaway variable or a literal
    ''' for the bytes they do not keep.
    ''' </summary>
    Private Sub PFA_4BytesFromLONG(ByRef longVar As Integer, ByRef ByteHigh As Byte, _
        ByRef ByteMidH As Byte, ByRef ByteMidL As Byte, ByRef ByteLow As Byte)
        'Returns the 4 Bytes that make up the 32 bit LONG integer.
        Dim byteArr(3) As Byte

        byteArr = BitConverter.GetBytes(longVar)
        ByteLow = byteArr(0)
        ByteMidL = byteArr(1)
        ByteMidH = byteArr(2)
        ByteHigh = byteArr(3)
    End Sub


    ''' <summary>
    ''' Reads the character width table, one signed 16-bit little-endian width per code, from
    ''' extentTableOffset up to pfmFileLen. An offset outside the stream is set to the stream
    ''' length, which gives an empty table.
    ''' </summary>
    Public Sub PFMfile_GetInfo_ExtentTable(ByVal pfmStream As IO.Stream, ByVal pfmFileLen As Integer, _
        ByVal extentTableOffset As Integer, ByRef tblWidths() As Integer)
        Dim charCount, i As Integer
        Dim byteB(0), byteRd(), dummyHigh, dummyMid As Byte

        If extentTableOffset < 0 Or extentTableOffset > pfmStream.Length Then extentTableOffset = CType(pfmStream.Length, Integer)
        If pfmFileLen > pfmStream.Length Then pfmFileLen = CType(pfmStream.Length, Integer)
        ' For example, pfmFileLen 410 and offset 218 give (410 - 218 + 1) \ 2 = 96 widths.
        charCount = (pfmFileLen - extentTableOffset + 1) \ 2
        If charCount < 0 Then charCount = 0
        ' When charCount is 0, ReDim byteRd(-1) makes an empty array, and the result has no
        ' widths.
        ReDim byteRd(charCount * 2 - 1)
        pfmStream.Position = extentTableOffset
        ' Read may return fewer bytes near the end of the stream. Unread slots stay 0, so those
        ' widths read as 0.
        pfmStream.Read(byteRd, 0, byteRd.Length)

        ReDim tblWidths(charCount - 1)
        For i = 0 To charCount - 1
            ' dummyHigh and dummyMid are never assigned, so they act as zero upper bytes.
            tblWidths(i) = PFA_4BytesToLONG(dummyHigh, dummyMid, byteRd(i * 2 + 1), byteRd(i * 2), 16, False)
        Next i

    End Sub


    ''' <summary>
    ''' Reads the 52-byte extended text metrics block as 26 little-endian words. Fields passed 16
    ''' are signed. The read starts at the fixed position 147 (117-byte header plus 30-byte
    ''' extension) rather than at pfmExtMetricsOffset. This matches the layout PFM_BuildStream
    ''' writes.
    ''' </summary>
    Public Sub PFMfile_GetInfo_ExtendedTextMetrics(ByVal pfmStream As IO.Stream, _
        ByRef pfmEtmSize As Integer, ByRef pfmPtSizeX20 As Integer, ByRef pfmOrientation As Integer, _
        ByRef pfmMasterHeight As Integer, ByRef pfmMinScale As Integer, ByRef pfmMaxScale As Integer, _
        ByRef pfmMasterUnits As Integer, ByRef pfmCapHeight As Integer, ByRef pfmXheight As Integer, _
        ByRef pfmLowcaseAscent As Integer, ByRef pfmLowcaseDescent As Integer, ByRef pfmSlant As Integer, _
        ByRef pfmSuperScript As Integer, ByRef pfmSubScript As Integer, ByRef pfmSuperScriptSize As Integer, _
        ByRef pfmSubScriptSize As Integer, ByRef pfmUnderlineOffset As Integer, ByRef pfmUnderlineWidth As Integer, _
        ByRef pfmDoubleUpperUnderlineOffset As Integer, ByRef pfmDoubleLowerUnderlineOffset As Integer, _
        ByRef pfmDoubleUpperUnderlineWidth As Integer, ByRef pfmDoubleLowerUnderlineWidth As Integer, _
        ByRef pfmStrikeOutOffset As Integer, ByRef pfmStrikeOutWidth As Integer, _
        ByRef pfmKernPairs As Integer, ByRef pfmKernTracks As Integer)
        Dim byteB(51), dummyHigh, dummyMid As Byte

        'Get bytes 147-198
        pfmStream.Position = 147 '  Starts right after the extension table.
        pfmStream.Read(byteB, 0, byteB.Length)

        'Header Variables:
        pfmEtmSize = PFA_4BytesToLONG(dummyHigh, dummyMid, byteB(1), byteB(0), 0, False)
        pfmPtSizeX20 = PFA_4BytesToLONG(dummyHigh, dummyMid, byteB(3), byteB(2), 0, False)
        pfmOrientation = PFA_4BytesToLONG(dummyHigh, dummyMid, byteB(5), byteB(4), 0, False)
        pfmMasterHeight = PFA_4BytesToLONG(dummyHigh, dummyMid, byteB(7), byteB(6), 0, False)
        pfmMinScale = PFA_4BytesToLONG(dummyHigh, dummyMid, byteB(9), byteB(8), 0, False)
        pfmMaxScale = PFA_4BytesToLONG(dummyHigh, dummyMid, byteB(11), byteB(10), 0, False)
        pfmMasterUnits = PFA_4BytesToLONG(dummyHigh, dummyMid, byteB(13), byteB(12), 0, False)
        pfmCapHeight = PFA_4BytesToLONG(dummyHigh, dummyMid, byteB(15), byteB(14), 0, False)
        pfmXheight = PFA_4BytesToLONG(dummyHigh, dummyMid, byteB(17), byteB(16), 0, False)
        pfmLowcaseAscent = PFA_4BytesToLONG(dummyHigh, dummyMid, byteB(19), byteB(18), 16, False)
        pfmLowcaseDescent = PFA_4BytesToLONG(dummyHigh, dummyMid, byteB(21), byteB(20), 16, False)
        pfmSlant = PFA_4BytesToLONG(dummyHigh, dummyMid, byteB(23), byteB(22), 16, False)
        pfmSuperScript = PFA_4BytesToLONG(dummyHigh, dummyMid, byteB(25), byteB(24), 16, False)
        pfmSubScript = PFA_4BytesToLONG(dummyHigh, dummyMid, byteB(27), byteB(26), 16, False)
        pfmSuperScriptSize = PFA_4BytesToLONG(dummyHigh, dummyMid, byteB(29), byteB(28), 0, False)
        pfmSubScriptSize = PFA_4BytesToLONG(dummyHigh, dummyMid, byteB(31), byteB(30), 0, False)
        pfmUnderlineOffset = PFA_4BytesToLONG(dummyHigh, dummyMid, byteB(33), byteB(32), 16, False)
        pfmUnderlineWidth = PFA_4BytesToLONG(dummyHigh, dummyMid, byteB(35), byteB(34), 0, False)
        pfmDoubleUpperUnderlineOffset = PFA_4BytesToLONG(dummyHigh, dummyMid, byteB(37), byteB(36), 16, False)
        pfmDoubleLowerUnderlineOffset = PFA_4BytesToLONG(dummyHigh, dummyMid, byteB(39), byteB(38), 16, False)
        pfmDoubleUpperUnderlineWidth = PFA_4BytesToLONG(dummyHigh, dummyMid, byteB(41), byteB(40), 0, False)
        pfmDoubleLowerUnderlineWidth = PFA_4BytesToLONG(dummyHigh, dummyMid, byteB(43), byteB(42), 0, False)
        pfmStrikeOutOffset = PFA_4BytesToLONG(dummyHigh, dummyMid, byteB(45), byteB(44), 16, False)
        pfmStrikeOutWidth = PFA_4BytesToLONG(dummyHigh, dummyMid, byteB(47), byteB(46), 0, False)
        pfmKernPairs = PFA_4BytesToLONG(dummyHigh, dummyMid, byteB(49), byteB(48), 0, False)
        pfmKernTracks = PFA_4BytesToLONG(dummyHigh, dummyMid, byteB(51), byteB(50), 0, False)
    End Sub


    ''' <summary>
    ''' The 30-byte extension follows the 117-byte header. It holds a 2-byte size and then seven
    ''' 4-byte offsets, all little-endian.
    ''' </summary>
    Public Sub PFMfile_GetInfo_Extension(ByVal pfmStream As IO.Stream, _
        ByRef pfmXtnSize As Integer, ByRef pfmExtMetricsOffset As Integer, _
        ByRef pfmExtentTableOffset As Integer, ByRef pfmOriginTableOffset As Integer, _
        ByRef pfmPairKernTableOffset As Integer, ByRef pfmTrackKernTableOffset As Integer, _
        ByRef pfmDriverInfoPSnameOffset As Integer, ByRef pfmReserved As Integer)
        Dim byteB(29), dummyHigh, dummyMid As Byte

        pfmStream.Position = 117 '  Starts directly after the header area.
        pfmStream.Read(byteB, 0, byteB.Length)

        'Extension Variables:
        pfmXtnSize = PFA_4BytesToLONG(dummyHigh, dummyMid, byteB(1), byteB(0), 0, False)
        pfmExtMetricsOffset = PFA_4BytesToLONG(byteB(5), byteB(4), byteB(3), byteB(2), 0, False)
        pfmExtentTableOffset = PFA_4BytesToLONG(byteB(9), byteB(8), byteB(7), byteB(6), 0, False)
        pfmOriginTableOffset = PFA_4BytesToLONG(byteB(13), byteB(12), byteB(11), byteB(10), 0, False)
        pfmPairKernTableOffset = PFA_4BytesToLONG(byteB(17), byteB(16), byteB(15), byteB(14), 0, False)
        pfmTrackKernTableOffset = PFA_4BytesToLONG(byteB(21), byteB(20), byteB(19), byteB(18), 0, False)
        pfmDriverInfoPSnameOffset = PFA_4BytesToLONG(byteB(25), byteB(24), byteB(23), byteB(22), 0, False)
        pfmReserved = PFA_4BytesToLONG(byteB(29), byteB(28), byteB(27), byteB(26), 0, False)
    End Sub


    ''' <summary>
    ''' Reads three zero-terminated strings starting at 199, directly after the metrics block: the
    ''' device type within the first 100 bytes, then the Windows name, then the PostScript name.
    ''' Each byte goes through Chr, which uses the system ANSI code page.
    ''' </summary>
    Public Sub PFMfile_GetInfo_PSDriverInfo(ByVal pfmStream As IO.Stream, ByRef drvDeviceType As String, _
        ByRef drvWindowsName As String, ByRef drvPSname As String)
        Dim byteB(1000) As Byte, i, j As Integer

        pfmStream.Position = 199
        ' Bytes past the end of the stream stay 0 and so end a string.
        pfmStream.Read(byteB, 0, byteB.Length)

        'DriverInfo Variables:
        '--- Device type.
        j = 0
        drvDeviceType = ""
        ' If no zero byte appears in the first 100 bytes, j stays 0 and the next string is read
        ' again from the start of the buffer.
        For i = 0 To 99
            If byteB(i) = 0 Then j = i + 1 : Exit For
            drvDeviceType = drvDeviceType & Chr(byteB(i))
        Next i

        '--- Windows Name.
        drvWindowsName = ""
        For i = j To 999
            If byteB(i) = 0 Then j = i + 1 : Exit For
            drvWindowsName = drvWindowsName & Chr(byteB(i))
        Next i

        '--- Postscript name or header.
        drvPSname = ""
        For i = j To 999
            If byteB(i) = 0 Then j = i + 1 : Exit For
            drvPSname = drvPSname & Chr(byteB(i))
        Next i
    End Sub


    ''' <summary>
    ''' Reads the fixed 117-byte header. Two-byte fields are little-endian, and fields passed 16 are
    ''' signed. One-byte fields are read with zero upper bytes.
    ''' </summary>
    Public Sub PFMfile_GetInfo_Header(ByVal pfmStream As IO.Stream, _
        ByRef pfmVersion As Integer, ByRef pfmFileSize As Integer, ByRef pfmCopyright As String, _
        ByRef pfmType As Integer, ByRef pfmPoint As Integer, ByRef pfmResVert As Integer, ByRef pfmResHorz As Integer, _
        ByRef pfmAscent As Integer, ByRef pfmIntLeading As Integer, ByRef pfmExtLeading As Integer, _
        ByRef pfmItalic As Integer, ByRef pfmUnderline As Integer, ByRef pfmStrikeout As Integer, _
        ByRef pfmWeight As Integer, ByRef pfmCharSet As Integer, _
        ByRef pfmPixWidth As Integer, ByRef pfmPixHeight As Integer, ByRef pfmPitchAndFamily As Integer, _
        ByRef pfmAvgWidth As Integer, ByRef pfmMaxWidth As Integer, _
        ByRef pfmFirstChar As Integer, ByRef pfmLastChar As Integer, ByRef pfmDefaultChar As Integer, ByRef pfmBreakChar As Integer, _
        ByRef pfmWidthBytes As Integer, ByRef pfmDeviceOffset As Integer, _
        ByRef pfmFaceOffset As Integer, ByRef pfmBitsPointer As Integer, ByRef pfmBitsOffset As Integer)
        Dim byteB(116) As Byte, i As Integer, dummyHigh, dummyMid As Byte

        'Get header bytes:
        pfmStream.Position = 0 '  Header starts at the beginning of the *.pfm file.
        pfmStream.Read(byteB, 0, byteB.Length)

        'pfmHeader Variables:
        pfmVersion = PFA_4BytesToLONG(dummyHigh, dummyMid, byteB(1), byteB(0), 0, False)
        ' Bytes 2-5 hold the total file size. PFMfile_GetInfo later uses it as the end of the
        ' extent table.
        pfmFileSize = PFA_4BytesToLONG(byteB(5), byteB(4), byteB(3), byteB(2), 0, False)

        ' [60] Copyright max length 60 chars.
        pfmCopyright = ""
        For i = 1 To 60
            If byteB(5 + i) = 0 Then Exit For
            pfmCopyright = pfmCopyright & Chr(byteB(5 + i))
        Next i

        pfmType = PFA_4BytesToLONG(dummyHigh, dummyMid, byteB(67), byteB(66), 0, False)
        'pfmType bit value:
        '  bit 0       0=Soft/Device Font.  1=Rasterized Bitmap.
        '  bit 7 (128) 1=Vector Font.
        ' (vector/bitmap type fonts are not handled at the fonts that would be converted to/from pfa/pfb format)

        pfmPoint = PFA_4BytesToLONG(dummyHigh, dummyMid, byteB(69), byteB(68), 0, False)
        pfmResVert = PFA_4BytesToLONG(dummyHigh, dummyMid, byteB(71), byteB(70), 0, False)
        pfmResHorz = PFA_4BytesToLONG(dummyHigh, dummyMid, byteB(73), byteB(72), 0, False)
        pfmAscent = PFA_4BytesToLONG(dummyHigh, dummyMid, byteB(75), byteB(74), 16, False)
        pfmIntLeading = PFA_4BytesToLONG(dummyHigh, dummyMid, byteB(77), byteB(76), 16, False)
        pfmExtLeading = PFA_4BytesToLONG(dummyHigh, dummyMid, byteB(79), byteB(78), 16, False)
        pfmItalic = byteB(80)
        pfmUnderline = byteB(81)
        pfmStrikeout = byteB(82)
        pfmWeight = PFA_4BytesToLONG(dummyHigh, dummyMid, byteB(84), byteB(83), 0, False)
        ' Passing dummyHigh as the second byte keeps only byte 85, because the dummies are always
        ' 0.
        pfmCharSet = PFA_4BytesToLONG(dummyHigh, dummyMid, dummyHigh, byteB(85), 0, False)
        pfmPixWidth = PFA_4BytesToLONG(dummyHigh, dummyMid, byteB(87), byteB(86), 0, False)
        pfmPixHeight = PFA_4BytesToLONG(dummyHigh, dummyMid, byteB(89), byteB(88), 0, False)
        pfmPitchAndFamily = PFA_4BytesToLONG(dummyHigh, dummyMid, dummyMid, byteB(90), 0, False)
        pfmAvgWidth = PFA_4BytesToLONG(dummyHigh, dummyMid, byteB(92), byteB(91), 0, False)
        pfmMaxWidth = PFA_4BytesToLONG(dummyHigh, dummyMid, byteB(94), byteB(93), 0, False)
        pfmFirstChar = PFA_4BytesToLONG(dummyHigh, dummyMid, dummyMid, byteB(95), 0, False)
        pfmLastChar = PFA_4BytesToLONG(dummyHigh, dummyMid, dummyMid, byteB(96), 0, False)
        pfmDefaultChar = PFA_4BytesToLONG(dummyHigh, dummyMid, dummyMid, byteB(97), 0, False)
        pfmBreakChar = PFA_4BytesToLONG(dummyHigh, dummyMid, dummyMid, byteB(98), 0, False)
        pfmWidthBytes = PFA_4BytesToLONG(dummyHigh, dummyMid, byteB(100), byteB(99), 0, False)
        pfmDeviceOffset = PFA_4BytesToLONG(byteB(104), byteB(103), byteB(102), byteB(101), 0, False)
        pfmFaceOffset = PFA_4BytesToLONG(byteB(108), byteB(107), byteB(106), byteB(105), 0, False)
        pfmBitsPointer = PFA_4BytesToLONG(byteB(112), byteB(111), byteB(110), byteB(109), 0, False)
        pfmBitsOffset = PFA_4BytesToLONG(byteB(116), byteB(115), byteB(114), byteB(113), 0, False)
    End Sub


    ''' <summary>
    ''' Reads every section of a PFM stream in turn. Each reader sets Position itself, so the order
    ''' of these calls does not matter.
    ''' </summary>
    Public Sub PFMfile_GetInfo(ByVal pfmStream As IO.Stream)
        Dim pfmCopyright, pfmDriverDeviceType, pfmDriverWindowsName, pfmDriverPSname As String
        Dim pfmVersion, pfmFileSize, pfmType, pfmPoint, pfmResVert, pfmResHorz, pfmAscent As Integer
        Dim pfmIntLeading, pfmExtLeading, pfmItalic, pfmUnderline, pfmStrikeout, pfmWeight As Integer
        Dim pfmCharSet, pfmPixWidth, pfmPixHeight, pfmPitchAndFamily, pfmAvgWidth, pfmMaxWidth As Integer
        Dim pfmFirstChar, pfmLastChar, pfmDefaultChar, pfmBreakChar As Integer
        Dim pfmWidthBytes, pfmDeviceOffset, pfmFaceOffset, pfmBitsPointer, pfmBitsOffset As Integer

        Dim pfmXtnSize, pfmExtMetricsOffset, pfmExtentTableOffset, pfmOriginTableOffset As Integer
        Dim pfmPairKernTableOffset, pfmTrackKernTableOffset, pfmDriverInfoPSnameOffset, pfmReserved As Integer

        Dim pfmEtmSize, pfmPtSizeX20, pfmOrientation, pfmMasterHeight, pfmMinScale, pfmMaxScale As Integer
        Dim pfmMasterUnits, pfmCapHeight, pfmXheight, pfmLowcaseAscent, pfmLowcaseDescent, pfmSlant As Integer
        Dim pfmSuperScript, pfmSubScript, pfmSuperScriptSize, pfmSubScriptSize, pfmUnderlineOffset As Integer
        Dim pfmUnderlineWidth, pfmDoubleUpperUnderlineOffset, pfmDoubleLowerUnderlineOffset As Integer
        Dim pfmDoubleUpperUnderlineWidth, pfmDoubleLowerUnderlineWidth, pfmStrikeOutOffset As Integer
        Dim pfmStrikeOutWidth, pfmKernPairs, pfmKernTracks As Integer

        Dim vExtCharWidths() As Integer


        'Header bytes:
        PFMfile_GetInfo_Header(pfmStream, _
            pfmVersion, pfmFileSize, pfmCopyright, _
            pfmType, pfmPoint, pfmResVert, pfmResHorz, _
            pfmAscent, pfmIntLeading, pfmExtLeading, _
            pfmItalic, pfmUnderline, pfmStrikeout, _
            pfmWeight, pfmCharSet, _
            pfmPixWidth, pfmPixHeight, pfmPitchAndFamily, _
            pfmAvgWidth, pfmMaxWidth, _
            pfmFirstChar, pfmLastChar, pfmDefaultChar, pfmBreakChar, _
            pfmWidthBytes, pfmDeviceOffset, _
            pfmFaceOffset, pfmBitsPointer, pfmBitsOffset)

        'Extension bytes:
        PFMfile_GetInfo_Extension(pfmStream, _
            pfmXtnSize, pfmExtMetricsOffset, _
            pfmExtentTableOffset, pfmOriginTableOffset, _
            pfmPairKernTableOffset, pfmTrackKernTableOffset, pfmDriverInfoPSnameOffset, pfmReserved)


        'Extended Text Metrics:
        PFMfile_GetInfo_ExtendedTextMetrics(pfmStream, _
            pfmEtmSize, pfmPtSizeX20, pfmOrientation, _
            pfmMasterHeight, pfmMinScale, pfmMaxScale, pfmMasterUnits, _
            pfmCapHeight, pfmXheight, pfmLowcaseAscent, pfmLowcaseDescent, _
            pfmSlant, pfmSuperScript, pfmSubScript, pfmSuperScriptSize, _
            pfmSubScriptSize, pfmUnderlineOffset, pfmUnderlineWidth, _
            pfmDoubleUpperUnderlineOffset, pfmDoubleLowerUnderlineOffset, _
            pfmDoubleUpperUnderlineWidth, pfmDoubleLowerUnderlineWidth, _
            pfmStrikeOutOffset, pfmStrikeOutWidth, _
            pfmKernPairs, pfmKernTracks)

        'PS DriverInfo:
        pfmDriverDeviceType = ""
        pfmDriverWindowsName = ""
        pfmDriverPSname = ""
        PFMfile_GetInfo_PSDriverInfo(pfmStream, pfmDriverDeviceType, pfmDriverWindowsName, pfmDriverPSname)

        ReDim vExtCharWidths(0)
        ' The file size from the header bounds the extent table.
        PFMfile_GetInfo_ExtentTable(pfmStream, pfmFileSize, pfmExtentTableOffset, vExtCharWidths)

    End Sub
    ''' <summary>
    ''' Writes a complete PFM for a Type 1 font. Most fields are fixed; ascent, descent, widths, the
    ''' code range and the name come from the font. Internal leading is whatever the
    ''' ascent-to-descent span adds above 1000 units. For example, ascent 898 and descent -218 span
    ''' 1116, which gives 116; any span up to 1000 gives 0.
    ''' </summary>
    Private Sub PFM_BuildStream(ByVal pfmStream As IO.Stream, ByVal pfmAscent As Integer, _
        ByVal pfmDescent As Integer, ByRef pfmCharWidths() As Integer, _
        ByRef pfmCharNames() As String, ByVal pfmFirstCharIdx As Integer, _
        ByVal pfmLastCharIdx As Integer, ByVal pfmFontName As String)

        Dim pfmSize As Integer
        Dim pfmType As Integer
        Dim pfmPoint As Integer
        Dim pfmResVert As Integer
        Dim pfmResHorz As Integer
        Dim pfmIntLeading As Integer
        Dim pfmExtLeading As Integer
        Dim pfmWeight As Integer
        Dim pfmCharSet As Byte
        Dim pfmPitchAndFamily As Integer
        Dim pfmDefaultChar As Integer

        Dim pfmExtentTableOffset As Integer
        Dim pfmDriverInfoPSnameOffset As Integer

        Dim pfmPtSizeX20 As Integer
        Dim pfmCapHeight As Integer
        Dim pfmXheight As Integer
        Dim pfmLowcaseAscent As Integer
        Dim pfmLowcaseDescent As Integer

        Dim pfmHeaderBytes() As Byte
        Dim pfmExtMetricsBytes() As Byte
        Dim pfmExtentTableBytes() As Byte ' Character width values.
        Dim pfmDriverInfoBytes() As Byte
        Dim pfmExtensionBytes() As Byte ' 30 bytes following the header, extension values.

        'FIXED PARAMETER VALUES.
        pfmPtSizeX20 = 240
        pfmCapHeight = 880
        pfmXheight = 880
        pfmLowcaseAscent = 880
        pfmLowcaseDescent = 120

        pfmExtMetricsBytes = PFM_BuildExtendedTextMetricsBytes(pfmPtSizeX20, pfmCapHeight, pfmXheight, pfmLowcaseAscent, pfmLowcaseDescent)
        pfmDriverInfoBytes = PFM_BuildPSDriverInfoBytes(pfmFontName, pfmFontName)
        pfmExtentTableBytes = PFM_BuildExtentTableBytes(pfmCharWidths, pfmCharNames, pfmFirstCharIdx, pfmLastCharIdx)

        ' The extent table directly follows the driver info strings, which start at 199 = 117 + 30
        ' + 52. With the name "Abc" the strings take 19 bytes, so the table starts at 218.
        pfmExtentTableOffset = 199 + pfmDriverInfoBytes.Length
        ' 210 = 199 + 11: the second driver info string starts after "PostScript" and its zero
        ' byte.
        pfmDriverInfoPSnameOffset = 210
        pfmExtensionBytes = PFM_BuildExtensionBytes(pfmExtentTableOffset, pfmDriverInfoPSnameOffset)

        ' &H75 = 117 is the header length. For example, 52 + 19 + 2 * 96 + 30 + 117 = 410 for 96
        ' codes.
        pfmSize = pfmExtMetricsBytes.Length + pfmDriverInfoBytes.Length + pfmExtentTableBytes.Length + pfmExtensionBytes.Length + &H75

        pfmType = &H81 '  0x80 = Vector Font  0x01 = Soft/Device Font.
        pfmPoint = 10
        pfmResVert = 300
        pfmResHorz = 300

        'REQUIRES CALCULATION.
        If (pfmAscent - pfmDescent) < 1000 Then pfmIntLeading = 0 Else pfmIntLeading = (pfmAscent - pfmDescent) - 1000

        pfmExtLeading = 196
        pfmWeight = 400
        pfmCharSet = 2
        pfmPitchAndFamily = 81
        pfmDefaultChar = 0

        pfmHeaderBytes = PFM_BuildHeaderBytes(pfmSize, pfmType, pfmPoint, pfmResVert, pfmResHorz, _
                       pfmAscent, pfmIntLeading, pfmExtLeading, _
                       pfmWeight, pfmCharSet, pfmPitchAndFamily, _
                       pfmFirstCharIdx, pfmLastCharIdx, pfmDefaultChar)

        ' Sections are written in file order: header 0-116, extension 117-146, metrics 147-198,
        ' driver info from 199, then the extent table. The offsets stored in the header and
        ' extension assume exactly this order.
        pfmStream.Position = 0
        pfmStream.Write(pfmHeaderBytes, 0, pfmHeaderBytes.Length)
        pfmStream.Write(pfmExtensionBytes, 0, pfmExtensionBytes.Length)
        pfmStream.Write(pfmExtMetricsBytes, 0, pfmExtMetricsBytes.Length)
        pfmStream.Write(pfmDriverInfoBytes, 0, pfmDriverInfoBytes.Length)
        pfmStream.Write(pfmExtentTableBytes, 0, pfmExtentTableBytes.Length)

    End Sub


    ''' <summary>
    ''' Builds the width table for codes firstCharIdx to lastCharIdx. Each entry is a 16-bit
    ''' little-endian word.
    ''' </summary>
    Private Function PFM_BuildExtentTableBytes(ByRef charWidths() As Integer, ByRef charNames() As String, _
        ByVal firstCharIdx As Integer, ByVal lastCharIdx As Integer) As Byte()
        Dim i, dBW, bwCount, curIdx As Integer

        bwCount = lastCharIdx - firstCharIdx + 1
        dBW = charWidths.Length
        Dim bw As Integer ' Character Width must be converted to 4 byte number.
        Dim ByteLow, ByteMidL, ByteMidH, ByteHigh As Byte
        ' bwCount * 2 bytes. With first 32 and last 126 that is 95 codes and 190 bytes. New arrays
        ' start zeroed.
        Dim pfmExtentTableBytes(bwCount * 2 - 1) As Byte

        curIdx = 0
        For i = firstCharIdx To firstCharIdx + bwCount - 1 '  Build extent table bytes.
            If charNames(i) <> "" Then '  Skip characters whose width is not defined.
                ' Codes past the end of charWidths get width 0.
                If i < dBW Then
                    bw = CType(charWidths(i), Integer)
                Else
                    bw = 0
                End If

                ' Only the low 16 bits of the width are stored.
                PFA_4BytesFromLONG(bw, ByteHigh, ByteMidH, pfmExtentTableBytes(curIdx * 2 + 1), pfmExtentTableBytes(curIdx * 2))
            End If
            curIdx = curIdx + 1
        Next i

        'Next it is possible to write the bytes to the *.pfm file.
        Return pfmExtentTableBytes


    End Function

    'ONLY RUN ONE TIME PER *.pfb file, need to create and return variable of known length.
    Private Function PFM_BuildPSDriverInfoBytes(ByVal pfmWindowsName As String, ByVal pfmPostscriptName As String) As Byte()
        ' The result is "PostScript", 0, pfmPostscriptName, 0, pfmWindowsName, 0. Its length is
        ' the three lengths plus 3. With both names "Abc" that is 19 bytes, with fields at 0, 11
        ' and 15. The array is zeroed by ReDim, so the separators need no writes.
        Dim fStrB() As Byte = {0}
        Dim lenFb As Integer
        Dim k, i As Integer
        Dim restOfDriverInfoFields As String

        'PS DriverInfo: ***************************************************************
        restOfDriverInfoFields = "PostScript"

        lenFb = Len(restOfDriverInfoFields) + Len(pfmWindowsName) + Len(pfmPostscriptName) + 3
        ReDim fStrB(lenFb - 1)

        k = 0
        For i = 1 To Len(restOfDriverInfoFields)
            fStrB(k + i - 1) = Asc(Mid(restOfDriverInfoFields, i, 1))
        Next i

        k = Len(restOfDriverInfoFields) + 1
        For i = 1 To Len(pfmPostscriptName)
            fStrB(k + i - 1) = Asc(Mid(pfmPostscriptName, i, 1))
        Next i

        ' This start is computed from Len(pfmWindowsName), but the field before it holds
        ' pfmPostscriptName. The fields line up only when both names have the same length, as when
        ' PFM_BuildStream passes the same name twice.
        k = Len(restOfDriverInfoFields) + 1 + Len(pfmWindowsName) + 1
        For i = 1 To Len(pfmWindowsName)
            fStrB(k + i - 1) = Asc(Mid(pfmWindowsName, i, 1))
        Next i

        'Next it is possible to write the bytes to the *.pfm file.
        Return fStrB
    End Function

    ''' <summary>
    ''' Packs 26 values as 16-bit little-endian words into the 52-byte metrics block. Only the low
    ''' two bytes of each value are kept.
    ''' </summary>
    Private Function PFM_BuildExtendedTextMetricsBytes(ByVal pfmPtSizeX20 As Integer, ByVal pfmCapHeight As Integer, _
        ByVal pfmXheight As Integer, ByVal pfmLowcaseAscent As Integer, ByVal pfmLowcaseDescent As Integer) As Byte()
        Dim fByteUnit As Byte
        Dim fByteB(51) As Byte
        Dim fLngA As Integer

        Dim pfmEtmSize As Integer
        Dim pfmOrientation As Integer
        Dim pfmMasterHeight As Integer
        Dim pfmMinScale As Integer
        Dim pfmMaxScale As Integer
        Dim pfmMasterUnits As Integer
        Dim pfmSlant As Integer
        Dim pfmSuperScript As Integer
        Dim pfmSubScript As Integer
        Dim pfmSuperScriptSize As Integer
        Dim pfmSubScriptSize As Integer
        Dim pfmUnderlineOffset As Integer
        Dim pfmUnderlineWidth As Integer
        Dim pfmDoubleUpperUnderlineOffset As Integer
        Dim pfmDoubleLowerUnderlineOffset As Integer
        Dim pfmDoubleUpperUnderlineWidth As Integer
        Dim pfmDoubleLowerUnderlineWidth As Integer
        Dim pfmStrikeOutOffset As Integer
        Dim pfmStrikeOutWidth As Integer
        Dim pfmKernPairs As Integer
        Dim pfmKernTracks As Integer

        'FIXED DEFAULT VALUES:
        pfmEtmSize = &H34 '  52 byte Extended Text Metrics table.
        pfmOrientation = 0
        pfmMasterHeight = 1000
        pfmMinScale = 3
        pfmMaxScale = 1000
        pfmMasterUnits = 1000
        pfmSlant = 0

        ' Negative values keep the low word of their two's complement. For example, -500 becomes
        ' the bytes 0C FE.
        pfmSuperScript = -500
        pfmSubScript = 250
        pfmSuperScriptSize = 500
        pfmSubScriptSize = 500

        pfmUnderlineOffset = 100
        pfmUnderlineWidth = 50
        pfmDoubleUpperUnderlineOffset = 50
        pfmDoubleLowerUnderlineOffset = 100
        pfmDoubleUpperUnderlineWidth = 25
        pfmDoubleLowerUnderlineWidth = 25
        pfmStrikeOutOffset = 405
        pfmStrikeOutWidth = 50
        pfmKernPairs = 0
        pfmKernTracks = 0


        '--- ExtTextMetric section.
        fLngA = pfmEtmSize : PFA_4BytesFromLONG(fLngA, fByteUnit, fByteUnit, fByteB(1), fByteB(0))
        fLngA = pfmPtSizeX20 : PFA_4BytesFromLONG(fLngA, fByteUnit, fByteUnit, fByteB(3), fByteB(2))
        fLngA = pfmOrientation : PFA_4BytesFromLONG(fLngA, fByteUnit, fByteUnit, fByteB(5), fByteB(4))
        fLngA = pfmMasterHeight : PFA_4BytesFromLONG(fLngA, fByteUnit, fByteUnit, fByteB(7), fByteB(6))
        fLngA = pfmMinScale : PFA_4BytesFromLONG(fLngA, fByteUnit, fByteUnit, fByteB(9), fByteB(8))
        fLngA = pfmMaxScale : PFA_4BytesFromLONG(fLngA, fByteUnit, fByteUnit, fByteB(11), fByteB(10))
        fLngA = pfmMasterUnits : PFA_4BytesFromLONG(fLngA, fByteUnit, fByteUnit, fByteB(13), fByteB(12))
        fLngA = pfmCapHeight : PFA_4BytesFromLONG(fLngA, fByteUnit, fByteUnit, fByteB(15), fByteB(14))
        fLngA = pfmXheight : PFA_4BytesFromLONG(fLngA, fByteUnit, fByteUnit, fByteB(17), fByteB(16))
        fLngA = pfmLowcaseAscent : PFA_4BytesFromLONG(fLngA, fByteUnit, fByteUnit, fByteB(19), fByteB(18))
        fLngA = pfmLowcaseDescent : PFA_4BytesFromLONG(fLngA, fByteUnit, fByteUnit, fByteB(21), fByteB(20))
        fLngA = pfmSlant : PFA_4BytesFromLONG(fLngA, fByteUnit, fByteUnit, fByteB(23), fByteB(22))
        fLngA = pfmSuperScript : PFA_4BytesFromLONG(fLngA, fByteUnit, fByteUnit, fByteB(25), fByteB(24))
        fLngA = pfmSubScript : PFA_4BytesFromLONG(fLngA, fByteUnit, fByteUnit, fByteB(27), fByteB(26))
        fLngA = pfmSuperScriptSize : PFA_4BytesFromLONG(fLngA, fByteUnit, fByteUnit, fByteB(29), fByteB(28))
        fLngA = pfmSubScriptSize : PFA_4BytesFromLONG(fLngA, fByteUnit, fByteUnit, fByteB(31), fByteB(30))
        fLngA = pfmUnderlineOffset : PFA_4BytesFromLONG(fLngA, fByteUnit, fByteUnit, fByteB(33), fByteB(32))
        fLngA = pfmUnderlineWidth : PFA_4BytesFromLONG(fLngA, fByteUnit, fByteUnit, fByteB(35), fByteB(34))
        fLngA = pfmDoubleUpperUnderlineOffset : PFA_4BytesFromLONG(fLngA, fByteUnit, fByteUnit, fByteB(37), fByteB(36))
        fLngA = pfmDoubleLowerUnderlineOffset : PFA_4BytesFromLONG(fLngA, fByteUnit, fByteUnit, fByteB(39), fByteB(38))
        fLngA = pfmDoubleUpperUnderlineWidth : PFA_4BytesFromLONG(fLngA, fByteUnit, fByteUnit, fByteB(41), fByteB(40))
        fLngA = pfmDoubleLowerUnderlineWidth : PFA_4BytesFromLONG(fLngA, fByteUnit, fByteUnit, fByteB(43), fByteB(42))
        fLngA = pfmStrikeOutOffset : PFA_4BytesFromLONG(fLngA, fByteUnit, fByteUnit, fByteB(45), fByteB(44))
        fLngA = pfmStrikeOutWidth : PFA_4BytesFromLONG(fLngA, fByteUnit, fByteUnit, fByteB(47), fByteB(46))
        fLngA = pfmKernPairs : PFA_4BytesFromLONG(fLngA, fByteUnit, fByteUnit, fByteB(49), fByteB(48))
        fLngA = pfmKernTracks : PFA_4BytesFromLONG(fLngA, fByteUnit, fByteUnit, fByteB(51), fByteB(50))

        Return fByteB
    End Function


    '(Extension is a 30 byte structure.)
    Private Function PFM_BuildExtensionBytes(ByVal pfmExtentTableOffset As Integer, _
        ByVal pfmDriverInfoPSnameOffset As Integer) As Byte()

        ' The layout is a 2-byte size followed by seven 4-byte little-endian values at offsets 2,
        ' 6, 10, 14, 18, 22 and 26.
        Dim fLngA, pfmXtnSize, pfmExtMetricsOffset, pfmOriginTableOffset As Integer
        Dim pfmPairKernTableOffset, pfmTrackKernTableOffset, pfmReserved As Integer
        Dim fByteUnit, byteB(29) As Byte

        'FIXED PARAMETER VALUES.
        pfmXtnSize = &H1E
        ' &H93 = 147 is where the metrics block is written. PFMfile_GetInfo_ExtendedTextMetrics
        ' reads from the same fixed position.
        pfmExtMetricsOffset = &H93
        pfmOriginTableOffset = 0
        pfmPairKernTableOffset = 0
        pfmTrackKernTableOffset = 0
        pfmReserved = 0


        'GENERATE A BYTE STREAM FROM 30 BYTES:
        fLngA = pfmXtnSize : PFA_4BytesFromLONG(fLngA, fByteUnit, fByteUnit, byteB(1), byteB(0))
        fLngA = pfmExtMetricsOffset : PFA_4BytesFromLONG(fLngA, byteB(5), byteB(4), byteB(3), byteB(2))
        fLngA = pfmExtentTableOffset : PFA_4BytesFromLONG(fLngA, byteB(9), byteB(8), byteB(7), byteB(6))
        fLngA = pfmOriginTableOffset : PFA_4BytesFromLONG(fLngA, byteB(13), byteB(12), byteB(11), byteB(10))
        fLngA = pfmPairKernTableOffset : PFA_4BytesFromLONG(fLngA, byteB(17), byteB(16), byteB(15), byteB(14))
        fLngA = pfmTrackKernTableOffset : PFA_4BytesFromLONG(fLngA, byteB(21), byteB(20), byteB(19), byteB(18))
        fLngA = pfmDriverInfoPSnameOffset : PFA_4BytesFromLONG(fLngA, byteB(25), byteB(24), byteB(23), byteB(22))
        fLngA = pfmReserved : PFA_4BytesFromLONG(fLngA, byteB(29), byteB(28), byteB(27), byteB(26))
        Return byteB


    End Function

    ''' <summary>
    ''' Builds the 117-byte header. Offsets and widths match what PFMfile_GetInfo_Header reads back.
    ''' </summary>
    Private Function PFM_BuildHeaderBytes(ByVal pfmSize As Integer, ByVal pfmType As Integer, _
        ByVal pfmPoint As Integer, ByVal pfmResVert As Integer, ByVal pfmResHorz As Integer, _
        ByVal pfmAscent As Integer, ByVal pfmIntLeading As Integer, ByVal pfmExtLeading As Integer, _
        ByVal pfmWeight As Integer, ByVal pfmCharSet As Byte, ByVal pfmPitchAndFamily As Integer, _
        ByVal pfmFirstChar As Integer, ByVal pfmLastChar As Integer, ByVal pfmDefaultChar As Integer) As Byte()

        ' These lines overwrite the arguments, so the header always carries type &H81 and point 10
        ' whatever the caller passes.
        pfmType = &H81
        pfmPoint = 10

        Dim fByteUnit, fByteB(116), ByteLong0, ByteLong1 As Byte
        Dim i, k, fLngA, fLngB As Integer

        Dim pfmVersion As Integer
        Dim pfmCopyright As String = ""

        Dim pfmItalic As Byte
        Dim pfmUnderline As Byte
        Dim pfmStrikeout As Byte

        Dim pfmPixWidth As Integer
        Dim pfmPixHeight As Integer

        Dim pfmAvgWidth As Integer
        Dim pfmMaxWidth As Integer

        Dim pfmBreakChar As Integer

        Dim bI1 As Integer '  length of copyright string.
        Dim pfmWidthBytes As Integer
        Dim pfmDeviceOffset As Integer
        Dim pfmFaceOffset As Integer
        Dim pfmBitsPointer As Integer
        Dim pfmBitsOffset As Integer

        'FIXED VARIABLES for *.pfm file.
        pfmVersion = &H100

        pfmItalic = 0
        pfmUnderline = 0
        pfmStrikeout = 0

        pfmPixWidth = 0
        pfmPixHeight = 1000

        pfmAvgWidth = 500
        pfmMaxWidth = 1000
        pfmBreakChar = 0
        pfmWidthBytes = 0
        pfmDeviceOffset = 199 ' Device Name, Postscript fonts are ALWAYS "PostScript"
        ' 210 must equal pfmDriverInfoPSnameOffset in PFM_BuildStream, the start of the second
        ' driver info string.
        pfmFaceOffset = 210
        pfmBitsPointer = 0
        pfmBitsOffset = 0

        pfmCopyright = "Copyright Shmopyright"
        bI1 = Len(pfmCopyright)
        ' At most 59 characters are copied, so byte 65 stays zero and the 60-byte field at 6-65 is
        ' always terminated.
        If bI1 > 59 Then bI1 = 59
        PFA_4BytesFromLONG(pfmVersion, ByteLong1, ByteLong0, fByteB(1), fByteB(0))
        PFA_4BytesFromLONG(pfmSize, fByteB(5), fByteB(4), fByteB(3), fByteB(2))

        For i = 1 To bI1
            fByteB(6 + i - 1) = Asc(Mid(pfmCopyright, i, 1))
        Next i

        PFA_4BytesFromLONG(pfmType, ByteLong0, ByteLong1, fByteB(67), fByteB(66))
        'bit 0       0=Soft/Device Font.  1=Rasterized Bitmap.
        'bit 7 (128) 1=Vector Font.

        PFA_4BytesFromLONG(pfmPoint, ByteLong0, ByteLong1, fByteB(69), fByteB(68))
        PFA_4BytesFromLONG(pfmResVert, ByteLong0, ByteLong1, fByteB(71), fByteB(70))
        PFA_4BytesFromLONG(pfmResHorz, ByteLong0, ByteLong1, fByteB(73), fByteB(72))
        PFA_4BytesFromLONG(pfmAscent, ByteLong0, ByteLong1, fByteB(75), fByteB(74))
        PFA_4BytesFromLONG(pfmIntLeading, ByteLong0, ByteLong1, fByteB(77), fByteB(76))
        PFA_4BytesFromLONG(pfmExtLeading, ByteLong0, ByteLong1, fByteB(79), fByteB(78))
        PFA_4BytesFromLONG(pfmWeight, ByteLong0, ByteLong1, fByteB(84), fByteB(83))
        ' Passing a literal 0 to a ByRef byte sends a temporary. Only the low byte then reaches
        ' the array, which gives the one-byte fields at 85, 90 and 95-98. The same applies to the
        ' third byte of the two-byte fields below.
        fLngA = pfmCharSet : PFA_4BytesFromLONG(fLngA, ByteLong0, ByteLong1, 0, fByteB(85))
        PFA_4BytesFromLONG(pfmPixWidth, 0, ByteLong1, fByteB(87), fByteB(86))
        PFA_4BytesFromLONG(pfmPixHeight, 0, ByteLong1, fByteB(89), fByteB(88))
        PFA_4BytesFromLONG(pfmPitchAndFamily, ByteLong0, ByteLong1, 0, fByteB(90))
        PFA_4BytesFromLONG(pfmAvgWidth, 0, ByteLong1, fByteB(92), fByteB(91))
        PFA_4BytesFromLONG(pfmMaxWidth, 0, ByteLong1, fByteB(94), fByteB(93))
        PFA_4BytesFromLONG(pfmFirstChar, ByteLong0, ByteLong1, 0, fByteB(95))
        PFA_4BytesFromLONG(pfmLastChar, ByteLong0, ByteLong1, 0, fByteB(96))
        PFA_4BytesFromLONG(pfmDefaultChar, ByteLong0, ByteLong1, 0, fByteB(97))
        PFA_4BytesFromLONG(pfmBreakChar, ByteLong0, ByteLong1, 0, fByteB(98))
        PFA_4BytesFromLONG(pfmWidthBytes, 0, ByteLong1, fByteB(100), fByteB(99))
        PFA_4BytesFromLONG(pfmDeviceOffset, fByteB(104), fByteB(103), fByteB(102), fByteB(101))
        PFA_4BytesFromLONG(pfmFaceOffset, fByteB(108), fByteB(107), fByteB(106), fByteB(105))
        PFA_4BytesFromLONG(pfmBitsPointer, fByteB(112), fByteB(111), fByteB(110), fByteB(109))
        PFA_4BytesFromLONG(pfmBitsOffset, fByteB(116), fByteB(115), fByteB(114), fByteB(113))

        Return fByteB


    End Function


    ' PFM_InstallFontFilePrivate:
    '   Install a font in the Windows font pool.
    '
    '   files to be installed: paths "pfmFileName" and "pfbFileName" are full
    '   paths of *.pfm and the corresponding *.pfb files
    '
    Public Function PFM_InstallFontFilePrivate(ByVal pfmFileName As String, ByVal pfbFileName As String) As Boolean
        Dim rv As Integer
        Dim fileNames As String
        Dim dr As Integer

        ' Type 1 fonts are added by their .pfm and .pfb paths joined by "|". The trailing Chr(0)
        ' ends the native string where the marshaler's own terminator would, so the uninstall
        ' string without it names the same pair.
        fileNames = pfmFileName & "|" & pfbFileName & Chr(0)

        ' The return value is the number of fonts added, and 0 means failure.
        rv = AddFontResourceEx(fileNames, FR_PRIVATE, 0)
        ' PostMessage to HWND_BROADCAST queues the message for every top-level window and returns
        ' without waiting for them. The result is not checked.
        dr = PostMessage(HWND_BROADCAST, WM_FONTCHANGE, 0, 0)

        PFM_InstallFontFilePrivate = (rv <> 0)
    End Function


    ' PFM_UninstallFontFilePrivate:
    '   Remove a font from the Windows font pool. The font is given by full path
    '   names "pfmFileName" of *.pfm and "pfbFileName" of the corresponding
    '   *.pfb files
    '
    Public Function PFM_UninstallFontFilePrivate(ByVal pfmFileName As String, ByVal pfbFileName As String) As Boolean
        Dim rv As Integer
        Dim fileNames As String

        fileNames = pfmFileName & "|" & pfbFileName

        ' Removal must use the same file string and the same FR_PRIVATE flag as the add.
        rv = RemoveFontResourceEx(fileNames, FR_PRIVATE, 0)

        PFM_UninstallFontFilePrivate = (rv <> 0)
    End Function


    '=======================================================================================
    ' ArrayB_GetString:
    '   Return a string taken from a given Byte type array.
    '   Parameters:
    '   byteArray - source array of Byte type
    '   strStartPos - start position of the output string content (position in byteArray)
    '   strLength - length of string to be parsed
    Private Function ArrayB_GetString(ByRef byteArray() As Byte, ByVal strStartPos As Integer, _
        ByVal strLength As Integer) As String
        Dim fLen As Integer
        Dim strRd As String
        Dim subStrLen As Integer

        fLen = byteArray.Length

        'Validate string length - cannot be out of the array range
        If fLen - (strStartPos + strLength - 1) < 1 Then
            ' Clamps the length to the end of the array. For example, array length 10, start 4 and
            ' length 8 give 10 - 11 < 1, so the length becomes 6.
            strLength = fLen - strStartPos
        End If

        'Bail out if the subString length is less than 1.
        If strLength < 1 Then
            Return ""
        End If

        'Convert Byte array subset to a String.
        strRd = System.Text.Encoding.GetEncoding(System.Globalization.CultureInfo.CurrentCulture.TextInfo.ANSICodePage).GetString(byteArray, strStartPos, strLength)

        'Search for the zero byte (= end-of-string symbol) in the string
        subStrLen = InStr(strRd, Chr(0))
        ' The ANSI code page is the one Chr and Asc use. Everything from the first zero byte on is
        ' dropped, so binary data containing zeros is cut short there.
        If subStrLen > 0 Then
            strRd = Left(strRd, subStrLen - 1)
        End If

        Return strRd
    End Function

    ''' <summary>
    ''' Builds an Integer from up to four bytes, with ByteLow least significant. NumBitsForSIGN &gt;
    ''' 0 treats the value as an N-bit two's complement number. For example, with 16 the bytes 38 FF
    ''' give 65336 - 65536 = -200. The byte parameters are ByRef but never written.
    ''' </summary>
    Private Function PFA_4BytesToLONG(ByRef ByteHigh As Byte, ByRef ByteMidH As Byte, _
        ByRef ByteMidL As Byte, ByRef ByteLow As Byte, _
        ByVal NumBitsForSIGN As Integer, ByVal reverseBytes As Boolean) As Integer
        Dim lngOut As Integer = 0
        Dim byteArr(3) As Byte
        Dim uIntLng As UInt32

        ' byteArr(0) is the least significant byte, which is how BitConverter reads it on
        ' little-endian Windows machines.
        If reverseBytes = False Then
            byteArr(0) = ByteLow
            byteArr(1) = ByteMidL
            byteArr(2) = ByteMidH
            byteArr(3) = ByteHigh
        Else
            byteArr(3) = ByteLow
            byteArr(2) = ByteMidL
            byteArr(1) = ByteMidH
            byteArr(0) = ByteHigh
        End If

        uIntLng = BitConverter.ToUInt32(byteArr, 0)

        'Need to check to see if value is negative, if so need to convert back to neg. value.
        If (NumBitsForSIGN > 0) Then
            ' 2 ^ N is a Double, so the comparison and subtraction run in floating point. Results
            ' stay exact for N up to 32.
            If uIntLng > (2 ^ (NumBitsForSIGN - 1) - 1) Then
                lngOut = CType(uIntLng - (2 ^ NumBitsForSIGN), Integer) '  Subtract the bias from the result to make it negative.
            Else
                lngOut = CType(uIntLng, Integer)
            End If
        Else
            ' With no sign bits, a value above 2147483647 does not fit an Integer and the checked
            ' conversion throws OverflowException.
            lngOut = CType(uIntLng, Integer)
        End If

        Return lngOut
    End Function

    ''' <summary>
    ''' One step of Type 1 decryption: plain = cipher Xor (r &gt;&gt; 8), then r = (cipher + r) *
    ''' 52845 + 22719 mod 65536. cypherValR carries r between calls, so the bytes of one run must go
    ''' through in order with one shared variable. For example, with r = 55665 and cipher 0, the
    ''' plain byte is 217 and r becomes 56284.
    ''' </summary>
    Private Function PFA_DecryptByte(ByVal inpByteC As UInt16, ByRef cypherValR As UInt16) As UInt16
        ' Get next plain byte from encrypted byte.
        Dim C01, C02 As UInt16
        Dim C1, C2, M As Int64
        Dim C0 As UInt16 = 0
        Dim outByte As UInt16

        C1 = 52845
        C2 = 22719

        C0 = (cypherValR >> 8)
        outByte = inpByteC Xor C0

        ' The key advances on the cipher byte, not the plain byte, so this step needs the
        ' encrypted input.
        M = inpByteC
        M = M + cypherValR

        ' Int64 is used because (65535 + 255) * 52845 exceeds the Integer range.
        M = (M * C1) + C2
        M = M Mod 65536
        cypherValR = M

        Return outByte
    End Function

    'Type 1 Charstring Decoder: Charstrings must be decoded to obtain char widths.
    Private Function PFA_DecodeCharStringBytes(ByRef inpBytes() As Byte, ByVal numBytes As Integer) As String
        ' Turns a decrypted charstring into space-separated text, with numbers in decimal and
        ' commands by name. The first 4 bytes are skipped. Bytes 32-246 give v - 139, so 139 gives
        ' 0 and 32 gives -107. Bytes 247-250 with next byte w give (v - 247) * 256 + w + 108, so
        ' 247 0 gives 108 and 250 255 gives 1131. Bytes 251-254 give -(v - 251) * 256 - w - 108,
        ' so 251 0 gives -108. Operand bytes are consumed by raising the loop variable, which For
        ' honours.
        Dim b0, b1, b2 As Integer
        Dim outStr As String = ""

        'PURPOSE: This routine decodes charstrings, *.pfa file fonts must use this to decode char widths.
        For b0 = 4 To numBytes - 1 'First 4 bytes are random bytes that are discarded.
            b2 = inpBytes(b0) '  Next byte is read, value determines if bytes to follow or command byte.
            If b2 > 31 Then
                If b2 >= 32 And b2 <= 246 Then '  1 byte interger
                    outStr = outStr & CStr(b2 - 139)
                    b0 = b0 + 0
                End If
                If b2 >= 247 And b2 <= 250 Then '  2 byte postive integer
                    ' Stops instead of reading past numBytes when an operand is cut off. The
                    ' partial number is dropped.
                    If b0 + 1 >= numBytes Then Exit For
                    b1 = inpBytes(b0 + 1)
                    outStr = outStr & CStr(((b2 - 247) * 256) + b1 + 108)
                    b0 = b0 + 1
                End If
                If b2 >= 251 And b2 <= 254 Then
                    If b0 + 1 >= numBytes Then Exit For
                    b1 = inpBytes(b0 + 1)
                    outStr = outStr & CStr((-(b2 - 251) * 256) - b1 - 108)
                    b0 = b0 + 1
                End If
                ' Code 255 takes the next four bytes, high byte first.
                If b2 = 255 Then
                    If b0 + 4 >= numBytes Then Exit For
                    outStr = outStr & CStr(PFA_4BytesToLONG(inpBytes(b0 + 1), inpBytes(b0 + 2), inpBytes(b0 + 3), inpBytes(b0 + 4), 32, False))
                    b0 = b0 + 4
                End If

            Else
                Select Case b2
                    Case 1
                        outStr = outStr & "hstem"
                    Case 3
                        outStr = outStr & "vstem"
                    Case 4
                        outStr = outStr & "vmoveto"
                    Case 5
                        outStr = outStr & "rlineto"
                    Case 6
                        outStr = outStr & "hlineto"
                    Case 7
                        outStr = outStr & "vlineto"
                    Case 8
                        outStr = outStr & "rrcurveto"
                    Case 9
                        outStr = outStr & "closepath"
                    Case 10
                        outStr = outStr & "callsubr"
                    Case 11
                        outStr = outStr & "return"
                    Case 12 '  Command is 2 bytes.
                        If b0 + 1 >= numBytes Then Exit For
                        b1 = inpBytes(b0 + 1)
                        If b1 = 0 Then outStr = outStr & "dotsection"
                        If b1 = 1 Then outStr = outStr & "vstem3"
                        If b1 = 2 Then outStr = outStr & "hstem3"
                        If b1 = 6 Then outStr = outStr & "seac"
                        If b1 = 7 Then outStr = outStr & "sbw"
                        If b1 = 12 Then outStr = outStr & "div"
                        If b1 = 16 Then outStr = outStr & "callothersubr"
                        If b1 = 17 Then outStr = outStr & "pop"
                        If b1 = 33 Then outStr = outStr & "setcurrentpoint"
                        ' The second byte is consumed even when it matches none of the names
                        ' above.
                        b0 = b0 + 1
                    Case 13
                        outStr = outStr & "hsbw"
                    Case 14
                        outStr = outStr & "endchar"

                    Case 21
                        outStr = outStr & "rmoveto"
                    Case 22
                        outStr = outStr & "hmoveto"

                    Case 30
                        outStr = outStr & "vhcurveto"
                    Case 31
                        outStr = outStr & "hvcurveto"

                    Case Else
                        ' Any other code below 32 opens a modal message box each time it occurs,
                        ' which halts the conversion until the box is dismissed.
                        MsgBox("Unknown CharString Command Code = " & b2 & "  " & b1)

                End Select

            End If
            ' Every token is followed by one space. PFAfile_GetDecryptedInfo splits this text on
            ' single spaces.
            outStr = outStr & " "
        Next b0

        Return outStr
    End Function

    ''' <summary>
    ''' Decodes a DICT byte run to text using the same number forms as PFA_DecodeCharStringBytes,
    ''' plus 28. Codes below 32 other than 28-30 are operators, and 12 takes a second byte. The
    ''' first 4 bytes are skipped here too.
    ''' </summary>
    Private Function CID_DecodeDICTbytes(ByRef inpBytes() As Byte, ByVal numBytes As Integer) As String
        Dim b0, b1, b2, b3, b4 As Integer
        Dim outStr As String = ""
        'PURPOSE: This routine decodes the bytes of a CID font DICT.

        For b0 = 4 To numBytes - 1 '  First 4 bytes are random bytes that are discarded.
            b2 = inpBytes(b0) '  Next byte is read, value determines if bytes to follow or command byte.
            If b2 < 32 And Not (b2 = 28) And Not (b2 = 29) And Not (b2 = 30) Then
                Select Case b2

                    Case 0
                        outStr = outStr & "version"
                    Case 1
                        outStr = outStr & "Notice"
                    Case 2
                        outStr = outStr & "FullName"
                    Case 3
                        outStr = outStr & "FamilyName"
                    Case 4
                        outStr = outStr & "Weight"
                    Case 5
                        outStr = outStr & "FontBBox"
                    Case 6
                        outStr = outStr & "BlueValues"
                    Case 7
                        outStr = outStr & "OtherBlues"
                    Case 8
                        outStr = outStr & "FamilyBlues"
                    Case 9
                        outStr = outStr & "FamilyOtherBlues"
                    Case 10
                        outStr = outStr & "StdHW"
                    Case 11
                        outStr = outStr & "StdVW"

                    Case 12 '  Command is 2 bytes.
                        b1 = inpBytes(b0 + 1)
                        If b1 = 0 Then outStr = outStr & "Copyright"
                        If b1 = 1 Then outStr = outStr & "isFixedPitch"
                        If b1 = 2 Then outStr = outStr & "ItalicAngle"
                        If b1 = 3 Then outStr = outStr & "UnderlinePosition"
                        If b1 = 4 Then outStr = outStr & "UnderlineThickness"
                        If b1 = 5 Then outStr = outStr & "PaintType"
                        If b1 = 6 Then outStr = outStr & "CharstringType"
                        If b1 = 7 Then outStr = outStr & "FontMatrix"
                        If b1 = 8 Then outStr = outStr & "StrokeWidth"
                        If b1 = 9 Then outStr = outStr & "BlueScale"
                        If b1 = 10 Then outStr = outStr & "BlueShift"
                        If b1 = 11 Then outStr = outStr & "BlueFuzz"
                        If b1 = 12 Then outStr = outStr & "StemSnapH"
                        If b1 = 13 Then outStr = outStr & "StemSnapV"
                        If b1 = 14 Then outStr = outStr & "ForceBold"
                        If b1 = 15 Then outStr = outStr & "-Reserved-"
                        If b1 = 16 Then outStr = outStr & "-Reserved-"
                        If b1 = 17 Then outStr = outStr & "LanguageGroup"
                        If b1 = 18 Then outStr = outStr & "ExpansionFactor"
                        If b1 = 19 Then outStr = outStr & "initialRandomSeed"
                        If b1 = 20 Then outStr = outStr & "SyntheticBase"
                        If b1 = 21 Then outStr = outStr & "PostScript"
                        If b1 = 22 Then outStr = outStr & "BaseFontName"
                        If b1 = 23 Then outStr = outStr & "BaseFontBlend"
                        If b1 = 24 Then outStr = outStr & "-Reserved-"
                        If b1 = 25 Then outStr = outStr & "-Reserved-"
                        If b1 = 26 Then outStr = outStr & "-Reserved-"
                        If b1 = 27 Then outStr = outStr & "-Reserved-"
                        If b1 = 28 Then outStr = outStr & "-Reserved-"
                        If b1 = 29 Then outStr = outStr & "-Reserved-"
                        If b1 = 30 Then outStr = outStr & "ROS"
                        If b1 = 31 Then outStr = outStr & "CIDFontVersion"
                        If b1 = 32 Then outStr = outStr & "CIDFontRevision"
                        If b1 = 33 Then outStr = outStr & "CIDFontType"
                        If b1 = 34 Then outStr = outStr & "CIDCount"
                        If b1 = 35 Then outStr = outStr & "UIDBase"
                        If b1 = 36 Then outStr = outStr & "FDArray"
                        If b1 = 37 Then outStr = outStr & "FDSelect"
                        If b1 = 38 Then outStr = outStr & "FontName"
                        b0 = b0 + 1

                    Case 13
                        outStr = outStr & "UniqueID"
                    Case 14
                        outStr = outStr & "XUID"
                    Case 15
                        outStr = outStr & "charset"
                    Case 16
                        outStr = outStr & "Encoding"
                    Case 17
                        outStr = outStr & "CharStrings"
                    Case 18
                        outStr = outStr & "Private"
                    Case 19
                        outStr = outStr & "Subrs"
                    Case 20
                        outStr = outStr & "defaultWidthX"
                    Case 21
                        outStr = outStr & "nominalWidthX"
                    Case 22
                        outStr = outStr & "-Reserved-"
                    Case 23
                        outStr = outStr & "-Reserved-"
                    Case 24
                        outStr = outStr & "-Reserved-"
                    Case 25
                        outStr = outStr & "-Reserved-"
                    Case 26
                        outStr = outStr & "-Reserved-"
                    Case 27
                        outStr = outStr & "-Reserved-"

                    Case 31
                        outStr = outStr & "-Reserved-"

                    Case Else
                        MsgBox("Unknown CharString Command Code = " & b2 & "  " & b1)

                End Select

            Else
                If b2 >= 32 And b2 <= 246 Then '  1 byte interger
                    outStr = outStr & CStr(b2 - 139)
                    b0 = b0 + 0
                End If
                If b2 >= 247 And b2 <= 250 Then '  2 byte postive integer
                    b1 = inpBytes(b0 + 1)
                    outStr = outStr & CStr(((b2 - 247) * 256) + b1 + 108)
                    b0 = b0 + 1
                End If
                If b2 >= 251 And b2 <= 254 Then
                    b1 = inpBytes(b0 + 1)
                    outStr = outStr & CStr((-(b2 - 251) * 256) - b1 - 108)
                    b0 = b0 + 1
                End If
                ' Code 28 takes the next two bytes, high byte first, as a signed 16-bit value. For
                ' example, FF FE gives -2.
                If b2 = 28 Then
                    b1 = inpBytes(b0 + 1)
                    b3 = inpBytes(b0 + 2)
                    outStr = outStr & CStr(PFA_4BytesToLONG(0, 0, CByte(b1), CByte(b3), 16, False))
                    b0 = b0 + 2
                End If
                If b2 = 29 Then
                    b1 = inpBytes(b0 + 1)
                    b3 = inpBytes(b0 + 2)
                    b4 = inpBytes(b0 + 3)
                    outStr = outStr & CStr(PFA_4BytesToLONG(0, CByte(b1), CByte(b3), CByte(b4), 24, False))
                    b0 = b0 + 3
                End If
                If b2 = 30 Then
                End If

                If b2 = 255 Then
                    outStr = outStr & CStr(PFA_4BytesToLONG(inpBytes(b0 + 1), inpBytes(b0 + 2), inpBytes(b0 + 3), inpBytes(b0 + 4), 31, False))
                    b0 = b0 + 4
                End If

            End If

            outStr = outStr & " "
        Next

        Return outStr
    End Function


    '------------------------------------------------------------------------------
    ' PFBfile_ChangeFontName:
    '------------------------------------------------------------------------------
    Public Function PFBfile_ChangeFontName(ByVal pfbInputStream As IO.Stream, ByVal pfbOutputStream As IO.Stream, _
        ByVal newFullName As String, ByVal newFamilyName As String, ByVal newFontName As String) As Boolean

        ' Copies a PFB stream line by line, replacing any line that contains /FullName,
        ' /FamilyName or /FontName (case-insensitive) with a new definition. It then rewrites
        ' bytes 2-5 of the output. rv is never changed, so the result is always True.
        Dim i, j As Integer
        Dim blockEnd As Boolean
        Dim strRd, lineEnd As String
        Dim curPos, fLenLN, fLenHD, curLineLen As Integer
        Dim bytePfb() As Byte
        Dim rv As Boolean = True
        Dim lenPosition As Integer
        Dim outStrB() As Byte
        Dim fileLength As Int64
        Dim foundLocation As Long

        ReDim bytePfb(10000)
        strRd = ""
        fLenLN = 0
        fLenHD = 0

        'Rewrite the file.
        pfbOutputStream.Position = 0
        fileLength = 0

        lineEnd = ""
        lenPosition = 0
        blockEnd = True

        ReDim outStrB(0)

        'while not at end of file.
        While fileLength <= (pfbInputStream.Length - 1)

            ' Position is reset on each pass because each read fills a whole buffer but only one
            ' line is consumed.
            pfbInputStream.Position = fileLength
            If bytePfb.Length > (pfbInputStream.Length - fileLength) Then
                ' ReDim n gives n + 1 slots, one more than the bytes remaining. ReDim clears the
                ' array, so the spare byte stays zero; only the bytes read are used.
                ReDim bytePfb(CType(pfbInputStream.Length - fileLength, Integer))
            End If
            curLineLen = pfbInputStream.Read(bytePfb, 0, bytePfb.Length)

            strRd = System.Text.Encoding.GetEncoding(System.Globalization.CultureInfo.CurrentCulture.TextInfo.ANSICodePage).GetString(bytePfb, 0, curLineLen)
            fLenLN = InStr(1, strRd, Chr(&HA)) '  Find Line Feed byte in PFA text..
            fLenHD = InStr(1, strRd, Chr(&HD)) '  Find Carrige Return byte in PFA text.
            ' Takes whichever of CR and LF comes first. fLenLN is its 1-based position, so the
            ' line plus its one terminator is fLenLN bytes. For example, "abc" CR LF gives the
            ' line "abc" with an advance of 4, and the LF then arrives as an empty line.
            If (fLenHD > 0 And fLenHD < fLenLN) Or (fLenHD > 0 And fLenLN = 0) Then
                fLenLN = fLenHD
            End If
            If fLenLN = 0 Then
                'No end-of-line symbol is found, it is expected to be the end of file.
                fLenLN = strRd.Length
                lineEnd = Mid(strRd, fLenLN, 1)
            Else
                lineEnd = Mid(strRd, fLenLN, 1)
            End If

            'a line will be read from the text file.
            strRd = Left(strRd, fLenLN - 1)

            'CHANGES TO HEADER/POSTSCRIPT NAMES ARE MADE HERE:
            '=======================================================================

            i = InStr(1, strRd, "/FullName", CompareMethod.Text)
            ' The whole line is replaced, so anything else on it, including indentation, is lost.
            ' The checks run in order, so a line matching several keys ends up as the last match.
            If i Then strRd = "/FullName (" & newFullName & ") readonly def"
            i = InStr(1, strRd, "/FamilyName", CompareMethod.Text)
            If i Then strRd = "/FamilyName (" & newFamilyName & ") readonly def"
            i = InStr(1, strRd, "/FontName", CompareMethod.Text)
            If i Then strRd = "/FontName /" & newFontName & " def"

            ' The array is sized one past the line so the terminator appended next fits.
            ReDim outStrB(Len(strRd))
            strRd = strRd & lineEnd
            For j = 1 To Len(strRd)
                outStrB(j - 1) = Asc(Mid(strRd, j, 1))
            Next j

            pfbOutputStream.Write(outStrB, 0, outStrB.Length)
            ' lenPosition counts bytes up to and including the line with "currentfile eexec",
            ' because blockEnd turns False only after that line is counted.
            If blockEnd = True Then
                lenPosition = lenPosition + outStrB.Length
            End If

            If InStr(1, strRd, "currentfile eexec", CompareMethod.Text) Then
                blockEnd = False
            End If

            fileLength = fileLength + fLenLN
        End While

        ' Six bytes are taken off for the segment header at the start of the output, which is not
        ' part of the segment length. For example, 1200 bytes counted gives 1194.
        lenPosition = lenPosition - 6

        ' Bytes 2-5 hold the first segment's length, low byte first.
        pfbOutputStream.Position = 2
        ReDim outStrB(3)
        PFA_4BytesFromLONG(lenPosition, outStrB(3), outStrB(2), outStrB(1), outStrB(0))
        pfbOutputStream.Write(outStrB, 0, 4)

        PFBfile_ChangeFontName = rv

    End Function

    ''' <summary>
    ''' Scans PFA text line by line, as written by PFBfile_ConvertToPFAfile with decryption on. It
    ''' collects the encoding (code to glyph name), the full name, the bounding box, and each
    ''' encoded glyph's width from its decoded hsbw. Nothing assigns the function result, so it
    ''' returns False, and the outputs come back ByRef.
    ''' </summary>
    Public Function PFAfile_GetDecryptedInfo(ByVal pfaStream As IO.Stream, _
        ByRef pfaFontName As String, ByRef pfaBBox1 As Integer, ByRef pfaBBox2 As Integer, _
        ByRef pfaBBox3 As Integer, ByRef pfaBBox4 As Integer, _
        ByRef pfaCharNames() As String, ByRef pfaCharWidths() As Integer, _
        ByRef pfaCharCount As Integer) As Boolean

        'PURPOSE: Collect total number of chars, arrays of char names, char widths, int functionAscent From Specified PFA file.

        Dim i, j, k, ascenderValue As Integer, i2 As Integer
        Dim strRd, strTmp, lineEnd As String
        Dim bytePfa(), byteCsb(), dummyTempByte As Byte
        Dim curPos, fLenLN, fLenHD, curLineLen, ptrEnd, idx As Integer
        Dim rv, inPfbData As Boolean
        Dim fileLength As Int64
        Dim charNameSVpos, charNameFnd, charbyRd As Integer
        Dim charStartPos, charEndPos As Integer
        Dim encFnd, encVpos, encCnt As Integer
        Dim inCharStringsBlock As Boolean
        Dim inSubrsBlock As Boolean
        Dim outStr As String
        Dim charNamesSV, ch3a() As String

        pfaCharCount = 0 '  Reset total number of chars in PFA file.
        ReDim pfaCharWidths(0) '  Reset width of chars in PFA file.
        ReDim pfaCharNames(0) '  Reset name of chars in PFA file.
        ReDim bytePfa(10000) '  Buffer for the lines read from the PFA file.
        strRd = ""
        fLenLN = 0
        fLenHD = 0
        idx = 0
        curPos = 0
        fileLength = 0
        charbyRd = 0
        inCharStringsBlock = False
        inSubrsBlock = False
        inPfbData = False

        outStr = ""
        charNamesSV = ""
        ReDim ch3a(0)

        'Load the file into the ByteArray.
        fileLength = 0
        ptrEnd = -1
        While fileLength <= pfaStream.Length - 1
            pfaStream.Position = fileLength
            ' Each pass reads a whole buffer from the start of the current line, and only the part
            ' up to the first CR or LF is used.
            curLineLen = pfaStream.Read(bytePfa, 0, bytePfa.Length)

            strRd = System.Text.Encoding.GetEncoding(System.Globalization.CultureInfo.CurrentCulture.TextInfo.ANSICodePage).GetString(bytePfa, 0, curLineLen)
            fLenLN = InStr(1, strRd, Chr(&HA)) '  Find Line Feed byte in PFA text..
            fLenHD = InStr(1, strRd, Chr(&HD)) '  Find Carrige Return byte in PFA text.
            If (fLenHD > 0 And fLenHD < fLenLN) Or (fLenHD > 0 And fLenLN = 0) Then
                fLenLN = fLenHD
            End If
            If fLenLN = 0 Then
                'Not expected situation.   A line will be read from the text file.
                fLenLN = strRd.Length
            End If
            strRd = Left(strRd, fLenLN - 1)

            'may be need to read ino the CharStrings array and process character names?
            If inCharStringsBlock = True Then
                ' The encoding list ends at the first line that begins with "/". This check runs
                ' before the /Encoding test, so the /Encoding line itself is not taken as an
                ' entry.
                If Left(strRd, 1) = "/" Then
                    inCharStringsBlock = False
                Else
                    ' For example, "dup 65 /A put" stores "A" at index 65. Indexes outside the
                    ' arrays and lines without a name are ignored.
                    If Left(strRd, 3) = "dup" Then
                        charNamesSV = Trim(Mid(strRd, 4))
                        ch3a = Split(charNamesSV, " ")
                        charbyRd = CType(Val(ch3a(0)), Integer)
                        If charbyRd >= 0 And charbyRd < pfaCharNames.Length And ch3a.Length > 1 Then
                            pfaCharNames(charbyRd) = Mid(ch3a(1), 2)
                        End If

                    End If
                End If
            End If

            'GET Number of Characters on this font
            'InStr() with the "Text" compare option enabled finds a match regardless of case..
            i = InStr(1, strRd, "/Encoding", CompareMethod.Text) '  Encoding Vector in PFA file.
            If i Then
                'enable reading the strings on strings.
                inCharStringsBlock = True

                i = i + 9
                charNamesSV = Trim(Mid(strRd, i))
                ' "/Encoding 256 array" gives 256 slots. "/Encoding StandardEncoding def" gives
                ' Val = 0, so the arrays become empty and no dup line is stored. The count is
                ' clamped to 0 through the stream length.
                pfaCharCount = CType(Math.Min(Math.Max(Val(charNamesSV), 0), pfaStream.Length), Integer)

                'set up the arrays so they can be preserved.
                ReDim pfaCharWidths(pfaCharCount - 1)
                ' ReDim clears both arrays, so any names stored before this line are lost.
                ReDim pfaCharNames(pfaCharCount - 1)

            End If

            'GET PFA Font Name
            'Get the full name of the font.
            i = InStr(1, strRd, "/FullName", CompareMethod.Text)
            ' For example, "/FullName (Foo Bold) readonly def" gives Foo Bold: the text between
            ' the first "(" after the key and the last ")" on the line.
            If i Then
                i = InStr(i + 1, strRd, "(")
                charNamesSV = Mid(strRd, i + 1)
                i = InStrRev(charNamesSV, ")")
                If i > 1 Then charNamesSV = Left(charNamesSV, i - 1)
                pfaFontName = charNamesSV
            End If
            'GET PFA Font bounding box values.
            i = InStr(1, strRd, "/FontBBox", CompareMethod.Text)
            If i Then
                i = InStr(i + 1, strRd, "{")
                charNamesSV = Mid(strRd, i + 1)
                i = InStr(1, charNamesSV, "}")
                If i > 1 Then
                    charNamesSV = Left(charNamesSV, i - 1)
                    charNamesSV = Trim(charNamesSV)
                    ' Only the brace form is read, and the values must be separated by single
                    ' spaces. For example, "{-168 -218 1000 898}" gives -168, -218, 1000 and 898.
                    ch3a = Split(charNamesSV, " ")
                    If ch3a.Length > 3 Then
                        pfaBBox1 = CType(Val(ch3a(0)), Integer)
                        pfaBBox2 = CType(Val(ch3a(1)), Integer)
                        pfaBBox3 = CType(Val(ch3a(2)), Integer)
                        pfaBBox4 = CType(Val(ch3a(3)), Integer)
                    End If
                End If
            End If


            'CHECK TO DETERMINE IF THIS FONT IS EVEN ENCRYPTED, IF IT IS NOT ***** NOTHING IS READY TO BE PROCESSED YET.
            i = InStr(1, strRd, "currentfile eexec", CompareMethod.Text)
            ' Once set, this stays set until a line containing "end end".
            If i <> 0 Then inPfbData = True

            'At this point the font is encrypted and you can read the characters and charnames since they start to be listed.
            If inPfbData = True Then
                'Ignore the parts at the end.
                i = InStr(1, strRd, "end end", CompareMethod.Text)
                If i <> 0 Then
                    inPfbData = False

                'If first byte after encryption begins with a "/" then it is a character's name.
                ElseIf Left(strRd, 1) = "/" Then
                    ' Only lines holding a decoded charstring contain "hsbw". The converter writes
                    ' them as "/name length RD sbx wx hsbw ...".
                    i = InStr(i + 1, strRd, "hsbw", CompareMethod.Text)
                    If i <> 0 Then
                        charNamesSV = Left(strRd, i - 1) '  Get charactername in front of width value.
                        charNamesSV = Trim(charNamesSV)
                        ch3a = Split(charNamesSV, " ")
                        ptrEnd = -1


                        'This code gets the width values.
                        'it will repeatedly look for the next name to match it with the width value after it.
                        For j = 0 To pfaCharCount - 1
                            'search through until you find the match then get the width value.
                            If pfaCharNames(j) = Mid(ch3a(0), 2) Then
                                ' For example, "/A 98 RD 0 556 hsbw" splits into "/A", "98", "RD",
                                ' "0", "556", so the width is 556. Exit For stops at the first
                                ' code with this name, so a glyph encoded under several codes gets
                                ' its width only at the lowest one.
                                If ch3a.Length > 4 Then pfaCharWidths(j) = CType(Val(ch3a(4)), Integer)
                                Exit For
                            End If
                        Next j

                    End If

                End If
            End If

            ' Advances by the line plus one terminator character.
            fileLength = fileLength + fLenLN
        End While

    End Function


    ''' <summary>
    ''' Builds a PFM for a PFB: converts it to decrypted PFA text in a file, parses that back, and
    ''' writes metrics for the encoded code range. Both pfbStream and pfmStream are closed and
    ''' disposed here whatever the result. Returns False, with nothing written to pfmStream, when no
    ''' code has a glyph name, for example in a font that names StandardEncoding.
    ''' </summary>
    Public Function PFBfile_BuildPFMfile(ByVal pfbStream As IO.Stream, ByVal pfmStream As IO.Stream) As Boolean
        Dim i As Integer
        Dim inputBytes() As Byte

        Dim pfmCharWidths() As Integer
        Dim pfmCharNames() As String
        Dim pfmAscent, pfmDescent As Integer
        Dim charCount_encoded As Integer
        Dim pfaCharCount As Integer

        Dim pfaBBox1, pfaBBox2, pfaBBox3, pfaBBox4 As Integer
        Dim pfaFirstCharIdx, pfaLastCharIdx As Integer
        Dim fontName As String

        Dim pfaStream As IO.Stream = Nothing
        Dim pfaPath As String = IO.Path.GetTempFileName()

        ' GetTempFileName creates an empty file with a unique name in the temporary folder, and
        ' the file is deleted once the PFA text has been parsed.
        pfaStream = New IO.FileStream(pfaPath, IO.FileMode.Create)
        Try

        ReDim inputBytes(pfbStream.Length - 1)

        pfbStream.Position = 0
        pfbStream.Read(inputBytes, 0, inputBytes.Length)

        ' decryptData must be True, because PFAfile_GetDecryptedInfo finds widths only in decoded
        ' charstring text.
        PFBfile_ConvertToPFAfile(pfbStream, pfaStream, True)
        pfbStream.Close()
        pfbStream.Dispose()

        fontName = ""
        ReDim pfmCharWidths(0)
        ReDim pfmCharNames(0)

        Call PFAfile_GetDecryptedInfo(pfaStream, fontName, _
            pfaBBox1, pfaBBox2, pfaBBox3, pfaBBox4, pfmCharNames, pfmCharWidths, pfaCharCount)

        charCount_encoded = 0
        pfaFirstCharIdx = -1
        pfaLastCharIdx = -1

        ' For example, names at codes 32 to 126 only give first 32 and last 126.
        For i = 0 To pfaCharCount - 1
            If pfmCharNames(i) <> "" Then
                If pfaFirstCharIdx = -1 Then pfaFirstCharIdx = i
                pfaLastCharIdx = i
                charCount_encoded = charCount_encoded + 1
            End If
        Next i

        Finally
            pfaStream.Close()
            pfaStream.Dispose()
            IO.File.Delete(pfaPath)
        End Try

        If pfaFirstCharIdx <> -1 Then
            ' The top of the bounding box serves as the ascent and the bottom as the descent.
            Call PFM_BuildStream(pfmStream, pfaBBox4, pfaBBox2, _
                pfmCharWidths, pfmCharNames, pfaFirstCharIdx, pfaLastCharIdx, fontName)
        End If

        pfmStream.Close()
        pfmStream.Dispose()

        PFBfile_BuildPFMfile = (pfaFirstCharIdx <> -1)
    End Function
    '------------------------------------------------------------------------------
    ' Print: Read InputFile and write OutputFile containing "PFA" data.
    '------------------------------------------------------------------------------
    Public Function PFBfile_ConvertToPFAfile(ByVal inpStream As IO.Stream, _
        ByVal outStream As IO.Stream, ByVal decryptData As Boolean) As Boolean
        ' Reads a PFB stream: a 6-byte header, the ASCII segment, a second 6-byte header and the
        ' binary segment. Writes the ASCII part unchanged, then the binary part either as hex or
        ' decrypted, and returns True.
        Dim i, j, curPos, inpLength, binLen As Integer
        Dim strTmp As String
        Dim blockB(5) As Byte
        Dim bI1, [cInt] As Integer
        Dim binFirstB, binBlockB(), bytePfa(), newByte, dammyHigh, dammyMid As Byte
        Dim fLngA, fLngB As Int32
        Dim rv As Boolean
        Dim constCharStringsSeparator As String = "/" '  used for PFA Font files.
        Dim strDummy As String
        Dim constFILEACCESS_Writing As Integer = 1
        Dim constFILEACCESS_Reading As Integer = 2

        'PURPOSE: Copy data from *.pfb.
        ' ******** READ A PFB FILE AND WRITE OUT A PFA (ASCII ENCODED FILE), PFA file will be
        '          roughly twice the size of its *.pfb file counterpart.

        'Process input .PFB font file.
        inpStream.Position = 0
        inpStream.Read(blockB, 0, 6)
        ' Bytes 2-5 of the segment header hold its length, low byte first. Bytes 0 and 1 are not
        ' checked.
        i = PFA_4BytesToLONG(blockB(5), blockB(4), blockB(3), blockB(2), 0, False)
        ' Clamps the length to the bytes actually present after the header.
        If i > inpStream.Length - 6 Then i = CType(Math.Max(inpStream.Length - 6, 0), Integer)
        ReDim binBlockB(i)

        inpStream.Position = 6
        inpStream.Read(binBlockB, 0, i)

        'Loop to the first block to get the font's header for the header file.
        Dim pfb_header_line() As String
        Dim header_StrB As String = ""
        header_StrB = ArrayB_GetString(binBlockB, 0, i)
        [cInt] = InStr(1, header_StrB, Chr(&HA)) '  Find Line Feed byte in PFB text.
        fLngA = InStr(1, header_StrB, Chr(&HD)) '  Find Carrige Return byte in PFB text.
        ReDim pfb_header_line(0)
        If (fLngA > [cInt]) And ([cInt] = 0) Then
            pfb_header_line = Split(CType(header_StrB, String), Chr(&HD)) 'Chr(13) is carriage return.
        Else
            pfb_header_line = Split(CType(header_StrB, String), Chr(&HA)) 'Chr(10) is line feed
        End If

        'at this point position on the pfb stream after first header block should be valid.
        'Process PFB 'Binary' Data
        ReDim blockB(5)
        ' The second header follows the first segment, and its data starts 12 + i bytes into the
        ' stream.
        inpStream.Position = 6 + i
        inpStream.Read(blockB, 0, 6)
        binLen = PFA_4BytesToLONG(blockB(5), blockB(4), blockB(3), blockB(2), 0, False)
        ' Clamps to the bytes left after both headers and the first segment.
        If binLen > inpStream.Length - 12 - i Then binLen = CType(Math.Max(inpStream.Length - 12 - i, 0), Integer)

        'Seek to the second block to retrive the encrypted charset
        'This reads in past the other types of fonts to grab the encrypted data that must be decrypted.
        ReDim bytePfa(binLen)
        inpStream.Position = 6 + i + 6
        inpStream.Read(bytePfa, 0, binLen)

        'WRITE ALL THE TYPE 1 CONSTANT/METRIC DATA TO THE FILE BEFORE THE ENCRYPTED DATA BLOCK.
        outStream.Position = 0
        outStream.Write(binBlockB, 0, i)

        bI1 = 0
        strTmp = ""
        If Not decryptData Then
            strTmp = ""
            ' Writes two uppercase hex digits per byte with no line breaks. For example, byte 10
            ' becomes "0A", so the output is twice the input length.
            For bI1 = 0 To binLen - 1
                strTmp = Hex(bytePfa(bI1))
                If Len(strTmp) = 1 Then strTmp = "0" & strTmp
                outStream.WriteByte(Asc(Mid(strTmp, 1, 1)))
                outStream.WriteByte(Asc(Mid(strTmp, 2, 1)))
            Next bI1

        Else
            Dim c1, c2 As Int64
            ' &HD971 = 55665 is the starting key for the binary segment.
            Dim cypherValr As UInt16 = &HD971
            Dim accumStrB, outStrC As String
            Dim accStrDecB() As Byte
            Dim blnCharStringsBlock, blnSubrsBlock As Boolean
            Dim byte0, byte1, byte2 As UInt16
            Dim charLen, bI10, fpos, flen, charBytesIdxs As Integer
            Dim charDataB(), cypherValDecoder As UInt16
            c1 = 52845
            c2 = 22719

            accumStrB = ""
            blnCharStringsBlock = False
            blnSubrsBlock = False

            ReDim accStrDecB(0)
            outStrC = ""

            For bI1 = 0 To binLen - 1

                'Decode the byte.   It is encrypted.
                byte0 = PFA_DecryptByte(bytePfa(bI1), cypherValr)

                'Build a Read-Ahead string.
                'accumulate a read ahead string until I recognize ciphertext for "RD" or "-|"
                'to determine the number of bytes to be decoded by the charstring decoder.
                accumStrB = accumStrB & Chr(byte0)
                ' Keeps only the last 12 plain characters. "/CharStrings" is exactly 12 long, so
                ' the test below compares the whole window.
                If Len(accumStrB) > 12 Then accumStrB = Right(accumStrB, 12)

                'PREVENT INTERFERENCE:
                If blnCharStringsBlock Or blnSubrsBlock Then
                    If Right(accumStrB, 4) = " RD " Or Right(accumStrB, 4) = " -| " Then
                        'Set up the Appropriate Buffer Space for a charstring length to be decoded.
                        [cInt] = InStrRev(accumStrB, " ", 8)
                        ' The length is the number ending at position 8, just before " RD ". For
                        ' the window "/Agr 236 RD " the last space at or before position 8 is at
                        ' 5, and Val(" 236") gives 236.
                        j = CType(Val(Mid(accumStrB, [cInt], 8 - [cInt] + 1)), Integer)
                        If j < 0 Then j = 0
                        ' Clamps so the charstring cannot run past the end of the segment.
                        If j > binLen - bI1 - 1 Then j = binLen - bI1 - 1

                        ' Setting -1 here, with the increment at the end of this pass, makes the
                        ' next byte index 0. The space after RD is written as plain text.
                        charBytesIdxs = -1
                        ' 4330 is the starting key for every charstring. It runs on bytes already
                        ' decrypted with the segment key and restarts for each charstring.
                        cypherValDecoder = 4330
                        ' j = 0 gives an empty array, and the range test below then never passes,
                        ' so that charstring is skipped.
                        ReDim accStrDecB(j - 1)

                    End If
                    'If it has found bytes to decrypt and it has a buffer size reserved for those bytes.
                    If charBytesIdxs >= 0 And charBytesIdxs < j Then
                        ' Nothing is written per byte inside a charstring. The bytes are collected
                        ' and replaced by their decoded text once all j have arrived.
                        byte1 = PFA_DecryptByte(byte0, cypherValDecoder)
                        byte0 = byte1
                        accStrDecB(charBytesIdxs) = CByte(byte0)
                        'when all of the "j" bytes have been found, the routine has everything it needs to decode the charstring commands.
                        If charBytesIdxs = j - 1 Then
                            outStrC = PFA_DecodeCharStringBytes(accStrDecB, j)
                            'HAVING DECODED THE STRING DATA, NEEDS TO BE CONVERTED PRIOR TO THE FILE BEING WRITTEN AS HERE NOW.
                            ReDim accStrDecB(Len(outStrC) - 1)
                            For bI10 = 0 To accStrDecB.Length - 1
                                accStrDecB(bI10) = Asc(Mid(outStrC, bI10 + 1, 1))
                            Next bI10
                            '            WRITE DECODED BYTES OUT TO FILE HERE.
                            outStream.Write(accStrDecB, 0, accStrDecB.Length)
                        End If

                    Else
                        'This line writes the first set of encoded data for reference for decrypted data
                        'when tracking problems out to file as needed.
                        outStream.WriteByte(CByte(byte0))
                    End If
                    ' This runs on every in-block pass. Outside a charstring it just keeps
                    ' counting past j.
                    charBytesIdxs = CType(charBytesIdxs + 1, Integer)
                End If

                '=======================================================
                'ROUTINE FINDS ME A CHARACTERSTRING AND THEN PERMITS ME RIGHT AFTER THAT, "RD",  OR "-|" TO READ
                '   IN CHARSTRINGS FOR DECODING.
                '=======================================================

                'decoding has not started, check to see if you are in a section I want to do some work with.
                If Not blnCharStringsBlock And Not blnSubrsBlock Then
                    ' The flags are only ever set, never cleared, so everything after the first
                    ' /CharStrings or /Subrs goes through the block path. This test comes after
                    ' the block path, so the byte that completes the keyword is written once,
                    ' here.
                    If UCase(accumStrB) = "/CHARSTRINGS" Then
                        blnCharStringsBlock = True
                    End If
                    If Right(UCase(accumStrB), 6) = "/SUBRS" Then
                        blnSubrsBlock = True
                    End If
                    outStream.WriteByte(CByte(byte0))
                End If

            Next bI1

        End If

        rv = True
        Return rv
    End Function

End Module
