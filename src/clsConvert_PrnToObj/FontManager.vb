' Builds font objects for converting print-stream data. It catalogues the TrueType files found in
' font folders, maps a face name to an installed Windows font, and loads raster fonts from AFP or
' PCL resources. It also loads vector fonts from Windows fonts, TTF files, PFM/PFB pairs or
' renamed PFB streams. FontManager owns the TrueType catalogue keyed by file path, and the
' PrnFont_Vector constructors read and extend that catalogue, matching fonts to files by full
' name. Raster fonts pair a code page with a character set whose characters hold packed 1-bit
' glyphs, which GetCharImage renders into bitmaps. Fonts that install or write temporary files
' record them so Dispose can uninstall and delete them.
Namespace clsConvert_PrnToObj
Public Class FontManager

    ''' <summary>
    ''' Catalogue of parsed TrueType files keyed by full file path. LoadFontsPaths fills it, the
    ''' PrnFont_Vector TTF constructor extends it, and it is searched by full name or by file name.
    ''' Dictionary.Add raises on a key already present, so the same path reached twice raises.
    ''' </summary>
    Private TrueTypeFontList As New Dictionary(Of String, TTFlistEntry)
    ''' <summary>
    ''' Summary of one TrueType file as GetTTFinfo derives it; Name_Full is the value the
    ''' vector-font code compares with face names.
    ''' </summary>
    Private Class TTFlistEntry
        Public isStandardFont As Boolean
        Public isBold As Boolean
        Public isItalic As Boolean
        Public Name_PS As String
        Public Name_Full As String
        Public Name_Unique As String
        Public FileName_Original As String
    End Class


    ''' <summary>
    ''' Face names IsWindowsFontStandard accepts, compared case-insensitively; each family appears
    ''' with its four bold and italic combinations.
    ''' </summary>
    Private Shared StandardWindowsFontNames() As String = {"Arial", "Arial Bold", "Arial Italic", "Arial Bold Italic",
                                                           "Courier", "Courier Bold", "Courier Italic", "Courier Bold Italic",
                                                           "Times New Roman", "Times New Roman Bold", "Times New Roman Italic", "Times New Roman Bold Italic",
                                                           "Helvetica", "Helvetica Bold", "Helvetica Italic", "Helvetica Bold Italic"}

    ''' <summary>
    ''' Dispose relies on Raster meaning the object is a PrnFont_Raster, because it casts on that
    ''' value without a type check.
    ''' </summary>
    Public Enum FontType
        Unknown = 0
        Raster = 1
        Vector = 2
    End Enum


    ''' <summary>
    ''' Upper-cases both sides and needs a whole-name match, so "arial bold" returns True while
    ''' "Arial Narrow" or a name with trailing spaces returns False.
    ''' </summary>
    Public Shared Function IsWindowsFontStandard(ByVal fntFacename As String) As Boolean

        fntFacename = UCase(fntFacename)
        Dim i As Integer
        For i = 0 To StandardWindowsFontNames.Length - 1
            If UCase(StandardWindowsFontNames(i)) = fntFacename Then Return True
        Next i
        Return False

    End Function


    Public Sub New() ' constructor, looks for fonts in the default location (c:\windows\fonts)

        ' Takes the parent folder of the system directory and appends \Fonts, so the path follows
        ' wherever Windows is installed on the machine.
        Dim windowsFontsPath As String = System.IO.Path.GetDirectoryName(System.Environment.SystemDirectory) & "\Fonts"

        LoadFontsPaths({windowsFontsPath})

    End Sub

    ''' <summary>
    ''' Catalogues the TrueType files in each given folder; LoadFontsPaths skips empty entries and
    ''' folders that do not exist.
    ''' </summary>
    Public Sub New(ByRef fontsPaths() As String)

        LoadFontsPaths(fontsPaths)

    End Sub

    ''' <summary>
    ''' Reads one TrueType file through modTTF and reduces its names and style data to a
    ''' TTFlistEntry. Name strings have embedded null characters removed and are trimmed before they
    ''' are stored or compared.
    ''' </summary>
    Private Function GetTTFinfo(ByVal ttfFileName As String) As TTFlistEntry

        Dim strPSname_1 As String = ""
        Dim strPSname_3 As String = ""
        Dim strNameCurrent_6 As String = ""
        Dim strNameUnique_4 As String = ""
        Dim strStyle_2 As String = ""

        Dim retFontWeight As Integer
        Dim retGlyphNamesRaw(0) As Integer

        Dim strTTFfileName As String = ttfFileName

        Dim retFontSubFamily As Integer
        Dim retM_intX_MinBounds As Integer
        Dim retM_intY_MinBounds As Integer
        Dim retM_intX_MaxBounds As Integer
        Dim retM_intY_MaxBounds As Integer
        Dim retItalicAngle As Integer
        Dim retM_sngX_MinBearing As Integer
        Dim retM_sngX_MaxBearing As Integer
        Dim retBearingMAXwidth As Integer
        Dim retMaxPointsInGlyph As Integer
        Dim retMaxPointsInBoth As Integer
        Dim retMaxContoursInGlyph As Integer
        Dim retMaxContoursInBoth As Integer
        Dim retM_intCapHeight As Integer
        Dim retM_intXheight As Integer
        Dim retM_intAvgChrWidth As Integer

        ' The reader fills all the ByRef outputs, but only the name strings, style name, weight
        ' and italic angle are used below.
        modTTF.TTFread_GetInfoForPDF(strTTFfileName, strPSname_1, retM_intAvgChrWidth, retM_intXheight, retM_intCapHeight,
                                     retM_intY_MaxBounds, retItalicAngle, retM_intX_MinBounds, retM_intY_MinBounds, retM_intX_MaxBounds,
                                     retM_sngX_MinBearing, retM_sngX_MaxBearing, retBearingMAXwidth, retMaxPointsInGlyph,
                                     retMaxPointsInBoth, strPSname_3, retFontWeight, retFontSubFamily, retMaxContoursInGlyph, retMaxContoursInBoth,
                                     retGlyphNamesRaw, strPSname_3, strStyle_2, strNameUnique_4, strNameCurrent_6)

        ' Note -  important when GetInfo_PDF gets new font name from sTT_GetFontName routine
        ' the digit 6 = encoded/win/uni/current name... this name seems to be the full font name (title)... sub-style name is in encod macintosh 4 name (original name)
        ' This name works when using PrintFont.PFBfile_ChangeFontName() ... it is the full font name...sub-style name (original name) does NOT work when set as the Font Name (title)

        ' ###################################################################################
        strPSname_1 = Trim$(Replace(strPSname_1, vbNullChar, ""))
        strNameCurrent_6 = Trim$(Replace(strNameCurrent_6, vbNullChar, ""))
        strNameUnique_4 = Trim$(Replace(strNameUnique_4, vbNullChar, ""))
        strPSname_3 = Trim$(Replace(strPSname_3, vbNullChar, ""))

        Dim retIsBold As Boolean = False
        Dim retIsItalic As Boolean = False
        Dim retIsStandardFont As Boolean

        ' A style name naming italic or oblique, in any case, forces the angle to 1, so the test
        ' below marks the face italic even when the file reports an upright angle.
        If InStr(1, strStyle_2, "italic", CompareMethod.Text) <> 0 Or InStr(1, strStyle_2, "oblique", CompareMethod.Text) <> 0 Then retItalicAngle = 1 ' HARD CODE SOME VALUES

        retIsItalic = False
        ' An Integer used as a condition is true for any nonzero value, so a reported angle of -12
        ' also makes the face italic.
        If retItalicAngle Then retIsItalic = True

        retIsBold = False
        ' Weights 600 and 700 count as bold, while 500 and 400 do not; a style name containing
        ' "bold" in any case sets bold regardless of weight.
        If InStr(1, strStyle_2, "bold", CompareMethod.Text) <> 0 Or retFontWeight > 500 Then retIsBold = True

        ' Tests the cleaned full name, so a file whose full name is "Arial Bold" is flagged
        ' standard.
        retIsStandardFont = IsWindowsFontStandard(strNameCurrent_6)

        Dim retTtflistEntry As New TTFlistEntry
        retTtflistEntry.FileName_Original = ttfFileName
        retTtflistEntry.isBold = retIsBold
        retTtflistEntry.isItalic = retIsItalic
        retTtflistEntry.isStandardFont = retIsStandardFont
        retTtflistEntry.Name_Full = strNameCurrent_6
        retTtflistEntry.Name_PS = strPSname_1
        retTtflistEntry.Name_Unique = strNameUnique_4

        Return retTtflistEntry

    End Function

    ''' <summary>
    ''' Walks each folder without recursing and catalogues every file whose extension upper-cases to
    ''' .TTF; all other extensions are ignored. Each file is parsed by GetTTFinfo and keyed by its
    ''' full path.
    ''' </summary>
    Private Sub LoadFontsPaths(ByRef fontsPaths() As String)

        Dim i As Integer
        Dim ext As String = ""
        For i = 0 To fontsPaths.Length - 1
            If fontsPaths(i) <> "" Then
                If System.IO.Directory.Exists(fontsPaths(i)) = True Then

                    Dim fntFiles() As String = System.IO.Directory.GetFiles(fontsPaths(i), "*.*")
                    Dim j As Integer
                    For j = 0 To fntFiles.Length - 1

                        ' Upper-casing the extension lets .ttf, .Ttf and .TTF all match.
                        ext = UCase(System.IO.Path.GetExtension(fntFiles(j)))
                        If ext = ".TTF" Then

                            Dim ttfEntry As TTFlistEntry = GetTTFinfo(fntFiles(j))
                            TrueTypeFontList.Add(fntFiles(j), ttfEntry)

                        End If
                    Next j

                End If
            End If
        Next i

    End Sub

    ''' <summary>
    ''' Resolves a face name to an installed Windows font at 72 points. Blank or "UNKNOWN" names
    ''' return False with retFont Nothing. Bold and italic come from parsing the coded font name,
    ''' and both stay off when that parse fails. True needs an installed family whose name matches
    ''' case-insensitively. Otherwise retFont is still set, to regular 72-point Courier, and False
    ''' is returned, so callers get a font either way.
    ''' </summary>
    Public Function GetWindowsFont(ByVal fntCodedFont As String, ByVal fntCodePage As String, ByVal fntCharSet As String,
                                   ByVal fntFaceName As String, ByRef retFont As Font) As Boolean

        ' Trimming and upper-casing here lets a name such as "  arial " match the installed family
        ' "Arial" in the loop below.
        Dim strFaceNameUC As String = UCase(Trim(fntFaceName))
        If strFaceNameUC = "" Then
            retFont = Nothing
            Return False
        End If
        If strFaceNameUC = "UNKNOWN" Then
            retFont = Nothing
            Return False
        End If

        Dim strFontName As String = ""

        ' The coded font name takes priority, and the character set name is used only when it is
        ' empty. With both empty, the parse receives an empty name and reports no style.
        If fntCodedFont <> "" Then
            strFontName = fntCodedFont
        ElseIf fntCharSet <> "" Then
            strFontName = fntCharSet
        End If
        Dim retFontBold As Boolean = False
        Dim retFontItalic As Boolean = False
        Dim bArrowkeyLoadOK As Boolean
        Dim inpResName As String = strFontName

        Dim strNameWithBlankSize As String = ""
        Dim retFontNameChars As String = ""
        Dim retFontSizeDbl As Double = 0
        Dim retFontStyleChar As String = ""

        bArrowkeyLoadOK = GetWindowsFont_GetInfo_FromResName(inpResName, retFontNameChars, retFontSizeDbl, retFontStyleChar,
                                                               retFontBold, retFontItalic, strNameWithBlankSize)
        ' FontStyle.Regular is zero, so starting from Nothing and OR-ing the flags gives Regular,
        ' Bold, Italic or Bold Italic.
        Dim retFontStyle As FontStyle = Nothing
        If retFontBold = True Then retFontStyle = retFontStyle Or FontStyle.Bold
        If retFontItalic = True Then retFontStyle = retFontStyle Or FontStyle.Italic

        ' Installed families are enumerated on every call. The first family whose upper-cased name
        ' equals the face name wins, and the font is created with that family's own spelling.
        Dim objInstalledFonts As New System.Drawing.Text.InstalledFontCollection
        Dim i As Integer
        For i = 0 To objInstalledFonts.Families.Length - 1
            If UCase(objInstalledFonts.Families(i).Name) = strFaceNameUC Then
                retFont = New Font(objInstalledFonts.Families(i).Name, 72, retFontStyle)
                Return True
            End If
        Next i

        ' The fallback font ignores the parsed bold and italic flags.
        retFont = New Font("Courier", 72)
        Return False

    End Function

    ''' <summary>
    ''' Decodes a seven- or eight-character name starting with X0 or C0 into name characters, a size
    ''' and a style letter. With seven characters, positions 3-4 are the name, 5-6 the size and 7
    ''' the style; with eight, positions 3-5, 6-7 and 8. For example, X0AB10N gives name AB, size
    ''' 10, regular, and blank-size name X0AB__N. X0ABC12Z gives name ABC, size 12, bold italic. Any
    ''' other shape returns False with size 0 and the upper-cased name in retNameWithBlankSize.
    ''' </summary>
    Private Function GetWindowsFont_GetInfo_FromResName(ByVal theResNameASC As String, ByRef retFontNameChars As String, ByRef retFontSizeDbl As Double,
                                                        ByRef retFontStyleChar As String, ByRef retFontBold As Boolean, ByRef retFontItalic As Boolean,
                                                        ByRef retNameWithBlankSize As String) As Boolean
        ' removes the resname and size from any X0 or C0 fonts

        retFontNameChars = ""
        retFontSizeDbl = 0
        retFontStyleChar = ""
        retFontBold = False
        retFontItalic = False
        retNameWithBlankSize = ""

        ' A name longer than eight characters that contains a colon keeps only the text after the
        ' last colon, so PATH:X0AB10N is reduced to X0AB10N before the checks below.
        If Len(theResNameASC) > 8 And InStrRev(theResNameASC, ":") <> 0 Then theResNameASC = Mid(theResNameASC, InStrRev(theResNameASC, ":") + 1) ' remove the file name if included

        theResNameASC = UCase(theResNameASC)
        If Left$(theResNameASC, 2) <> "X0" And Left$(theResNameASC, 2) <> "C0" Then
            ' must be a name, not X0 res name
            retNameWithBlankSize = theResNameASC
            retFontSizeDbl = 0
            Return False
        End If

        ' A name containing FNT in any case is treated as a plain name, even with an X0 or C0
        ' prefix.
        If InStr(1, theResNameASC, "FNT", CompareMethod.Text) <> 0 Then
            ' must be a name, not X0 res name
            retNameWithBlankSize = theResNameASC
            retFontSizeDbl = 0
            Return False
        End If


        ' Lengths other than seven or eight leave the style letter empty, which reaches Case Else
        ' below and returns False. Val reads leading digits only, so a size field of 1A gives 1.
        If Len(theResNameASC) = 7 Then
            retFontNameChars = Mid$(theResNameASC, 3, 2)
            retFontSizeDbl = Val(Mid$(theResNameASC, 5, 2))
            retFontStyleChar = Mid$(theResNameASC, 7, 1)
            retNameWithBlankSize = Left$(theResNameASC, 2) & retFontNameChars & "__" & retFontStyleChar
        ElseIf Len(theResNameASC) = 8 Then
            retFontNameChars = Mid$(theResNameASC, 3, 3)
            retFontSizeDbl = Val(Mid$(theResNameASC, 6, 2))
            retFontStyleChar = Mid$(theResNameASC, 8, 1)
            retNameWithBlankSize = Left$(theResNameASC, 2) & retFontNameChars & "__" & retFontStyleChar
        End If


        Select Case retFontStyleChar
            Case "N"
                retFontBold = False
                retFontItalic = False
            Case "B"
                retFontBold = True
                retFontItalic = False
            Case "I"
                retFontBold = False
                retFontItalic = True
            Case "Z"
                retFontBold = True
                retFontItalic = True
            Case "M"
                retFontBold = False
                retFontItalic = False
                retFontSizeDbl = retFontSizeDbl + 0.5
            Case "A"
                retFontBold = True
                retFontItalic = False
                retFontSizeDbl = retFontSizeDbl + 0.5
            Case "H"
                retFontBold = False
                retFontItalic = True
                retFontSizeDbl = retFontSizeDbl + 0.5
            Case "Y"
                retFontBold = True
                retFontItalic = True
                retFontSizeDbl = retFontSizeDbl + 0.5
            Case Else
                ' must be not X0 res name
                retNameWithBlankSize = theResNameASC
                retFontSizeDbl = 0
                Return False
        End Select

        ' A digit in either of the first two name characters rejects the name; X01210N parses to
        ' name 12 and returns False here.
        If IsNumeric(Mid$(retFontNameChars, 1, 1)) Or IsNumeric(Mid$(retFontNameChars, 2, 1)) Then
            retNameWithBlankSize = theResNameASC
            retFontSizeDbl = 0
            Return False
        End If

        Return True

    End Function

    ''' <summary>
    ''' WPF form of a printed image: the color image together with its 1-bit transparency mask.
    ''' </summary>
    Public Class PrnImage_WPF
        Public WPFimage As System.Windows.Media.Imaging.BitmapImage
        Public TransMaskWPFimage1bit As System.Windows.Media.Imaging.BitmapImage
    End Class

    Public Class PrnImage_GDIplus
        Public GDIplusImageRGB As System.Drawing.Bitmap
        Public TransMaskImage1bit As System.Drawing.Bitmap
        ''' <summary>
        ''' Converts the color image and the mask separately through modWPFimaging and returns both
        ''' in a new PrnImage_WPF.
        ''' </summary>
        Public Function ToWPF() As PrnImage_WPF
            Dim retWPFimage As New PrnImage_WPF
            retWPFimage.WPFimage = modWPFimaging.BitmapImage_FromBitmap(Me.GDIplusImageRGB)
            retWPFimage.TransMaskWPFimage1bit = modWPFimaging.BitmapImage_FromBitmap(Me.TransMaskImage1bit)
            Return retWPFimage
        End Function
    End Class


    Public Class PrnImage_GDI
        Public GDIimageRGBdc As IntPtr
        Public TransMaskImage1bitDC As IntPtr
        ''' <summary>
        ''' Same conversion as the GDI+ variant but reading from device-context handles; the handles
        ''' are not released here.
        ''' </summary>
        Public Function ToWPF() As PrnImage_WPF
            Dim retWPFimage As New PrnImage_WPF
            retWPFimage.WPFimage = modWPFimaging.BitmapImage_FromHDC(Me.GDIimageRGBdc)
            retWPFimage.TransMaskWPFimage1bit = modWPFimaging.BitmapImage_FromHDC(Me.TransMaskImage1bitDC)
            Return retWPFimage
        End Function
    End Class


    ''' <summary>
    ''' Holds the parts of a PDF image stream: dictionary text, filter, decode parameters and raw
    ''' bytes.
    ''' </summary>
    Public Class PrnImage_PDFbytes
        ' NOTE:  BE sure to use "WriteChr(vbLf)" after appending the ReadByteArray data into the PDF byte array
        Public streamDictionary As String ' "/W XX /H XX /CS /G /BPC X /IM true"
        Public streamFilter As String = ""
        Public streamDecodeParams As String = ""
        Public streamBytes(0) As Byte
        Public Sub New(ByVal objWPFimage As System.Windows.Media.Imaging.BitmapImage)

        End Sub
    End Class


    ''' <summary>
    ''' Base for raster and vector fonts. It records the source file, offset and face name, plus the
    ''' temporary files and private installs that Dispose must undo.
    ''' </summary>
    Public MustInherit Class PrnFont
        Implements IDisposable


        Public FileName As String = ""
        ''' <summary>
        ''' Stays -1 when there is no resource offset; the AFP and PCL raster constructors set it,
        ''' the vector constructors leave it.
        ''' </summary>
        Public FileOffset As Long = -1
        Public FaceName As String = ""
        Public FontType As FontType
        Public NumberOfCharacters As Integer = 0
        Public HighestCharVal As Integer = 0
        ''' <summary>
        ''' For PFM/PFB fonts, tempFile1 holds the PFM and tempFile2 the PFB; for a TTF installed on
        ''' demand, tempFile1 holds the TTF path.
        ''' </summary>
        Public tempFile1 As String = ""
        Public tempFile2 As String = ""
        ''' <summary>
        ''' NeedsUninstall is set only after a private install succeeds. NeedsDelete is set only
        ''' when the files were created as temporaries and then installed, so Dispose deletes only
        ''' files this object wrote.
        ''' </summary>
        Public NeedsUninstall As Boolean = False
        Public NeedsDelete As Boolean = False

        ''' <summary>
        ''' The body runs once per object. When disposing a raster font, it first disposes each
        ''' character. It then uninstalls a privately installed font before deleting its temporary
        ''' files, so the install is undone before its files are removed.
        ''' </summary>
        Protected Overridable Sub Dispose(ByVal disposing As Boolean)
            If Not Me.disposedValue Then
                If disposing Then
                    ' DISPOSE OTHER MANAGED OBJECTS HERE
                    If Me.FontType = FontType.Raster Then
                        ' The cast holds because only PrnFont_Raster sets FontType to Raster; an
                        ' object of another class carrying Raster would throw here.
                        With DirectCast(Me, PrnFont_Raster)
                            Dim i As Integer
                            ' Slots left Nothing, such as ones never filled after a ReDim, are
                            ' skipped.
                            For i = .CharSet.Chars.Length - 1 To 0 Step -1
                                If Not IsNothing(.CharSet.Chars(i)) Then .CharSet.Chars(i).Dispose()
                            Next i
                        End With
                    End If
                End If

                ' delete temp file or uninstall font
                If NeedsUninstall = True Then modPFB.PFM_UninstallFontFilePrivate(tempFile1, tempFile2)
                ' tempFile1 and tempFile2 are deleted independently, and an empty name is skipped.
                If NeedsDelete = True Then If tempFile1 <> "" Then modFileAPI.File_Delete(tempFile1)
                If NeedsDelete = True Then If tempFile2 <> "" Then modFileAPI.File_Delete(tempFile2)

                ' FREE SHARED UNMANAGED RESOURCES HERE. NESTED UNMANAGED RESOURCES ARE FREED WHEN THEIR PARENT OBJECTS ARE DESTROYED

            End If
            ' Set outside the check, so later calls do nothing.
            Me.disposedValue = True
        End Sub

#Region " IDISPOSABLE SUPPORT FOR THIS CLASS - DO NOT CHANGE THIS CODE "

        ' IF YOU NEED TO ADD YOUR OWN "DISPOSING" CODE, YOU MAY PUT THE CODE IN THE OVERLOADED DISPOSE(BYVAL DISPOSING AS BOOLEAN) ROUTINE ABOVE

        Private disposedValue As Boolean    ' To detect redundant calls

        ' This code added by Visual Basic to correctly implement the Disposable Pattern.
        Public Sub Dispose() Implements IDisposable.Dispose
            ' Do not change this code.  Add cleanup code to 'Dispose(ByVal disposing)'
            Dispose(True)
            ' Finalization is suppressed after a full dispose, so uninstall and file cleanup run
            ' only through this explicit call.
            GC.SuppressFinalize(Me)
        End Sub

#End Region


        Public Sub MeasureText(ByVal inpString As String, ByRef retW As Double, ByVal retH As Double)

        End Sub

    End Class

    ''' <summary>
    ''' Glyph set of a raster font: per-character metrics and bitmaps in Chars, plus font-wide DPI
    ''' and ascender and descender maxima for alignment. CharDict maps a character name to the same
    ''' object as its Chars entry, and only the AFP constructor fills it.
    ''' </summary>
    Public Class PrnCharSet_Raster
        Public fontDPIx As Integer = 0
        Public fontDPIy As Integer = 0
        ''' <summary>
        ''' Running maxima filled only by the PCL constructor; GetCharImage uses maxAscender to
        ''' place every glyph's baseline on the same row.
        ''' </summary>
        Public maxAscender As Integer = 0
        Public maxDescender As Integer = 0
        Public ULpos As Integer = 0
        Public ULwidth As Integer = 0
        ''' <summary>
        ''' Starts with one empty slot; each raster constructor that loads glyphs ReDims it to the
        ''' character count.
        ''' </summary>
        Public Chars(0) As PrnChar_Raster
        Public CharDict As New Dictionary(Of String, PrnChar_Raster)
        Public PtSize As Double
        Public Pitch As Integer
        Public IsBold As Boolean
        Public isItalic As Boolean
        Public MaxW As Integer
        Public MaxH As Integer
    End Class

    ''' <summary>
    ''' Maps code points to character names. CharNames and CharCodePoints are parallel arrays, and
    ''' charNameDict repeats the same pairs keyed by code point but is filled only for AFP code
    ''' pages.
    ''' </summary>
    Public Class PrnCodePage_Raster
        ''' <summary>
        ''' A value of -1 together with an empty fileName marks a code page not read from a file, as
        ''' New_CreatePCLcodePage produces.
        ''' </summary>
        Public fileOffset As Long = -1
        Public fileName As String = ""
        Public defaultCharName As String = ""
        Public defaultCharCodePoint As Integer = 0
        Public spaceCharName As String = ""
        Public spaceCharCodePoint As Integer = 0
        Public highestCodePoint As Integer = 0
        Public cpGID As UInteger = 0
        Public NumChars As Integer
        Public CharNames(0) As String
        Public CharCodePoints(0) As Integer
        Public charNameDict As New Dictionary(Of Integer, String)
    End Class

    ''' <summary>
    ''' One glyph: its packed bitmap and metrics. GetCharImage uses Aspace as left padding and
    ''' Cspace as right padding, and ImageBitsPerRow is the row width in bits padded to whole bytes.
    ''' </summary>
    Public Class PrnChar_Raster
        Implements IDisposable
        Public Width As Integer
        Public Height As Integer
        Public Increment As Double
        Public Aspace As Integer
        Public Bspace As Integer
        Public Cspace As Integer
        Public BLoffset As Integer
        Public Ascender As Integer
        Public Descender As Integer
        ''' <summary>
        ''' Packed 1-bit rows of ImageBitsPerRow bits each; ImageNumBytes holds the byte count.
        ''' </summary>
        Public ImageBytes(0) As Byte
        Public ImageNumBytes As Integer = 0
        Public ImageBitsPerRow As Integer
        Public FileOffset As Long = -1
        ''' <summary>
        ''' Character name taken from the code page; in AFP fonts it is also the CharDict key.
        ''' </summary>
        Public GCGID As String = ""
        Public CharIsValid As Boolean = False

        Public Function GetChar_FromCodePoint(ByVal charCodePoint As Integer) As PrnChar_Raster

        End Function

#Region "IDisposable Support"
        Private disposedValue As Boolean ' To detect redundant calls

        ' IDisposable
        Protected Overridable Sub Dispose(ByVal disposing As Boolean)
            If Not Me.disposedValue Then
                If disposing Then
                    ' Releases the glyph data by replacing it with an empty array; repeated calls
                    ' do nothing because of disposedValue.
                    Me.ImageBytes = {}
                End If
            End If
            Me.disposedValue = True
        End Sub

        ' This code added by Visual Basic to correctly implement the disposable pattern.
        Public Sub Dispose() Implements IDisposable.Dispose
            ' Do not change this code.  Put cleanup code in Dispose(disposing As Boolean) above.
            Dispose(True)
        End Sub
#End Region

    End Class

    ''' <summary>
    ''' Raster font built from one of four sources: an AFP coded font, an AFP code page and
    ''' character set pair, a PCL font, or a vector font measured at an output resolution. Every
    ''' constructor sets FontType to Raster.
    ''' </summary>
    Public Class PrnFont_Raster
        Inherits PrnFont

        Public CodePage As New PrnCodePage_Raster
        Public CharSet As New PrnCharSet_Raster


        ''' <summary>
        ''' AFP reader shared by the AFP constructors and New_AFP_CPandCS.
        ''' </summary>
        Private objAFP As New clsAFP


        ''' <summary>
        ''' Reads the coded font at cfResOffset, then resolves the resources it refers to and loads
        ''' them through New_AFP_CPandCS. A nonzero openFileNumber lets the reads reuse an already
        ''' open handle.
        ''' </summary>
        Public Sub New(ByVal inpAFPfileName As String, ByVal cfResOffset As Long, Optional ByVal openFileNumber As Long = 0)
            ' NOTE:  creates new raster font from AFP file (gets info for "font", codepage and charset)

            Dim cpResOffset As Long, csResOffset As Long
            Dim lngCFcsid As String = "", lngCFname As String = "", lngCodePage As String = ""
            Dim cpResName As String = "", csResName As String = ""
            Dim CFfontCharMultiplierH As Double = 0, CFfontCharMultiplierV As Double = 0
            Dim FontResCount As Integer = 0

            objAFP.AFPread_GetCodedFontInfo(inpAFPfileName, lngCFcsid, lngCFname, lngCodePage, CFfontCharMultiplierH, CFfontCharMultiplierV,
                                            True, cfResOffset, openFileNumber, FontResCount)
            ' The two lookups differ only in the name passed and the last argument; their names
            ' and offsets go on as the code page and character set pair.
            objAFP.AFPread_GetResourceInfo_EBCDIC(inpAFPfileName, lngCFname, cpResName, cpResOffset, 0, "", False, &H41)
            objAFP.AFPread_GetResourceInfo_EBCDIC(inpAFPfileName, lngCodePage, csResName, csResOffset, 0, "", False, &H40)

            New_AFP_CPandCS(inpAFPfileName, cpResName, cpResOffset, csResName, csResOffset, openFileNumber)

        End Sub

        ''' <summary>
        ''' Both resources are read from the same AFP file, so New_AFP_CPandCS can reuse one handle
        ''' for both reads.
        ''' </summary>
        Public Sub New(ByVal inpAFPfileName As String, ByVal cpResOffset As Long, ByVal csResOffset As Long, Optional ByVal openAFPfileNumber As Long = 0)
            ' NOTE:  creates new raster font from AFP file (gets info for "font", codepage and charset)

            ' cpResOffset is offset to code page (CPI) resource object in AFP
            ' csResOffset is offset to character set (CRS) resource object in AFP
            ' AFPfileNumber is any already open file handle for the AFP file
            New_AFP_CPandCS(inpAFPfileName, inpAFPfileName, cpResOffset, inpAFPfileName, csResOffset, openAFPfileNumber)

        End Sub

        ''' <summary>
        ''' Loads the code page and character set and builds both halves of the font. A handle is
        ''' opened here only when the value passed is below 1. Each resource read reuses that handle
        ''' when its file name equals the AFP name case-insensitively, and otherwise gets -1.
        ''' Character i of the set takes its name from code page entry i, so the character count
        ''' must not exceed the code page's entries. At the end, reader handles that differ from the
        ''' main one are closed, and the main one only if opened here.
        ''' </summary>
        Private Sub New_AFP_CPandCS(ByVal inpAFPfileName As String, ByVal cpResFileName As String, ByVal cpResOffset As Long,
                                    ByVal csResFileName As String, ByVal csResOffset As Long, Optional ByVal openAFPfileNumber As Long = 0)


            Dim lngFileNum As Long = 0
            If openAFPfileNumber < 1 Then
                modFileAPI.FileNum_OpenBINARY_ReadOnly(inpAFPfileName, lngFileNum, 1000000)
            Else
                lngFileNum = openAFPfileNumber
            End If

            ' GET CODEPAGE INFO FROM RESOURCE IN AFP
            Dim charNames(0) As String
            Dim charGID(0) As Integer
            Dim codepageName As String = ""
            Dim retSpaceCharName As String = ""
            Dim retSpaceCharGID As Integer, retDefaultCharGID As Integer, retHighestGCGID As Integer
            Dim bExtractCharNamesOnly As Boolean = True
            Dim openCodePageFileNumber As Integer = 0 ' since we are passing the FileName, the function will open the File and overwrite this value
            Dim retCodepageGID As UInteger = 0

            Dim fpID As Long = -1
            ' StrComp with Text comparison ignores case, so names differing only in letter case
            ' share one handle.
            If StrComp(inpAFPfileName, cpResFileName, CompareMethod.Text) = 0 Then fpID = lngFileNum

            objAFP.AFPread_GetCodePageInfo_v2(cpResFileName, cpResOffset, charNames, charGID, codepageName, retDefaultCharGID, bExtractCharNamesOnly,
                                       openCodePageFileNumber, retSpaceCharGID, retSpaceCharName, retHighestGCGID, retCodepageGID, fpID)

            ' copy info from CJI to retCodePage object
            Dim retCodePage As New PrnCodePage_Raster
            retCodePage.cpGID = retCodepageGID
            retCodePage.defaultCharCodePoint = retDefaultCharGID
            retCodePage.defaultCharName = codepageName
            retCodePage.fileName = cpResFileName
            retCodePage.fileOffset = cpResOffset
            retCodePage.highestCodePoint = retHighestGCGID
            ' NumChars counts GIDs while the arrays below are sized from charNames, and both come
            ' from the same reader call.
            retCodePage.NumChars = charGID.Length
            retCodePage.spaceCharCodePoint = retSpaceCharGID
            retCodePage.spaceCharName = retSpaceCharName


            Dim i As Integer
            ReDim retCodePage.CharCodePoints(charNames.Length - 1)
            ReDim retCodePage.CharNames(charNames.Length - 1)
            For i = 0 To charNames.Length - 1
                retCodePage.CharCodePoints(i) = charGID(i)
                retCodePage.CharNames(i) = charNames(i)

                ' Dictionary.Add raises on a repeated key, so each GID in the code page must be
                ' unique.
                retCodePage.charNameDict.Add(charGID(i), charNames(i))
            Next i
            Me.CodePage = retCodePage

            ' ###################################
            ' GET SOME Info FROM CharSet (for Font object)
            Dim strCSname_1 As String = "", lngFontDPI_1 As Integer, lngFontDPI_2 As Integer, ImagebitsPerPixel_1 As Byte,
                lngCSres_FontHOR As Integer, lngCSres_FontVER As Integer, lngFontPitch As Integer, lngFontIncrement As Integer

            Dim lngNumCS_2 As Integer, sngFontSize As Double, lngCSvalue_1 As Integer, lngCSvalue_2 As Integer
            Dim lngLoadCFfontCharMulti As Double
            Dim lngLoadCFsdbFontIndex As Integer, lngLoadCFxHeight As Integer, lngLoadCFcapHeight As Integer
            Dim lngLoadCFmaxFont As Integer, lngLoadCFmaxInc As Integer

            Dim fpID2 As Long = -1
            If StrComp(inpAFPfileName, csResFileName, CompareMethod.Text) = 0 Then fpID2 = lngFileNum

            ' Of this call's outputs, only the face name and the two DPI values are kept on the
            ' font; lngFontDPI_2 becomes fontDPIx and lngFontDPI_1 becomes fontDPIy.
            objAFP.AFPread_GetObjectInfo_BFN(csResFileName, csResOffset, strCSname_1, lngFontDPI_2, lngFontDPI_1, ImagebitsPerPixel_1,
                                              lngCSres_FontHOR, lngCSres_FontVER, lngFontPitch, lngFontIncrement, 0, 0, "",
                                              lngNumCS_2, sngFontSize, lngCSvalue_1, lngCSvalue_2, lngLoadCFfontCharMulti,
                                              lngLoadCFsdbFontIndex, lngLoadCFxHeight, lngLoadCFcapHeight, lngLoadCFmaxFont, lngLoadCFmaxInc,
                                              0, 0, fpID2, False)
            ' ###################################

            Dim lngOnlyFontCharCount As Integer
            Dim lngOnlyFontCharGID() As String = {""}
            Dim lngOnlyFontCharAWidth() As Integer = {0}
            Dim lngOnlyFontCharBWidth() As Integer = {0}
            Dim lngOnlyFontCharCWidth() As Integer = {0}
            Dim lngOnlyFontCharLeftBearing() As Integer = {0}
            Dim lngOnlyFontCharIncrement() As Integer = {0}
            Dim lngOnlyFontCharAscender() As Integer = {0}
            Dim lngOnlyFontCharDescender() As Integer = {0}
            Dim lngOnlyFontCharWidth() As Integer = {0}
            Dim lngOnlyFontCharHeight() As Integer = {0}
            Dim lngOnlyFontCharFileOffset() As Long = {0}
            Dim strCSnameASC_4 As String = ""

            objAFP.AFPread_GetObjectInfo_BFN_Chars_Indexed(csResFileName, csResOffset, strCSnameASC_4, lngOnlyFontCharGID, lngOnlyFontCharFileOffset,
                                                           lngOnlyFontCharWidth, lngOnlyFontCharHeight,
                                                           lngOnlyFontCharAWidth, lngOnlyFontCharBWidth, lngOnlyFontCharCWidth, lngOnlyFontCharLeftBearing,
                                                           lngOnlyFontCharIncrement, lngOnlyFontCharAscender, lngOnlyFontCharDescender, lngOnlyFontCharCount, fpID2)
            ' Removes Chr(255) characters, then trims the name.
            strCSnameASC_4 = Replace(strCSnameASC_4, Chr(255), "")
            strCSnameASC_4 = Trim$(strCSnameASC_4)


            Me.FaceName = strCSname_1
            Me.FileName = csResFileName
            Me.FileOffset = csResOffset

            Me.CharSet.fontDPIx = lngFontDPI_2
            Me.CharSet.fontDPIy = lngFontDPI_1
            Me.FontType = FontManager.FontType.Raster
            Me.NeedsDelete = False
            Me.NeedsUninstall = False
            Me.NumberOfCharacters = lngOnlyFontCharCount
            Me.tempFile1 = ""
            Me.tempFile2 = ""

            ' A count of zero gives an upper bound of -1, which makes Chars an empty array and
            ' skips the loop.
            ReDim Me.CharSet.Chars(lngOnlyFontCharCount - 1)
            For i = 0 To lngOnlyFontCharCount - 1
                Dim objChar As New PrnChar_Raster

                objChar.Ascender = lngOnlyFontCharAscender(i)
                objChar.Aspace = lngOnlyFontCharAWidth(i)
                objChar.BLoffset = lngOnlyFontCharLeftBearing(i)
                objChar.Bspace = lngOnlyFontCharBWidth(i)
                objChar.CharIsValid = True
                objChar.GCGID = charNames(i)
                objChar.Cspace = lngOnlyFontCharCWidth(i)
                objChar.Descender = lngOnlyFontCharDescender(i)
                objChar.FileOffset = lngOnlyFontCharFileOffset(i)
                objChar.Height = lngOnlyFontCharHeight(i)
                objChar.Increment = lngOnlyFontCharIncrement(i)
                objChar.Width = lngOnlyFontCharWidth(i)

                ' get and set the byte array(s) for this character
                objAFP.AFPread_GetCharData(objChar.FileOffset, objChar.Width, objChar.Height, fpID2, objChar.ImageBytes)
                objChar.ImageNumBytes = objChar.ImageBytes.Length
                objChar.ImageBitsPerRow = objChar.Width
                ' Rounds the row width up to a whole byte: width 13 gives 13 + (8 - 5) = 16 bits,
                ' while width 16 stays 16.
                If objChar.Width Mod 8 <> 0 Then objChar.ImageBitsPerRow = objChar.Width + (8 - objChar.Width Mod 8)

                Me.CharSet.Chars(i) = objChar
                ' Keyed by character name, so a name repeated in the code page makes Add raise.
                Me.CharSet.CharDict.Add(charNames(i), Me.CharSet.Chars(i))
            Next i

            ' Reader handles that differ from the main handle are closed first; the main handle is
            ' closed only when it was not supplied by the caller.
            If fpID <> lngFileNum Then modFileAPI.FileNum_Close(fpID)
            If fpID2 <> lngFileNum Then modFileAPI.FileNum_Close(fpID2)
            If lngFileNum <> openAFPfileNumber Then modFileAPI.FileNum_Close(lngFileNum)

        End Sub

        ''' <summary>
        ''' Builds a code page where code point and index coincide. Entry i is named "Chr" &amp;
        ''' Str$(i), and Str$ adds a leading space for non-negative numbers, so entry 65 is named
        ''' "Chr 65". highestCodePoint ends at numChars - 1, or -1 when numChars is 0. Space and
        ''' default both use code point 32, and their names are filled only when numChars exceeds
        ''' 32.
        ''' </summary>
        Private Function New_CreatePCLcodePage(ByVal numChars As Integer) As PrnCodePage_Raster
            ' NOTE - THIS IS CRUDE, just specifying the code point to be the index value 

            Dim highestCodePoint As Integer = -1
            Dim retCodePage As New PrnCodePage_Raster
            ReDim retCodePage.CharCodePoints(numChars - 1)
            ReDim retCodePage.CharNames(numChars - 1)
            Dim i As Integer
            For i = 0 To numChars - 1
                If i > highestCodePoint Then highestCodePoint = i
                retCodePage.CharNames(i) = "Chr" & Str$(i)
                retCodePage.CharCodePoints(i) = i
            Next i
            retCodePage.highestCodePoint = highestCodePoint
            retCodePage.spaceCharCodePoint = 32
            If retCodePage.spaceCharCodePoint < numChars Then retCodePage.spaceCharName = retCodePage.CharNames(retCodePage.spaceCharCodePoint)
            retCodePage.defaultCharCodePoint = 32
            If retCodePage.defaultCharCodePoint < numChars Then retCodePage.defaultCharName = retCodePage.CharNames(retCodePage.defaultCharCodePoint)
            retCodePage.cpGID = 1252
            retCodePage.fileName = ""
            retCodePage.fileOffset = -1
            retCodePage.NumChars = numChars

            Return retCodePage

        End Function


        ''' <summary>
        ''' Loads a PCL font. It reads font-level data and per-character offsets, builds an
        ''' index-based code page, then reads each character's metrics and bitmap from its offset.
        ''' fontDPIx and fontDPIy are set to 0 on this path.
        ''' </summary>
        Public Sub New(ByVal inpPCLfileName As String, ByVal pclFontResName As String, ByVal pclFontOffset As Long, Optional ByVal openFileNumber As Long = 0)

            Dim charOffset(0) As Long, numChars As Integer = 0
            Dim fontSymbolSet As String = ""
            Dim retFontIdentity As Integer
            Dim retFontHeight As Integer, retFontPitch As Integer
            Dim retFontSubFamily As Integer
            Dim retFontWeight As Integer
            Dim retFontDPIvalue As Double
            Dim retGCGIDs(0) As Integer
            Dim retFontFullName As String = ""
            Dim retSpaceCharCode As Integer = 0
            Dim retMaxCharVal As Integer = 0
            modPCL.PCLfile_GetFontInfo(inpPCLfileName, pclFontOffset, retGCGIDs, charOffset, numChars, fontSymbolSet, retFontFullName,
                                       retFontSubFamily, retFontIdentity, retFontWeight, retFontPitch, retFontHeight, retFontDPIvalue,
                                       retMaxCharVal, retSpaceCharCode, openFileNumber)

            Me.CodePage = New_CreatePCLcodePage(numChars)

            '###########################
            Dim retCharOrientation As Integer = 0
            '###########################

            Me.FaceName = retFontFullName
            Me.FileName = inpPCLfileName
            Me.FileOffset = pclFontOffset
            Me.CharSet.fontDPIx = 0
            Me.CharSet.fontDPIy = 0
            Me.FontType = FontManager.FontType.Raster
            Me.HighestCharVal = retMaxCharVal
            Me.NeedsDelete = False
            Me.NeedsUninstall = False
            Me.NumberOfCharacters = numChars
            Me.tempFile1 = ""
            Me.tempFile2 = ""



            Dim i As Integer
            Dim retCharWidth As Integer, retCharHeight As Integer, retCharIncrement As Double
            Dim retCharAspace As Integer
            Dim retCharBspace As Integer
            Dim retCharCspace As Integer
            Dim retCharAscender As Integer
            Dim retCharDescender As Integer
            Dim retCharImageByteCount As Integer
            Dim retCharLeftBearing As Integer
            Dim retCharImageBytes() As Byte
            Dim retCharBitsPerRow As Integer
            Dim retCharGCGID As String = ""
            ReDim Me.CharSet.Chars(numChars - 1)

            For i = 0 To numChars - 1
                ' A new array each pass means a character stored earlier is not handed back to the
                ' reader as its output buffer.
                ReDim retCharImageBytes(0)
                modPCL.PCLfile_GetCharInfo(inpPCLfileName, charOffset(i), retCharWidth, retCharHeight, retCharAscender, retCharDescender,
                                retCharAspace, retCharBspace, retCharCspace, retCharLeftBearing, retCharIncrement, retCharOrientation,
                                retCharImageBytes, retCharImageByteCount, retCharBitsPerRow,
                                retCharGCGID, openFileNumber)
                ' Ascender and descender are kept as running maxima; ascenders of 15, 20 and 18
                ' leave maxAscender at 20.
                If retCharAscender > Me.CharSet.maxAscender Then Me.CharSet.maxAscender = retCharAscender
                If retCharDescender > Me.CharSet.maxDescender Then Me.CharSet.maxDescender = retCharDescender
                Me.CharSet.Chars(i) = New PrnChar_Raster
                Me.CharSet.Chars(i).Ascender = retCharAscender
                Me.CharSet.Chars(i).Aspace = retCharAspace
                Me.CharSet.Chars(i).BLoffset = retCharLeftBearing
                Me.CharSet.Chars(i).Bspace = retCharBspace
                Me.CharSet.Chars(i).CharIsValid = True
                Me.CharSet.Chars(i).GCGID = retCharGCGID
                Me.CharSet.Chars(i).Cspace = retCharCspace
                Me.CharSet.Chars(i).Descender = retCharDescender
                Me.CharSet.Chars(i).FileOffset = charOffset(i)
                Me.CharSet.Chars(i).Height = retCharHeight
                Me.CharSet.Chars(i).ImageBitsPerRow = retCharBitsPerRow
                Me.CharSet.Chars(i).ImageBytes = retCharImageBytes
                Me.CharSet.Chars(i).ImageNumBytes = retCharImageByteCount
                Me.CharSet.Chars(i).Increment = retCharIncrement
                Me.CharSet.Chars(i).Width = retCharWidth
            Next i

        End Sub


        ''' <summary>
        ''' Measures the characters from firstCharVal through lastCharVal of a vector font at the
        ''' output resolution, tracking the widest and tallest results. The font size is ptSize *
        ''' outDPIy / 72, so 12 points at 300 dpi gives a size of 50.
        ''' </summary>
        Public Sub New(ByVal inpVectorFont As PrnFont_Vector, ByVal ptSize As Double, ByVal outDPIx As Integer, ByVal outDPIy As Integer,
                       ByVal firstCharVal As Integer, ByVal lastCharVal As Integer)

            ' The range is inclusive, so 32 through 126 gives 95 characters.
            Dim numChars As Integer = lastCharVal - firstCharVal + 1

            Dim lofW As New Font(inpVectorFont.FaceName, CSng(ptSize * outDPIy / 72))

            Me.FaceName = inpVectorFont.FaceName
            Me.CharSet.fontDPIx = outDPIx
            Me.CharSet.fontDPIy = outDPIy
            Me.FontType = FontManager.FontType.Raster

            ' A 1 by 1 device context is enough because the Graphics object is used only for
            ' measuring.
            Dim dcText As IntPtr = modDC.hDC_Create(1, 1, 1, RGB(255, 255, 255), False)
            Dim gText As Graphics = System.Drawing.Graphics.FromHdc(dcText)
            Dim brText As New SolidBrush(Color.Black)
            Dim maxWidth As Single = 0
            Dim maxHeight As Single = 0
            Dim i As Integer
            For i = 0 To numChars - 1
                Dim fntSize As SizeF = gText.MeasureString(Chr(firstCharVal + i), lofW)
                If fntSize.Width > maxWidth Then maxWidth = fntSize.Width
                If fntSize.Height > maxHeight Then maxHeight = fntSize.Height
            Next i
            gText.ReleaseHdc(IntPtr.Zero)
            gText.Dispose()
            brText.Dispose()
            lofW.Dispose()
            modDC.hDC_Destroy(dcText)


        End Sub

        ''' <summary>
        ''' Renders one glyph as black on a white 24-bit bitmap. The packed bits are drawn into a
        ''' 1-bit DC with a white and black palette, then copied into the bitmap at an offset. For
        ''' Width 10, Aspace 2 and Cspace 3 with both include flags set, the bitmap is 15 wide with
        ''' the glyph at x = 2. Baseline alignment moves the glyph down by maxAscender - Ascender:
        ''' 20 and 15 give offset 5 and height 5 + Height. A resulting width or height of zero makes
        ''' the Bitmap constructor raise.
        ''' </summary>
        Public Function GetCharImage(ByVal objChar As PrnChar_Raster, Optional ByVal includeAspace As Boolean = False,
                                     Optional ByVal includeCspace As Boolean = False,
                                     Optional ByVal alignBaselineToMaxAscender As Boolean = False) As Bitmap

            Dim retW As Integer = objChar.Width
            Dim retH As Integer = objChar.Height
            Dim Pal(1) As Integer
            Pal(0) = RGB(255, 255, 255)
            Pal(1) = 0
            Dim dcCharImage As IntPtr = modDC.hDC_Create(retW, retH, 1, 0, True)

            modDC.hDC_DrawImageBytes_Raster(dcCharImage, objChar.ImageBytes, objChar.ImageNumBytes, retW, retH, 1, 0, 0, 0, Pal, objChar.ImageBitsPerRow,
                                            RGB(255, 255, 255), False, True)

            Dim retOffsetX As Integer = 0
            If includeAspace = True Then retOffsetX = objChar.Aspace
            Dim retW2 As Integer = objChar.Width
            If includeAspace = True Then retW2 = retW2 + objChar.Aspace
            If includeCspace = True Then retW2 = retW2 + objChar.Cspace
            Dim retH2 As Integer = objChar.Height
            Dim retOffsetY As Integer = 0
            If alignBaselineToMaxAscender = True Then
                retOffsetY = Me.CharSet.maxAscender - objChar.Ascender
                retH2 = retOffsetY + objChar.Height
            End If
            Dim bmTemp As New Bitmap(retW2, retH2, Drawing.Imaging.PixelFormat.Format24bppRgb)
            Dim gTemp As Graphics = Graphics.FromImage(bmTemp)
            gTemp.Clear(Color.White)
            modDC.Graphics_CopyDCsection(dcCharImage, gTemp, retOffsetX, retOffsetY, -1, -1, 0, 0, -1, -1, False, False, &H8800C6, -1)
            gTemp.Dispose()

            modDC.hDC_Destroy(dcCharImage)

            Return bmTemp

        End Function

    End Class


    ''' <summary>
    ''' Vector font backed by a System.Drawing.Font and linked to its TrueType file through the
    ''' manager's catalogue when a catalogued full name matches the face name.
    ''' </summary>
    Public Class PrnFont_Vector
        Inherits PrnFont

        ''' <summary>
        ''' The string-based loader creates this at 72 points, while the Font overload keeps the
        ''' caller's Font object.
        ''' </summary>
        Private WindowsFont As System.Drawing.Font = Nothing

        Public Sub New(ByVal windowsFont As Font, ByVal objFontManager As FontManager)

            Call New_LoadWindowsFont(windowsFont, objFontManager)

        End Sub

        ''' <summary>
        ''' Takes the family name from the given Font and scans the whole catalogue without
        ''' stopping. When several files share a full name, the last one enumerated supplies
        ''' FileName; when none matches, FileName stays empty.
        ''' </summary>
        Private Sub New_LoadWindowsFont(ByVal windowsFont As Font, ByVal objFontManager As FontManager)

            Me.FaceName = windowsFont.FontFamily.Name
            Me.WindowsFont = windowsFont
            Me.FontType = FontManager.FontType.Vector
            Me.tempFile1 = ""
            Me.tempFile2 = ""

            ' enum the font
            Dim FaceNameUC As String = UCase(Me.FaceName)
            Dim entry As TTFlistEntry

            For Each entry In objFontManager.TrueTypeFontList.Values
                If UCase(entry.Name_Full) = FaceNameUC Then Me.FileName = entry.FileName_Original
            Next

        End Sub

        ''' <summary>
        ''' Same as the Font overload, but it creates a 72-point Font from the family name. The
        ''' catalogue is matched against the requested name rather than the family name the Font
        ''' resolved to.
        ''' </summary>
        Private Sub New_LoadWindowsFont(ByVal fontFamilyName As String, ByVal objFontManager As FontManager)

            Me.WindowsFont = New Font(fontFamilyName, 72)
            Me.FaceName = Me.WindowsFont.FontFamily.Name
            Me.FontType = FontManager.FontType.Vector
            Me.tempFile1 = ""
            Me.tempFile2 = ""

            ' enum the font
            Dim FaceNameUC As String = UCase(fontFamilyName)
            Dim entry As TTFlistEntry

            For Each entry In objFontManager.TrueTypeFontList.Values
                If UCase(entry.Name_Full) = FaceNameUC Then Me.FileName = entry.FileName_Original
            Next

        End Sub

        ''' <summary>
        ''' Looks up the TTF path in the catalogue case-insensitively, and a match loads the font by
        ''' its full name. Otherwise the file is privately installed, parsed and added to the
        ''' catalogue under the given path, so later constructors for the same file find it without
        ''' installing again. NeedsDelete stays False, so the file itself is kept.
        ''' </summary>
        Public Sub New(ByVal ttfFileName As String, ByVal objFontManager As FontManager)

            ' look for entries by filename which have already been added to the objFontManager list when the object was created
            Dim ttfFileNameUC As String = UCase(ttfFileName)
            Dim entry As TTFlistEntry
            Dim fullName As String = ""
            For Each entry In objFontManager.TrueTypeFontList.Values
                If UCase(entry.FileName_Original) = ttfFileNameUC Then
                    fullName = entry.Name_Full
                    Exit For
                End If
            Next

            If fullName = "" Then
                ' NOT FOUND IN THE FONT MANAGER, INSTALL THE TEMP FONT FILE TEMPORARILY TO GET THE INFO
                Dim retInstalled As Boolean = modTTF.TTFfile_InstallFontFilePrivate(ttfFileName)
                If retInstalled = True Then NeedsUninstall = True

                Dim retEntry As TTFlistEntry = objFontManager.GetTTFinfo(ttfFileName)
                objFontManager.TrueTypeFontList.Add(ttfFileName, retEntry)
                Me.New_LoadWindowsFont(retEntry.Name_Full, objFontManager)
                ' Assigned after New_LoadWindowsFont, which resets tempFile1 to empty; in the
                ' other order Dispose would lose the path it needs to uninstall the font.
                Me.tempFile1 = ttfFileName

            Else

                Me.New_LoadWindowsFont(fullName, objFontManager)

            End If

        End Sub


        ''' <summary>
        ''' Privately installs a PFM/PFB pair, reads the font name recorded in the PFM, and loads
        ''' that name as a 72-point Font. NeedsDelete stays False, so Dispose uninstalls the pair
        ''' but leaves the files in place.
        ''' </summary>
        Public Sub New(ByVal pfmFileName As String, ByVal pfbFileName As String, ByVal objFontManager As FontManager)

            ' INSTALL THE TEMP FONT FILE TEMPORARILY TO GET THE INFO
            Dim retInstalled As Boolean = modPFB.PFM_InstallFontFilePrivate(pfmFileName, pfbFileName)
            If retInstalled = True Then NeedsUninstall = True

            Dim strm1 As System.IO.Stream = New System.IO.FileStream(pfmFileName, System.IO.FileMode.Open,
                                                                     System.IO.FileAccess.Read)
            Dim strFontName As String = ""
            Dim retDescriptiveName As String = ""
            modPFB.PFMfile_GetInfo_PSDriverInfo(strm1, "", strFontName, retDescriptiveName)
            strm1.Close()
            strm1.Dispose()

            Dim newWindowsFont As Font = New Font(strFontName, 72)
            Me.New_LoadWindowsFont(newWindowsFont, objFontManager)
            ' Assigned after New_LoadWindowsFont, which clears both temp names.
            Me.tempFile1 = pfmFileName
            Me.tempFile2 = pfbFileName

        End Sub

        ''' <summary>
        ''' Writes a renamed copy of a PFB stream, and a PFM built from that copy, into two
        ''' temporary files, then privately installs the pair and loads the new name as a 72-point
        ''' Font. After a successful install the object owns both files, and Dispose uninstalls and
        ''' deletes them.
        ''' </summary>
        Public Sub New(ByVal inpPFBstream As System.IO.Stream, ByVal newFontName As String, ByVal objFontManager As FontManager)

            ' CREATE THE PFM BYTES
            Dim pfbTempFILE As String = modFileAPI.TempFile_GetTempFile()
            Dim pfmTempFILE As String = modFileAPI.TempFile_GetTempFile()

            Dim pfbFrag As System.IO.Stream = New System.IO.FileStream(pfbTempFILE, System.IO.FileMode.Create,
                                                                   System.IO.FileAccess.ReadWrite, System.IO.FileShare.None)
            Dim pfmFrag As System.IO.Stream = New System.IO.FileStream(pfmTempFILE, System.IO.FileMode.Create,
                                                                   System.IO.FileAccess.ReadWrite, System.IO.FileShare.None)

            modPFB.PFBfile_ChangeFontName(inpPFBstream, pfbFrag, newFontName, newFontName, newFontName)
            ' The renamed PFB is written first because the PFM is built from pfbFrag.
            modPFB.PFBfile_BuildPFMfile(pfbFrag, pfmFrag)
            ' Both files were opened with FileShare.None, so they are closed before the install
            ' below reads them.
            pfbFrag.Close()
            pfbFrag.Dispose()
            pfmFrag.Close()
            pfmFrag.Dispose()


            ' INSTALL THE TEMP FONT FILE TEMPORARILY TO GET THE INFO
            Dim retInstalled As Boolean = modPFB.PFM_InstallFontFilePrivate(pfmTempFILE, pfbTempFILE)
            If retInstalled = True Then
                NeedsUninstall = True
                NeedsDelete = True
            Else
                ' DELETE THE TEMP FILES NOW SINCE THE FONT COULD NOT BE INSTALLED (WILL NOT DELETE LATER IN DISPOSE ROUTINE)
                modFileAPI.File_Delete(pfmTempFILE)
                modFileAPI.File_Delete(pfbTempFILE)
            End If

            Dim newWindowsFont As Font = New Font(newFontName, 72)
            Me.New_LoadWindowsFont(newWindowsFont, objFontManager)
            ' Assigned after New_LoadWindowsFont, which clears both temp names; when the install
            ' failed, NeedsDelete and NeedsUninstall are False, so these names are only recorded.
            Me.tempFile1 = pfmTempFILE
            Me.tempFile2 = pfbTempFILE

        End Sub


    End Class



End Class
End Namespace
