' Tests of clsAFP: a small document built with the class's own builders, written to a file and
' read back with its readers; the EBCDIC converters; padded text fields, OBP, IPS and IPO values,
' CIELAB and text colours, and metric page resolutions.
Public Class ClsAFPTests

    ''' <summary>
    ''' Each character becomes one byte through Asc. The builders return one character per byte, so
    ''' the file holds the field bytes exactly as they were built.
    ''' </summary>
    Private Shared Function ToBytes(ByVal s As String) As Byte()
        Return s.Select(Function(c) CByte(Asc(c))).ToArray()
    End Function

    ' The whole field that starts at the 1-based file offset pos.
    Private Shared Function FieldAt(ByVal fileName As String, ByVal pos As Long, ByVal fieldLen As Integer) As Byte()
        ' The whole file is read on every call. pos is 1-based, so pos 1 copies from index 0.
        ' fieldLen must not run past the end of the file, or Array.Copy throws.
        Dim all As Byte() = File.ReadAllBytes(fileName)
        Dim buf(fieldLen - 1) As Byte
        Array.Copy(all, CInt(pos - 1), buf, 0, fieldLen)
        Return buf
    End Function

    ''' <summary>
    ''' Builds one page with a page descriptor, one text field and a NOP comment, then one image
    ''' object on the same page. bimAt returns the 1-based file offset where the BIM field starts,
    ''' which AFPread_GetObjectInfo_BIM needs later.
    ''' </summary>
    Private Shared Function BuildDocument(ByVal afp As clsAFP, ByRef bimAt As Integer) As String
        Dim doc As String = afp.AFP_BuildBDTstring("TESTDOC") &
            afp.AFP_BuildBPGstring("PAGE0001", "", -1, -1) &
            afp.AFP_BuildBAGstring("") &
            afp.AFP_BuildPGDstring(2550, 3300, 300, 300) &
            afp.AFP_BuildEAGstring("") &
            afp.AFP_BuildBPTstring("") &
            afp.AFP_BuildPTXstring_Text(1, "Hello AFP", 300, 300, 0, True, False, False) &
            afp.AFP_BuildEPTstring("") &
            afp.AFP_BuildNOPstring("a page comment", False)
        ' Offsets are 1-based, so the BIM field starts one past the current length. Taking the
        ' length before appending the image fields gives its exact start.
        bimAt = Len(doc) + 1
        ' 16 x 2 pixels, 1 bit each: 2 bytes per row
        Dim img() As Byte = {&HFF, &H0, &HF0, &HF}
        ' The image fields go in begin object, object environment group (area, position and image
        ' descriptors), image data, end object order. The OBP position 600, 900 is what the test
        ' later reads back as apX and apY, and the 4 bytes match 16 pixels wide at 1 bit each,
        ' times 2 rows.
        doc &= afp.AFP_BuildBIMstring("IMG1") &
            afp.AFP_BuildBOGstring("") &
            afp.AFP_BuildOBDstring(16, 2, 300, 300, 1) &
            afp.AFP_BuildOBPstring(600, 900, 0, 0, 0, 0, 1, False) &
            afp.AFP_BuildIDDstring(16, 2, 300, 300, 10, 8) &
            afp.AFP_BuildEOGstring("") &
            afp.AFP_BuildIPDstring_BMP(16, 2, 300, 300, 1, img, img.Length) &
            afp.AFP_BuildEIMstring("IMG1") &
            afp.AFP_BuildEPGstring("PAGE0001") &
            afp.AFP_BuildEDTstring("TESTDOC")
        Return doc
    End Function

    <Fact>
    Public Sub BuildWriteAndReadBack()
        Dim afp As New clsAFP
        Dim bimAt As Integer
        Dim fileName As String = Path.GetTempFileName()
        ' The temp file is deleted in the Finally, even when an assertion fails.
        File.WriteAllBytes(fileName, ToBytes(BuildDocument(afp, bimAt)))
        Try
            ' walk the fields
            Dim types As New List(Of Integer), offsets As New List(Of Long), lens As New List(Of Integer)
            ' The walk starts at offset 1. Each ReadField gives the type and the whole length of
            ' the field at pos, and pos then jumps by that length to the next field.
            Dim pos As Long = 1, fType As Integer, fLen As Integer
            Dim fileLen As Long = New FileInfo(fileName).Length
            Do While pos < fileLen
                Assert.True(afp.AFPfile_ReadField(fileName, pos, fType, fLen))
                types.Add(fType) : offsets.Add(pos) : lens.Add(fLen)
                pos += fLen
            Loop
            ' Ending exactly at fileLen + 1 shows that the field lengths add up to the file
            ' length, with no gap or overlap.
            Assert.Equal(fileLen + 1, pos)
            Assert.Equal(clsAFP.AFP_BDT, types.First())
            Assert.Equal(clsAFP.AFP_EDT, types.Last())
            Assert.Contains(clsAFP.AFP_PTX, types)
            Assert.Contains(clsAFP.AFP_IPD, types)

            ' page offsets
            Dim pgOffsets() As Long = Nothing, pgCount As Integer
            Assert.True(afp.AFPfile_GetPageOffsetArray(fileName, pgOffsets, pgCount))
            Assert.Equal(1, pgCount)
            ' The page offset array must point at the same byte where the walk found the BPG
            ' field.
            Assert.Equal(offsets(types.IndexOf(clsAFP.AFP_BPG)), pgOffsets(0))

            ' BPG name and PGD size
            Dim i As Integer = types.IndexOf(clsAFP.AFP_BPG)
            Dim bpgName As String = "", mmName As String = "", mmPage As Integer, pgpIdx As Integer
            ' The name comes back in EBCDIC, so it is converted before the comparison.
            afp.AFP_GetBPGinfo_Bytes(FieldAt(fileName, offsets(i), lens(i)), lens(i), bpgName, mmName, mmPage, pgpIdx)
            Assert.Equal("PAGE0001", afp.AFP_ebcdic2ascii_String(bpgName))
            i = types.IndexOf(clsAFP.AFP_PGD)
            Dim w, h, dx, dy As Integer
            afp.AFP_GetPGDinfo_Bytes(FieldAt(fileName, offsets(i), lens(i)), w, h, dx, dy)
            Assert.Equal({2550, 3300, 300, 300}, {w, h, dx, dy})

            ' text and NOP of the page
            Dim txt() As String = Nothing, txtCount As Integer
            ' The page text is returned in EBCDIC; a single PTX gives one entry.
            Assert.True(afp.AFPread_GetPageTextArray(fileName, pgOffsets(0), txt, txtCount))
            Assert.Equal(1, txtCount)
            Assert.Equal("Hello AFP", afp.AFP_ebcdic2ascii_String(txt(0)))
            Dim fh As Integer
            ' The NOP reader takes an already open handle as well as the file name. The handle is
            ' closed straight after, before the file is deleted.
            modFileAPI.FileNum_OpenBINARY_ReadOnly(fileName, fh)
            Dim nops As String = afp.AFPfile_GetAllNOPsOnAFPpage(fileName, pgOffsets(0), fileLen, fh)
            modFileAPI.FileNum_Close(fh)
            Assert.Contains("a page comment", nops)

            ' image object and its data
            Dim obdW, obdH, obdX, obdY, apX, apY, arX, arY, cpX, cpY, crX, crY, iW, iH, iX, iY, iColor, tiles, ext As Integer
            Dim mio As Byte, bimName As String = ""
            ' Reads the image object at the recorded BIM offset. Trim allows for blank padding on
            ' the returned name.
            Assert.True(afp.AFPread_GetObjectInfo_BIM(fileName, bimAt, obdW, obdH, obdX, obdY, apX, apY, arX, arY, cpX, cpY, crX, crY,
                                                      iW, iH, iX, iY, iColor, mio, tiles, ext, bimName))
            Assert.Equal("IMG1", Trim(bimName))
            Assert.Equal({16, 2, 300, 300}, {iW, iH, iX, iY})
            Assert.Equal({600, 900}, {apX, apY})
            i = types.IndexOf(clsAFP.AFP_IPD)
            Dim enc As Byte, b2t, rtl, ridic, inField As Boolean, pw, ph, px, py, bpp, band, dataLen As Integer
            Dim data() As Byte = Nothing
            ' Only the first dataLen bytes are compared, because the returned array may be longer
            ' than the data it holds.
            afp.AFP_GetIPDinfo_Bytes(FieldAt(fileName, offsets(i), lens(i)), lens(i), enc, b2t, rtl, ridic, pw, ph, px, py, bpp, band, data, dataLen, inField)
            Assert.Equal({16, 2, 300, 300, 1}, {pw, ph, px, py, bpp})
            Assert.Equal(CByte(3), enc)
            Assert.Equal(New Byte() {&HFF, &H0, &HF0, &HF}, data.Take(dataLen).ToArray())
        Finally
            File.Delete(fileName)
        End Try
    End Sub

    <Fact>
    Public Sub EbcdicRoundTrip()
        Dim afp As New clsAFP
        Dim s As String = "Hello, AFP 0123 xyz"
        Dim e As String = afp.AFP_ascii2ebcdic_String(s)
        ' In EBCDIC, H is x'C8'. Index 5 is the comma and index 6 the space after "Hello".
        Assert.Equal(&HC8, Asc(e(0)))            ' H
        Assert.Equal({&H6B, &H40}, {Asc(e(5)), Asc(e(6))})   ' comma, space
        Assert.Equal(s, afp.AFP_ebcdic2ascii_String(e))
        Assert.Equal("""", afp.AFP_ebcdic2ascii_String(Chr(&H7F)))   ' EBCDIC double quote
        ' An empty string converts to an empty string.
        Assert.Equal("", afp.AFP_ebcdic2ascii_String(""))
    End Sub

    <Fact>
    Public Sub PaddingOfOneTextFieldLeavesTheNextWhole()
        Dim afp As New clsAFP
        ' two PTX fields in a row: the first ends with 2 padding bytes (flag x'08'), the second has none
        Dim ptx1 As String = "+" & Chr(&HD3) & afp.PTOCA_BuildCmdString_Text(afp.AFP_ascii2ebcdic_String("Hello")) & Chr(0) & Chr(2)
        Dim ptx2 As String = "+" & Chr(&HD3) & afp.PTOCA_BuildCmdString_Text(afp.AFP_ascii2ebcdic_String("Zebra"))
        Dim padded As String = afp.AFP_CreateFieldPrefix(clsAFP.AFP_PTX, ptx1) & ptx1
        ' In the field prefix, byte 1 is x'5A', bytes 2 and 3 are the length, bytes 4 to 6 the
        ' type and byte 7 the flag. This line turns on the padding flag on the first field only.
        Mid(padded, 7, 1) = Chr(8)
        Dim doc As String = afp.AFP_BuildBDTstring("TESTDOC") & afp.AFP_BuildBPGstring("PAGE0001", "", -1, -1) &
            afp.AFP_BuildBAGstring("") & afp.AFP_BuildPGDstring(2550, 3300, 300, 300) & afp.AFP_BuildEAGstring("") &
            afp.AFP_BuildBPTstring("") & padded & afp.AFP_CreateFieldPrefix(clsAFP.AFP_PTX, ptx2) & ptx2 & afp.AFP_BuildEPTstring("") &
            afp.AFP_BuildEPGstring("PAGE0001") & afp.AFP_BuildEDTstring("TESTDOC")
        Dim fileName As String = Path.GetTempFileName()
        File.WriteAllBytes(fileName, ToBytes(doc))
        Try
            Dim pgOffsets() As Long = Nothing, pgCount As Integer, txt() As String = Nothing, txtCount As Integer
            Assert.True(afp.AFPfile_GetPageOffsetArray(fileName, pgOffsets, pgCount))
            Assert.True(afp.AFPread_GetPageTextArray(fileName, pgOffsets(0), txt, txtCount))
            ' Both texts must come back joined by one space. A reader that ignored the padding
            ' would leave stray bytes after "Hello" or throw off where the second field starts.
            Assert.Equal(afp.AFP_ascii2ebcdic_String("Hello") & " " & afp.AFP_ascii2ebcdic_String("Zebra"), txt(0))
        Finally
            File.Delete(fileName)
        End Try
    End Sub

    <Fact>
    Public Sub ObpAreaPositionId()
        Dim afp As New clsAFP
        ' A negative x position and an id of 3 are built here. Reading back checks that the sign
        ' survives and that the id lands in its own byte.
        Dim b() As Byte = ToBytes(afp.AFP_BuildOBPstring(-100, 200, 0, 5, 6, 0, 3, False))
        Dim ax, ay, arx, ary, cx, cy, crx, cry As Integer, id As Byte
        afp.AFP_GetOBPinfo_Bytes(b, ax, ay, arx, ary, cx, cy, crx, cry, id)
        Assert.Equal(CByte(3), id)
        Assert.Equal({-100, 200, 5, 6, 0, 90}, {ax, ay, cx, cy, arx, ary})
    End Sub

    <Fact>
    Public Sub IpsIpoOffsetsKeepTheirSign()
        Dim afp As New clsAFP
        Dim n As String = "", x, y, r As Integer
        ' 40000 is above 32767 and -70000 is below -32768. Values held in 16 signed bits would
        ' come back wrong, so these show the offsets are read wider and keep their sign.
        afp.AFP_GetIPSinfo_Bytes(ToBytes(afp.AFP_BuildIPSstring("S1", -300, 40000)), n, x, y)
        Assert.Equal({-300, 40000}, {x, y})
        Dim ipo() As Byte = ToBytes(afp.AFP_BuildIPOstring("O1", 50000, -70000, 90))
        afp.AFP_GetIPOinfo_Bytes(ipo, ipo.Length, n, x, y, r)
        Assert.Equal({50000, -70000, 90}, {x, y, r})
    End Sub

    <Fact>
    Public Sub CielabToRgb()
        Dim afp As New clsAFP
        Dim r, g, b As Integer
        ' L = 100 with a and b at 0 must give pure white, and L = 0 pure black. 53, 80, 67 is
        ' close to sRGB red, so only loose bounds are checked.
        afp.AFP_ColorCIELAB2ColorRGB(100, 0, 0, 0, r, g, b)
        Assert.Equal({255, 255, 255}, {r, g, b})
        afp.AFP_ColorCIELAB2ColorRGB(0, 0, 0, 0, r, g, b)
        Assert.Equal({0, 0, 0}, {r, g, b})
        afp.AFP_ColorCIELAB2ColorRGB(53, 80, 67, 0, r, g, b)   ' sRGB red
        Assert.True(r > 245 AndAlso g < 25 AndAlso b < 25, r & "," & g & "," & b)
    End Sub

    <Fact>
    Public Sub MetricResolutionMatchesInchTwin()
        Dim afp As New clsAFP
        ' the same page in units per 10 inches (3000) and per 10 centimetres (1181)
        Dim inch As String = Chr(0) & Chr(0) & Chr(&HB) & Chr(&HB8) & Chr(&HB) & Chr(&HB8) & Chr(0) & Chr(9) & Chr(&HF6) & Chr(0) & Chr(&HC) & Chr(&HE4) & New String(Chr(0), 3)
        ' Unit bases 1 (10 cm) and 1181 units (x'049D') per 10 cm. 1181 × 2.54 / 10 ≈ 299.97,
        ' which must round to the same 300 per inch, with the same width and height bytes.
        Dim metric As String = Chr(1) & Chr(1) & Chr(4) & Chr(&H9D) & Chr(4) & Chr(&H9D) & Mid(inch, 7)
        Dim w, h, dx, dy, mw, mh, mdx, mdy As Integer
        afp.AFP_GetPGDinfo_Bytes(ToBytes(afp.AFP_CreateFieldPrefix(clsAFP.AFP_PGD, inch) & inch), w, h, dx, dy)
        afp.AFP_GetPGDinfo_Bytes(ToBytes(afp.AFP_CreateFieldPrefix(clsAFP.AFP_PGD, metric) & metric), mw, mh, mdx, mdy)
        Assert.Equal({2550, 3300, 300, 300}, {w, h, dx, dy})
        Assert.Equal({w, h, dx, dy}, {mw, mh, mdx, mdy})
    End Sub

    <Fact>
    Public Sub TextColourReadsBack()
        Dim afp As New clsAFP
        Dim b() As Byte = ToBytes(afp.AFP_BuildPTXstring_Text_RGB(1, "x", 0, 0, 0, False, False, False, -1, 10, 20, 30))
        ' Finds the first byte pair x'10' x'81' and passes its 0-based index to the reader. This
        ' relies on the pair not showing up earlier in the field.
        Dim secPos As Integer = Enumerable.Range(0, b.Length - 1).First(Function(k) b(k) = &H10 AndAlso b(k + 1) = &H81)
        Dim r, g, bl As Integer
        afp.PTOCA_GetSECinfo_Bytes(b, secPos, r, g, bl)
        Assert.Equal({10, 20, 30}, {r, g, bl})
    End Sub

    <Fact>
    Public Sub IelBeginReadsOffsetAndByteExtent()
        Dim afp As New clsAFP
        ' field prefix, then an object offset triplet (x'2D', 300) and an object byte extent triplet (x'57', 5000)
        Dim f() As Byte = {&H5A, 0, 20, &HD3, &HA8, &H7B, 0, 0, 0, 6, &H2D, 0, 0, 1, &H2C, 6, &H57, 0, 0, &H13, &H88}
        Dim n1 As String = "", n2 As String = "", n3 As String = "", mm As String = "", off As Long, count, mmPage As Integer
        afp.AFP_GetIELinfo_Bytes(f, f.Length, n1, n2, n3, off, count, mm, mmPage)
        Assert.Equal(300L, off)
        Assert.Equal(5000, count)
    End Sub

    <Fact>
    Public Sub GocaColourCodesSevenAndEightAgreeWithTheirComponents()
        Dim afp As New clsAFP
        Dim r, g, b, er, eg, eb As Integer
        ' For each code, the returned OLE colour must equal RGB of the components that came back,
        ' and must match the extended colour code lookup.
        For Each code As Integer In {7, 8}
            Dim ole As Integer = afp.GOCA_ColorCode2ColorRGB(code, r, g, b)
            Assert.Equal(RGB(r, g, b), ole)
            Assert.Equal(afp.GOCA_ExtendedColorCode2ColorRGB(code, er, eg, eb), ole)
        Next
    End Sub

    <Fact>
    Public Sub FncRepeatLengthsReadFromTheirOwnBytes()
        Dim afp As New clsAFP
        ' FNC: alignment code 3 and pattern count at data bytes 16 to 19, FNP and FNM group lengths at 20 and 21
        Dim f(44) As Byte
        f(0) = &H5A : f(3) = &HD3 : f(4) = &HA7 : f(5) = &H89
        f(9 + 14) = 28 : f(9 + 15) = 28 : f(9 + 16) = 3 : f(9 + 19) = 64 : f(9 + 20) = 22 : f(9 + 21) = 8
        Dim w, h, dx, dy, align, fno, fni, fnp, fnm, fnn, patSize As Integer, tech As Byte
        afp.AFP_GetFNCinfo_Bytes(f, f.Length, w, h, dx, dy, align, fno, fni, fnp, fnm, fnn, patSize, tech)
        Assert.Equal({28, 28, 22, 8}, {fno, fni, fnp, fnm})
    End Sub

    <Fact>
    Public Sub BarcodeExtentsReadTheObjectName()
        Dim afp As New clsAFP
        Dim fileName As String = Path.GetTempFileName()
        ' Two bare fields, a BBC and an EBC, both named BARCODE1, make a minimal barcode object.
        File.WriteAllBytes(fileName, ToBytes(afp.AFP_CreateBasicField(clsAFP.AFP_BBC, "BARCODE1") & afp.AFP_CreateBasicField(clsAFP.AFP_EBC, "BARCODE1")))
        Try
            Dim n As String = "", zero As Integer
            ' Every numeric output shares the one variable zero, because only the name read from
            ' offset 1 is checked.
            Assert.True(afp.AFPread_GetObjectExtents_BBC(fileName, 1, zero, zero, zero, zero, zero, zero, zero, n, zero, zero, zero, zero, zero))
            Assert.Equal("BARCODE1", n)
        Finally
            File.Delete(fileName)
        End Try
    End Sub

End Class
