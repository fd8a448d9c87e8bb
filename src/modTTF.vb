Imports System.IO

''' <summary>
''' Reads the facts of a TrueType font file (its name, OS/2, head, post, hhea, hmtx and cmap
''' tables) that a PDF font descriptor and its width array need.
''' </summary>
Module modTTF

    'Unicode of WinAnsi codes 128 to 159
    Private ReadOnly TTF_WinAnsi80() As Integer = { _
        &H20AC, 0, &H201A, &H192, &H201E, &H2026, &H2020, &H2021, &H2C6, &H2030, &H160, &H2039, &H152, 0, &H17D, 0, _
        0, &H2018, &H2019, &H201C, &H201D, &H2022, &H2013, &H2014, &H2DC, &H2122, &H161, &H203A, &H153, 0, &H17E, &H178}

    ''' <summary>
    ''' Reads ttfFileName (a .ttf, or the first font of a .ttc). Lengths come in 1/1000 of the em:
    ''' cap height, font box, missing width (glyph 0), StemV (estimated from the weight class) and
    ''' retCharInc, the average character increment. The flags are 1 or 0: decorative (PANOSE
    ''' script, decorative or pictorial), serif (IBM family class 1-7, else PANOSE serif style),
    ''' monospace (post isFixedPitch), italic and bold (OS/2 fsSelection or head macStyle).
    ''' retVersionMajor/Minor are the font revision (head), e.g. 2 and 10 for 2.10.
    ''' retCharWidths(0 To 255) holds the advance of each WinAnsi code, retFirstChar and
    ''' retLastChar the range the font covers. False where the file is no TrueType font.
    ''' </summary>
    Public Function TTFread_GetInfoForPDF(ByVal ttfFileName As String, ByRef retPSname As String, ByRef retIsDecorative As Integer, ByRef retIsSerif As Integer, ByRef retIsMonospace As Integer, ByRef retIsItalic As Integer, ByRef retIsBold As Integer, ByRef retCapHeight As Integer, ByRef retBBoxXmin As Integer, ByRef retBBoxYmin As Integer, ByRef retBBoxXmax As Integer, ByRef retBBoxYmax As Integer, ByRef retMissingWidth As Integer, ByRef retStemV As Integer, ByRef retCharInc As Integer, ByRef retFullName As String, ByRef retVersionMajor As Integer, ByRef retVersionMinor As Integer, ByRef retFirstChar As Integer, ByRef retLastChar As Integer, ByRef retCharWidths() As Integer) As Boolean
        Dim ttf() As Byte
        Dim fontStart As Integer = 0
        Dim tableCount As Integer
        Dim i As Integer
        Dim posHead As Integer = -1, posHhea As Integer = -1, posHmtx As Integer = -1
        Dim posOS2 As Integer = -1, posPost As Integer = -1, posName As Integer = -1, posCmap As Integer = -1
        Dim unitsPerEm As Integer
        Dim numHMetrics As Integer
        Dim macStyle As Integer
        Dim fsSelection As Integer = 0
        Dim weightClass As Integer = 400
        Dim familyClass As Integer = 0
        Dim panoseFamily As Integer = 0
        Dim panoseSerif As Integer = 0
        Dim charCode As Integer
        Dim fontRevision As Long

        If Not File.Exists(ttfFileName) Then Return False
        ttf = File.ReadAllBytes(ttfFileName)
        If ttf.Length < 12 Then Return False
        'a collection (.ttc) names its fonts' offset tables after its own 12-byte header
        If TTF_U32(ttf, 0) = &H74746366 Then fontStart = CInt(TTF_U32(ttf, 12))
        If Not (TTF_U32(ttf, fontStart) = &H10000 Or TTF_U32(ttf, fontStart) = &H74727565) Then Return False

        tableCount = TTF_U16(ttf, fontStart + 4)
        For i = 0 To tableCount - 1
            Select Case System.Text.Encoding.ASCII.GetString(ttf, fontStart + 12 + i * 16, 4)
                Case "head" : posHead = CInt(TTF_U32(ttf, fontStart + 12 + i * 16 + 8))
                Case "hhea" : posHhea = CInt(TTF_U32(ttf, fontStart + 12 + i * 16 + 8))
                Case "hmtx" : posHmtx = CInt(TTF_U32(ttf, fontStart + 12 + i * 16 + 8))
                Case "OS/2" : posOS2 = CInt(TTF_U32(ttf, fontStart + 12 + i * 16 + 8))
                Case "post" : posPost = CInt(TTF_U32(ttf, fontStart + 12 + i * 16 + 8))
                Case "name" : posName = CInt(TTF_U32(ttf, fontStart + 12 + i * 16 + 8))
                Case "cmap" : posCmap = CInt(TTF_U32(ttf, fontStart + 12 + i * 16 + 8))
            End Select
        Next
        If posHead < 0 Or posHhea < 0 Or posHmtx < 0 Or posCmap < 0 Then Return False

        'head: revision, units per em, font box, style
        fontRevision = TTF_U32(ttf, posHead + 4)
        retVersionMajor = CInt(fontRevision >> 16)
        retVersionMinor = CInt((fontRevision And &HFFFF) * 100 / 65536)
        unitsPerEm = TTF_U16(ttf, posHead + 18)
        If unitsPerEm = 0 Then Return False
        retBBoxXmin = TTF_ToPDF(TTF_S16(ttf, posHead + 36), unitsPerEm)
        retBBoxYmin = TTF_ToPDF(TTF_S16(ttf, posHead + 38), unitsPerEm)
        retBBoxXmax = TTF_ToPDF(TTF_S16(ttf, posHead + 40), unitsPerEm)
        retBBoxYmax = TTF_ToPDF(TTF_S16(ttf, posHead + 42), unitsPerEm)
        macStyle = TTF_U16(ttf, posHead + 44)

        'hhea: number of advance widths in hmtx; cap height falls back to the ascender
        numHMetrics = TTF_U16(ttf, posHhea + 34)
        retCapHeight = TTF_ToPDF(TTF_S16(ttf, posHhea + 4), unitsPerEm)
        retCharInc = TTF_ToPDF(TTF_U16(ttf, posHhea + 10), unitsPerEm)

        retFirstChar = 32
        retLastChar = 255
        If posOS2 >= 0 Then
            retCharInc = TTF_ToPDF(TTF_S16(ttf, posOS2 + 2), unitsPerEm)
            weightClass = TTF_U16(ttf, posOS2 + 4)
            familyClass = TTF_U16(ttf, posOS2 + 30) >> 8
            panoseFamily = ttf(posOS2 + 32)
            panoseSerif = ttf(posOS2 + 33)
            fsSelection = TTF_U16(ttf, posOS2 + 62)
            retFirstChar = TTF_U16(ttf, posOS2 + 64) And &HFF
            If TTF_U16(ttf, posOS2 + 66) < 256 Then retLastChar = TTF_U16(ttf, posOS2 + 66)
            If TTF_U16(ttf, posOS2) >= 2 AndAlso TTF_S16(ttf, posOS2 + 88) > 0 Then retCapHeight = TTF_ToPDF(TTF_S16(ttf, posOS2 + 88), unitsPerEm)
        End If

        retIsDecorative = IIf(panoseFamily >= 3 And panoseFamily <= 5, 1, 0)
        If familyClass >= 1 And familyClass <= 7 Then
            retIsSerif = 1
        ElseIf familyClass = 0 And panoseSerif >= 2 And panoseSerif <= 10 Then
            retIsSerif = 1
        Else
            retIsSerif = 0
        End If
        retIsMonospace = 0
        If posPost >= 0 AndAlso TTF_U32(ttf, posPost + 12) <> 0 Then retIsMonospace = 1
        retIsItalic = IIf((fsSelection And 1) = 1 Or (macStyle And 2) = 2, 1, 0)
        retIsBold = IIf((fsSelection And 32) = 32 Or (macStyle And 1) = 1, 1, 0)
        retStemV = 50 + CInt((weightClass / 65) ^ 2)

        retPSname = ""
        retFullName = ""
        If posName >= 0 Then
            retPSname = TTF_GetName(ttf, posName, 6)
            retFullName = TTF_GetName(ttf, posName, 4)
        End If

        'widths by WinAnsi code through the Unicode cmap (or the symbol cmap at F000 + code)
        retMissingWidth = TTF_ToPDF(TTF_GetAdvance(ttf, posHmtx, numHMetrics, 0), unitsPerEm)
        ReDim retCharWidths(255)
        For charCode = 0 To 255
            i = TTF_GetGlyph(ttf, posCmap, charCode)
            retCharWidths(charCode) = TTF_ToPDF(TTF_GetAdvance(ttf, posHmtx, numHMetrics, i), unitsPerEm)
        Next
        Return True
    End Function

    'glyph of a WinAnsi code: Windows Unicode cmap (3,1), else symbol (3,0) at F000 + code, else Mac (1,0)
    Private Function TTF_GetGlyph(ByRef ttf() As Byte, ByVal posCmap As Integer, ByVal charCode As Integer) As Integer
        Dim subCount As Integer = TTF_U16(ttf, posCmap + 2)
        Dim i As Integer
        Dim platformID As Integer, encodingID As Integer
        Dim posSub As Integer
        Dim glyphID As Integer
        Dim posMac As Integer = -1
        Dim posSymbol As Integer = -1
        Dim uniCode As Integer = charCode

        If charCode >= 128 And charCode <= 159 Then uniCode = TTF_WinAnsi80(charCode - 128)

        For i = 0 To subCount - 1
            platformID = TTF_U16(ttf, posCmap + 4 + i * 8)
            encodingID = TTF_U16(ttf, posCmap + 4 + i * 8 + 2)
            posSub = posCmap + CInt(TTF_U32(ttf, posCmap + 4 + i * 8 + 4))
            If platformID = 3 And encodingID = 1 Then
                glyphID = TTF_GetGlyphFromSubtable(ttf, posSub, uniCode)
                If glyphID > 0 Then Return glyphID
            End If
            If platformID = 3 And encodingID = 0 Then posSymbol = posSub
            If platformID = 1 And encodingID = 0 Then posMac = posSub
        Next
        If posSymbol >= 0 Then
            glyphID = TTF_GetGlyphFromSubtable(ttf, posSymbol, &HF000 + charCode)
            If glyphID = 0 Then glyphID = TTF_GetGlyphFromSubtable(ttf, posSymbol, charCode)
            If glyphID > 0 Then Return glyphID
        End If
        If posMac >= 0 And charCode < 128 Then Return TTF_GetGlyphFromSubtable(ttf, posMac, charCode)
        Return 0
    End Function

    'cmap subtables of format 0 (byte array), 4 (segments) and 6 (trimmed array)
    Private Function TTF_GetGlyphFromSubtable(ByRef ttf() As Byte, ByVal posSub As Integer, ByVal charCode As Integer) As Integer
        Dim segCount As Integer
        Dim seg As Integer
        Dim endCode As Integer, startCode As Integer, idDelta As Integer, idRangeOffset As Integer
        Dim posRange As Integer
        Dim glyphID As Integer

        Select Case TTF_U16(ttf, posSub)
            Case 0
                If charCode < 256 Then Return ttf(posSub + 6 + charCode)
            Case 4
                segCount = TTF_U16(ttf, posSub + 6) \ 2
                For seg = 0 To segCount - 1
                    endCode = TTF_U16(ttf, posSub + 14 + seg * 2)
                    If endCode >= charCode Then
                        startCode = TTF_U16(ttf, posSub + 16 + segCount * 2 + seg * 2)
                        If startCode > charCode Then Return 0
                        idDelta = TTF_U16(ttf, posSub + 16 + segCount * 4 + seg * 2)
                        posRange = posSub + 16 + segCount * 6 + seg * 2
                        idRangeOffset = TTF_U16(ttf, posRange)
                        If idRangeOffset = 0 Then Return (charCode + idDelta) And &HFFFF
                        glyphID = TTF_U16(ttf, posRange + idRangeOffset + (charCode - startCode) * 2)
                        If glyphID = 0 Then Return 0
                        Return (glyphID + idDelta) And &HFFFF
                    End If
                Next
            Case 6
                startCode = TTF_U16(ttf, posSub + 6)
                If charCode >= startCode And charCode < startCode + TTF_U16(ttf, posSub + 8) Then Return TTF_U16(ttf, posSub + 10 + (charCode - startCode) * 2)
        End Select
        Return 0
    End Function

    'advance width of a glyph (glyphs past numHMetrics share the last advance)
    Private Function TTF_GetAdvance(ByRef ttf() As Byte, ByVal posHmtx As Integer, ByVal numHMetrics As Integer, ByVal glyphID As Integer) As Integer
        If glyphID >= numHMetrics Then glyphID = numHMetrics - 1
        Return TTF_U16(ttf, posHmtx + glyphID * 4)
    End Function

    'name record nameID: Windows (Unicode, English preferred) or Macintosh Roman
    Private Function TTF_GetName(ByRef ttf() As Byte, ByVal posName As Integer, ByVal nameID As Integer) As String
        Dim recCount As Integer = TTF_U16(ttf, posName + 2)
        Dim posStrings As Integer = posName + TTF_U16(ttf, posName + 4)
        Dim posRec As Integer
        Dim i As Integer
        Dim retName As String = ""

        For i = 0 To recCount - 1
            posRec = posName + 6 + i * 12
            If TTF_U16(ttf, posRec + 6) = nameID Then
                If TTF_U16(ttf, posRec) = 3 Then
                    retName = System.Text.Encoding.BigEndianUnicode.GetString(ttf, posStrings + TTF_U16(ttf, posRec + 10), TTF_U16(ttf, posRec + 8))
                    If TTF_U16(ttf, posRec + 4) = &H409 Then Exit For
                ElseIf TTF_U16(ttf, posRec) = 1 And retName = "" Then
                    retName = System.Text.Encoding.ASCII.GetString(ttf, posStrings + TTF_U16(ttf, posRec + 10), TTF_U16(ttf, posRec + 8))
                End If
            End If
        Next
        Return retName
    End Function

    'font units to 1/1000 of the em
    Private Function TTF_ToPDF(ByVal fontUnits As Integer, ByVal unitsPerEm As Integer) As Integer
        Return CInt(fontUnits * 1000.0 / unitsPerEm)
    End Function

    Private Function TTF_U16(ByRef ttf() As Byte, ByVal bytePos As Integer) As Integer
        Return CInt(ttf(bytePos)) * 256 + ttf(bytePos + 1)
    End Function

    Private Function TTF_S16(ByRef ttf() As Byte, ByVal bytePos As Integer) As Integer
        Dim retValue As Integer = TTF_U16(ttf, bytePos)
        If retValue >= 32768 Then retValue = retValue - 65536
        Return retValue
    End Function

    Private Function TTF_U32(ByRef ttf() As Byte, ByVal bytePos As Integer) As Long
        Return CLng(TTF_U16(ttf, bytePos)) * 65536 + TTF_U16(ttf, bytePos + 2)
    End Function

End Module
