Option Strict Off
Option Explicit On

Imports System.Math
Imports System.Drawing.Drawing2D
Imports System.Drawing.Imaging
Imports Microsoft.VisualBasic.Compatibility.VB6

Partial Public Class clsConvert_XML2AFP
    'MDI      AFP Document Interchange profile (AFP description file for ODTT)
    'MDIJDX   VELVODOR Document Interchange profile (VELVODOR description file)
    '------------------------------------------------------------------------

    '---->  Output File Objects

    '------------------------------------------------------------------------

    Private Sub JDXobj_ToAFPstream_AddPage_Header(ByRef x2aPage As VELVODOR_Page)

        'Adds a page header to an AFP stream with page level objects defined

        '------------------------------------------------------------------------
        Dim tmpStr As String                        'Temp String
        Dim mByte() As Byte                         'Temp byte buffer written to the stream
        Dim mByteLen As Integer                     '

        Dim mcfFNmod() As String                    'Temp build vars for MCF
        Dim mcfCPmod() As String                    '
        Dim mcfCSIDmod() As String                  '
        Dim mcfFontCount As Integer                 '

        Dim codedFontIdx As Integer                 'Temp coded font references
        Dim textCodedFontName As String             '

        Dim tmpPOC As Integer                       'Temp Pres Object Idx
        Dim tmpTDX As Integer                       'Temp Textbox counter
        Dim tmpPDX As Integer                       'Temp Paragraph counter
        Dim tmpPDY As Integer                       'Temp Paragraph counter
        Dim tmpFDX As Integer                       'Temp Font counter
        Dim tmpFDY As Integer                       'Temp Font counter

        Dim tmpTXT As VELVODOR_Textbox
        Dim tmpPARA As VELVODOR_Paragraph

        Dim tmpPRESTEXT As String                   'Temp var - PresText
        Dim retPresStrings() As String              'Temp var - UBound>1 when >254 chars
        Dim retPresStringCount As Integer           '
        Dim StringBangCodeX As String               'Temp var - Special bang code


        'Check for and P+n all inherited PresCode
        '------------------------------------------------------------------

        For tmpPOC = 0 To x2aPage.pagePresCodeBlockCount - 1

            '---->  For each new CodedFont State, P+n the FNM ref, absolute or relative font direction)
            '       Search or add each font to a pool which will be used to build the MCF
            '------------------------------------------------------------------------------------------
            For tmpFDX = 0 To x2aPage.pagePresCodeBlocks(tmpPOC).fontCount - 1

                ' Fonts are pooled per page in first-seen order: prescode fonts first, then fonts
                ' named in PresText, then each paragraph's CODEDFONTNAME. That order is the order
                ' the MCF lists them.
                textCodedFontName = x2aPage.pagePresCodeBlocks(tmpPOC).fontNames(tmpFDX)

                codedFontIdx = -1

                For tmpFDY = 0 To x2aPage.pageFontCount - 1
                    If x2aPage.pageFonts(tmpFDY).fntFontName = textCodedFontName Then
                        codedFontIdx = tmpFDY
                        Exit For
                    End If
                Next

                If codedFontIdx = -1 Then

                    '---->  Add a new page level font
                    '-------------------------------------------------------------
                    ReDim Preserve x2aPage.pageFonts(x2aPage.pageFontCount)
                    x2aPage.pageFonts(x2aPage.pageFontCount) = VELVODOR_AFPfont_GetFromFontName_SuperNew(XMLtoAFP_CurrTempAFPstream, textCodedFontName, "", "", 0, XMLtoAFP_CurrResPath_CodedFonts)
                    ' The pooled entry's name is overwritten with the exact lookup name, so later
                    ' searches, which compare whole names with =, find it again instead of adding
                    ' a duplicate.
                    x2aPage.pageFonts(x2aPage.pageFontCount).fntFontName = textCodedFontName
                    codedFontIdx = x2aPage.pageFontCount
                    x2aPage.pageFontCount = x2aPage.pageFontCount + 1
                End If

            Next

        Next


        '---->  Now add fonts that were referenced in backslash-codes
        '------------------------------------------------------------------------------------------
        ReDim retPresStrings(0)
        StringBangCodeX = ""
        tmpPRESTEXT = ""

        For tmpTDX = 0 To x2aPage.pageTextboxCount - 1
            tmpTXT = x2aPage.pageTextboxes(tmpTDX)


            For tmpPDX = 0 To tmpTXT.tboxParagraphCount - 1
                '----> Get the Paragraph
                '----------------------------------------------------
                tmpPARA = tmpTXT.tboxParagraphs(tmpPDX)

                '---->  PresText Handling
                '------------------------------------------------
                '       PresText comes in as a single string and needs to be separated into
                '       single byte lines (separated by a new line) and may  contain other
                '       defined PresText.  PresText may include a control character like "^"
                '       to define a Coded Font change.
                JDXobj_ToAFPstream_PresTextToJDXwrap_SeparateWordsSTR(tmpPARA.presText, retPresStrings, retPresStringCount)


                '------------------------------------------------------------------------------------------
                For tmpPDY = 0 To retPresStringCount - 1

                    ' Reset before each segment so a segment with no font change does not reuse
                    ' the previous segment's font name.
                    tmpPRESTEXT = ""

                    ' Only the font name returned through tmpPRESTEXT is used in this pass; an
                    ' empty result means the segment names no font.
                    StringBangCodeX = VELVODOR_String_IsBangCode(retPresStrings(tmpPDY), x2aPage, tmpPRESTEXT, 0, "", False)


                    'AFP Bits
                    '----------------------------------------------------------------
                    If tmpPRESTEXT <> "" Then


                        '---->  For each new CodedFont State, P+n the FNM ref, absolute or relative font direction)
                        '       Search or add each font to a pool which will be used to build the MCF
                        '------------------------------------------------------------------------------------------

                        codedFontIdx = -1

                        For tmpFDY = 0 To x2aPage.pageFontCount - 1
                            ' CODEDFONTNAME values are upper-cased by the paragraph reader but
                            ' PresText is not, so the same font written in other case here can
                            ' become a second pool entry.
                            If x2aPage.pageFonts(tmpFDY).fntFontName = tmpPRESTEXT Then
                                codedFontIdx = tmpFDY
                                Exit For
                            End If
                        Next

                        If codedFontIdx = -1 Then

                            '---->  Add a new page level font
                            '-------------------------------------------------------------
                            ReDim Preserve x2aPage.pageFonts(x2aPage.pageFontCount)
                            x2aPage.pageFonts(x2aPage.pageFontCount) = VELVODOR_AFPfont_GetFromFontName_SuperNew(XMLtoAFP_CurrTempAFPstream, tmpPRESTEXT, "", "", 0, XMLtoAFP_CurrResPath_CodedFonts)
                            x2aPage.pageFonts(x2aPage.pageFontCount).fntFontName = tmpPRESTEXT
                            codedFontIdx = x2aPage.pageFontCount
                            x2aPage.pageFontCount = x2aPage.pageFontCount + 1
                        End If

                    End If


                Next

            Next
        Next

        '------------------------------------------------------------------------------------------
        '---->  Begin processing Textbox objects
        '------------------------------------------------------------------------------------------
        For tmpTDX = 0 To x2aPage.pageTextboxCount - 1
            tmpTXT = x2aPage.pageTextboxes(tmpTDX)


            For tmpPDX = 0 To tmpTXT.tboxParagraphCount - 1
                '----> Get the Paragraph
                '----------------------------------------------------
                tmpPARA = tmpTXT.tboxParagraphs(tmpPDX)


                '---->  For each new CodedFont State, P+n the FNM ref, absolute or relative font direction)
                '       Search or add each font to a pool which will be used to build the MCF
                '------------------------------------------------------------------------------------------

                codedFontIdx = -1

                For tmpFDY = 0 To x2aPage.pageFontCount - 1
                    If x2aPage.pageFonts(tmpFDY).fntFontName = tmpPARA.textCodedFontName Then
                        codedFontIdx = tmpFDY
                        Exit For
                    End If
                Next

                If codedFontIdx = -1 Then

                    '---->  Add a new page level font
                    '-------------------------------------------------------------
                    ReDim Preserve x2aPage.pageFonts(x2aPage.pageFontCount)
                    x2aPage.pageFonts(x2aPage.pageFontCount) = VELVODOR_AFPfont_GetFromFontName_SuperNew(XMLtoAFP_CurrTempAFPstream, tmpPARA.textCodedFontName, "", "", 0, XMLtoAFP_CurrResPath_CodedFonts)
                    x2aPage.pageFonts(x2aPage.pageFontCount).fntFontName = tmpPARA.textCodedFontName
                    codedFontIdx = x2aPage.pageFontCount
                    x2aPage.pageFontCount = x2aPage.pageFontCount + 1
                End If

                ' The pool search above adds any missing name, so codedFontIdx is never -1 here.
                ' The font reaches the stored paragraph only through the write-back below.
                tmpPARA.textFont = x2aPage.pageFonts(codedFontIdx)

                'Load the temp variable back into the paragraph
                '--------------------------------------------------------------------------
                tmpTXT.tboxParagraphs(tmpPDX) = tmpPARA


            Next

        Next

        'Add the MediumMap, then the BPG N+Name inherited at the page level
        '------------------------------------------------------------------
        tmpStr = ""
        ReDim mByte(0)
        mByteLen = 0


        '---->  Add a MediumMap IMM if Page has local MapName  19sep2020
        '-----------------------------------------------------------------
        If x2aPage.pageMediumMap <> "" Then
            ' The IMM goes before BPG and is written only when the page has its own medium map; an
            ' empty name writes no IMM.
            XMLtoAFP_CurrTempAFPstream.Position = XMLtoAFP_CurrTempAFPstreamPos
            tmpStr = modAFP.AFP_BuildIMMstring(x2aPage.pageMediumMap)
            Call ArrayB_FromString(tmpStr, mByte, mByteLen)
            XMLtoAFP_CurrTempAFPstream.Write(mByte, 0, mByteLen)             ';Write into stream
            XMLtoAFP_CurrTempAFPstreamPos = XMLtoAFP_CurrTempAFPstreamPos + mByteLen 'Maintain our own position in stream
        End If


        XMLtoAFP_CurrTempAFPstream.Position = XMLtoAFP_CurrTempAFPstreamPos
        tmpStr = modAFP.AFP_BuildBPGstring(x2aPage.pageName, "", -1, -1)
        Call ArrayB_FromString(tmpStr, mByte, mByteLen)
        XMLtoAFP_CurrTempAFPstream.Write(mByte, 0, mByteLen)                        ';Write into stream
        XMLtoAFP_CurrTempAFPstreamPos = XMLtoAFP_CurrTempAFPstreamPos + mByteLen    'Maintain our own position in stream


        'BAG
        '----------------------------------------------------------------
        XMLtoAFP_CurrTempAFPstream.Position = XMLtoAFP_CurrTempAFPstreamPos
        ' BAG and EAG must carry the same group name; see the matching EAG below.
        tmpStr = modAFP.AFP_BuildBAGstring("X2A_EGRP")
        Call ArrayB_FromString(tmpStr, mByte, mByteLen)
        XMLtoAFP_CurrTempAFPstream.Write(mByte, 0, mByteLen)                        ';Write into stream
        XMLtoAFP_CurrTempAFPstreamPos = XMLtoAFP_CurrTempAFPstreamPos + mByteLen    'Maintain our own position in stream


        '(d)MCF
        '---------------------------------
        ReDim mcfFNmod(0)                              'Font Name
        ReDim mcfCPmod(0)                              'Character Point Size
        ReDim mcfCSIDmod(0)                            'Codepage and Char Set IDs
        mcfFontCount = 0                               '

        'Use the Font Pool to build the(p) MCF
        'p = primary Fonts only (LCID & 000)
        'd = Map LCIDs to higher Fonts with same Name, Pointsize
        '------------------------------------------------------------------------
        If x2aPage.pageFontCount > 0 Then
            ' The MCF arrays are 1-based: slot 0 stays empty and pool font N goes to slot N+1. For
            ' example, 3 pooled fonts give arrays 0..3 with names in 1..3. Only names are filled;
            ' point size and codepage entries stay empty strings.
            ReDim mcfFNmod(x2aPage.pageFontCount)      'Font Name
            ReDim mcfCPmod(x2aPage.pageFontCount)      'Character Point Size
            ReDim mcfCSIDmod(x2aPage.pageFontCount)    'Codepage and Char Set IDs
            For tmpFDX = 0 To x2aPage.pageFontCount - 1
                mcfFNmod(tmpFDX + 1) = x2aPage.pageFonts(tmpFDX).fntFontName
            Next
            mcfFontCount = x2aPage.pageFontCount
        End If

        ' The records inside the group keep this order: BAG, MCF, optional MPS, PGD, EAG. The MCF
        ' is written even for a page with no fonts, with count 0 and one-element arrays.
        XMLtoAFP_CurrTempAFPstream.Position = XMLtoAFP_CurrTempAFPstreamPos
        tmpStr = modAFP.AFP_BuildMCFstring(mcfFNmod, mcfCPmod, mcfCSIDmod, mcfFontCount, mcfFontCount)
        Call ArrayB_FromString(tmpStr, mByte, mByteLen)
        XMLtoAFP_CurrTempAFPstream.Write(mByte, 0, mByteLen)                        ';Write into stream
        XMLtoAFP_CurrTempAFPstreamPos = XMLtoAFP_CurrTempAFPstreamPos + mByteLen    'Maintain our own position in stream


        'MPS
        '------------------------------------------------------------------------
        Dim refNames() As String           'Page segment names referenced on this page
        Dim refNamesCount As Integer       '

        ReDim refNames(0)
        refNamesCount = 0
        Dim imageID As Integer = -1        ';Temp var - Image Object Index in Images[] array
        For tmpFDX = 0 To x2aPage.pageImageCount - 1

            imageID = x2aPage.pageImages(tmpFDX).imgRefIdx

            'Skip images that are only used once
            '------------------------------------------------
            If XMLtoAFP_FileImages(imageID).imgTimesUsed > 1 Then

                ReDim Preserve refNames(refNamesCount)
                refNames(refNamesCount) = XMLtoAFP_FileImages(imageID).imgRefName
                refNamesCount = refNamesCount + 1

            End If

        Next

        ' No MPS record is written when no image on the page is reused.
        If refNamesCount > 0 Then

            XMLtoAFP_CurrTempAFPstream.Position = XMLtoAFP_CurrTempAFPstreamPos
            tmpStr = modAFP.AFP_BuildMPSstring(refNames, refNamesCount)
            Call ArrayB_FromString(tmpStr, mByte, mByteLen)
            XMLtoAFP_CurrTempAFPstream.Write(mByte, 0, mByteLen)
            XMLtoAFP_CurrTempAFPstreamPos = XMLtoAFP_CurrTempAFPstreamPos + mByteLen
        End If


        'PGD
        '------------------------------------------------------------------------
        XMLtoAFP_CurrTempAFPstream.Position = XMLtoAFP_CurrTempAFPstreamPos
        ' Page extent is in pels: inches times DPI, rounded by CInt. For example, 8.5 x 11 at 240
        ' DPI gives 2040 x 2640.
        tmpStr = modAFP.AFP_BuildPGDstring(CInt(x2aPage.pageWidth_Inches * x2aPage.pageDPIx), CInt(x2aPage.pageHeight_Inches * x2aPage.pageDPIy), x2aPage.pageDPIx, x2aPage.pageDPIy)
        Call ArrayB_FromString(tmpStr, mByte, mByteLen)
        XMLtoAFP_CurrTempAFPstream.Write(mByte, 0, mByteLen)                        ';Write into stream
        XMLtoAFP_CurrTempAFPstreamPos = XMLtoAFP_CurrTempAFPstreamPos + mByteLen    'Maintain our own position in stream


        'EAG
        '----------------------------------------------------------------
        XMLtoAFP_CurrTempAFPstream.Position = XMLtoAFP_CurrTempAFPstreamPos
        ' Must use the same name as the BAG above.
        tmpStr = modAFP.AFP_BuildEAGstring("X2A_EGRP")
        Call ArrayB_FromString(tmpStr, mByte, mByteLen)
        XMLtoAFP_CurrTempAFPstream.Write(mByte, 0, mByteLen)                        ';Write into stream
        XMLtoAFP_CurrTempAFPstreamPos = XMLtoAFP_CurrTempAFPstreamPos + mByteLen    'Maintain our own position in stream


        'P+N Page Level NOP INCLUDEs
        '----------------------------------------------------------------
        For tmpPDY = 0 To x2aPage.pageNOPcount - 1
            XMLtoAFP_CurrTempAFPstream.Position = XMLtoAFP_CurrTempAFPstreamPos
            ' NOPs come after the active environment group and before any page object.
            tmpStr = modAFP.AFP_BuildNOPstring(x2aPage.pageNOPs(tmpPDY), False)
            Call ArrayB_FromString(tmpStr, mByte, mByteLen)
            XMLtoAFP_CurrTempAFPstream.Write(mByte, 0, mByteLen)                        ';Write into stream
            XMLtoAFP_CurrTempAFPstreamPos = XMLtoAFP_CurrTempAFPstreamPos + mByteLen    'Maintain our own position in stream
        Next

    End Sub

    ''' <summary>
    ''' Writes one whole page in a fixed order: the header (IMM, BPG, environment group, NOPs), then
    ''' every object in pageOrderedObjectArray order, then the EPG. The fonts chosen in the header
    ''' must be pooled before any text object is written.
    ''' </summary>
    Private Sub JDXobj_ToAFPstream_AddPage(ByRef x2aPage As VELVODOR_Page)

        'Converts VELVODOR Page content to AFP Page Definition
        'Where VELVODOR Elements have Page-level Inheritance, values are set
        ' 
        'Called by:  JDXobj_ToAFPstream
        '
        'Sub 1-10-6-2:  Header
        '   Subs 1-10-6-2-1:  Presentation Code Blocks
        'Sub 1-10-6-3:  Per Objects 
        '   Subs 1-10-6-3-1:  Includes
        '   Subs 1-10-6-3-2:  TextBoxes
        '   Subs 1-10-6-3-3:  Images
        '------------------------------------------------------------------------
        Dim tmpStr As String                        ';Temp String
        Dim tmpX As Integer                         ';Temp var - Random X markers

        Dim mByte() As Byte                         ';Temp byte buffer written to the stream
        Dim mByteLen As Integer                     '

        Dim objIDX As Integer
        '------------------------------------------------------------------------

        JDXobj_ToAFPstream_AddPage_Header(x2aPage)

        '---->  Main Body - Write Objects in order
        '------------------------------------------------------------------
        For tmpX = 0 To x2aPage.pageOrderedObjectCount - 1

            ' objIdxInTypeArray indexes the array that matches objType, not the ordered array.
            objIDX = x2aPage.pageOrderedObjectArray(tmpX).objIdxInTypeArray
            Select Case x2aPage.pageOrderedObjectArray(tmpX).objType
                Case "PRESCODE" : JDXobj_ToAFPstream_AddPage_PresCode(x2aPage, x2aPage.pagePresCodeBlocks(objIDX), False)
                Case "TEXT" : JDXobj_ToAFPstream_AddPage_TextBox(x2aPage, x2aPage.pageTextboxes(objIDX), False)
                Case "RECT" : JDXobj_ToAFPstream_AddPage_Rect(x2aPage, x2aPage.pageRects(objIDX), False, False)
                Case "IMAGE" : JDXobj_ToAFPstream_AddPage_Image(x2aPage, x2aPage.pageImages(objIDX), False)
                ' An unknown type shows a modal message and is skipped; the rest of the page is
                ' still written.
                Case Else : MsgBox("Unknown internal object type:  " & x2aPage.pageOrderedObjectArray(tmpX).objType)
            End Select

        Next

        'N+N New End Page Group
        '----------------------------------------------------------------
        tmpStr = ""

        ReDim mByte(0)
        mByteLen = 0

        XMLtoAFP_CurrTempAFPstream.Position = XMLtoAFP_CurrTempAFPstreamPos
        ' The EPG uses the same pageName as the BPG written in the header.
        tmpStr = modAFP.AFP_BuildEPGstring(x2aPage.pageName)
        Call ArrayB_FromString(tmpStr, mByte, mByteLen)
        XMLtoAFP_CurrTempAFPstream.Write(mByte, 0, mByteLen)                        ';Write into stream
        XMLtoAFP_CurrTempAFPstreamPos = XMLtoAFP_CurrTempAFPstreamPos + mByteLen    'Maintain our own position in stream

    End Sub

    ''' <summary>
    ''' Removes CR, LF and Tab anywhere in the text, then trims spaces at both ends. For example, "
    ''' AB" &amp; vbCrLf &amp; " C" &amp; vbTab gives "AB C". Inner spaces are kept.
    ''' </summary>
    Private Function VELVODOR_String_CleanSimpleXMLtext(ByVal inpString As String) As String

        'Cleans up simple XML found in the VELVODOR XMLstream
        '-----------------------------------------------------------------------
        Dim retString As String

        retString = inpString

        retString = Replace(retString, ControlChars.Cr, "")
        retString = Replace(retString, ControlChars.Lf, "")
        retString = Replace(retString, ControlChars.Tab, "")

        retString = Trim(retString)                             'ie.  Strip whitespace

        VELVODOR_String_CleanSimpleXMLtext = retString               ';Return the value

    End Function


    ''' <summary>
    ''' Dispatches on the number of commas. 3 means CMYK and is returned unchanged. 0 means a colour
    ''' name. 2 means RGB. Any other count is returned unchanged. The result is 0-255 per channel,
    ''' not a percentage.
    ''' </summary>
    Private Function VELVODOR_String_SwitchColorStringToCMYK(ByVal inpString As String, ByVal onlyGRAY As Boolean) As String

        'Converts an RGB String to a CMYK String
        ';Only Converts the color if it is full RGB
        ';Returns unmodified if it is CMYK

        ';That is, assumes RGB
        '-----------------------------------------------------------------------
        Dim retString As String

        Dim arrC() As String
        Dim countC As Integer
        Dim keyColor As Color

        Dim oRVal As Integer        ';Var 0-255 (Orig RGB)
        Dim oGVal As Integer        ';Var 0-255 (Orig RGB)
        Dim oBVal As Integer        ';Var 0-255 (Orig RGB)

        Dim rCVal As Integer        ';Var 0-255
        Dim rMVal As Integer        ';Var 0-255
        Dim rYVal As Integer        ';Var 0-255
        Dim rKVal As Integer        ';Var 0-255
        '-----------------------------------------------------------------------


        retString = inpString


        countC = VELVODOR_String_CountOccurrences(inpString, ",", CompareMethod.Binary)

        '---->  Value is CMYK
        '-----------------------------------------------------------------------
        '       Value is already CMYK (4 param comma delimited string, no change
        '       required).
        '-----------------------------------------------------------------------
        If countC = 3 Then
            retString = inpString

        Else

            '---->  Value is a baseColor msg name (e.g.   RED)
            '-------------------------------------------------------------------
            '       Convert the Color.FromName to its RGB equivalent, then
            '       re-evaluate it.
            '-------------------------------------------------------------------
            If countC = 0 Then
                ' An unknown name gives a Color with R, G and B all 0, so it ends up as
                ' "0,0,0,255" (solid black). WHITE gives "0,0,0,0".
                keyColor = Color.FromName(inpString)
                inpString = keyColor.R & "," & keyColor.G & "," & keyColor.B
                ' After the name is turned into "R,G,B" the count is always 2, so the RGB branch
                ' below always runs.
                countC = VELVODOR_String_CountOccurrences(inpString, ",", CompareMethod.Binary)
            End If


            '---->  Value is RGB
            '-------------------------------------------------------------------
            '       There were 2 commas entered - RGB needs conversion.
            '-------------------------------------------------------------------
            If countC = 2 Then
                '---->  Get the three values
                '-------------------------------------------------------------------
                ReDim arrC(0)
                arrC = Split(inpString, ",")

                For X0 As Integer = 0 To arrC.Length - 1
                    arrC(X0) = Trim(arrC(X0))
                Next


                ' Val returns 0 for text that is not a number, so a blank or bad part counts as 0.
                oRVal = Val(arrC(0))
                oGVal = Val(arrC(1))
                oBVal = Val(arrC(2))

                '---->  Convert (Already Gray)
                '-------------------------------------------------------------------
                If oRVal = oGVal And oGVal = oBVal Then

                    rKVal = (255 - oRVal)
                    retString = "0,0,0," & rKVal

                    '---->  Return the color as is (RGB required)
                    '-------------------------------------------------------------------
                ElseIf onlyGRAY = True Then

                    ' With onlyGRAY, a non-gray colour is returned as the original RGB string,
                    ' untrimmed.
                    retString = inpString

                    '---->  Convert RGB to CMYK
                    '-------------------------------------------------------------------
                Else
                    Call Color_RGB_2_CMYK(oRVal, oGVal, oBVal, rCVal, rMVal, rYVal, rKVal)
                    retString = rCVal & "," & rMVal & "," & rYVal & "," & rKVal
                End If

            Else
                retString = inpString

            End If

        End If


        VELVODOR_String_SwitchColorStringToCMYK = retString
        Exit Function

    End Function

    ''' <summary>
    ''' Subtractive conversion in 0-255 units. Each inverse is 255 minus the channel, K is the
    ''' smallest inverse, and C, M and Y are their inverses minus K. For example, 100,150,200 gives
    ''' inverses 155,105,55, so K=55 and the result is 100,50,0,55. For 255,128,0 the result is
    ''' 0,127,255,0.
    ''' </summary>
    Private Sub Color_RGB_2_CMYK(ByVal rVal As Integer, ByVal gVal As Integer, ByVal bVal As Integer, _
                                 ByRef retCval As Integer, ByRef retMval As Integer, _
                                 ByRef retYval As Integer, ByRef retKval As Integer)

        Dim tK As Integer       ';temp K
        Dim tKA As Integer      ';temp C
        Dim tKB As Integer      ';temp M
        Dim tKC As Integer      ';temp Y

        'Formula is 255 minus RGB value for CMYK
        '   K is the minimum of the 255-RGB values
        '------------------------------------------------
        tKA = (255 - rVal)    'Cyan 255 minus val
        tKB = (255 - gVal)    'Magenta
        tKC = (255 - bVal)    'Yellow

        '   K should be min
        '------------------------------------
        tK = Min(tKA, tKB)
        tK = Min(tK, tKC)

        retCval = CInt(tKA - tK)
        retMval = CInt(tKB - tK)
        retYval = CInt(tKC - tK)
        retKval = CInt(tK)

    End Sub

    ''' <summary>
    ''' Reads one PARAGRAPH node. Child names are upper-cased. Values are stripped and upper-cased
    ''' except STRING and PRESTEXT, which keep case, spacing and line breaks. Unknown children are
    ''' ignored and repeated ones overwrite, except TABS, which appends.
    ''' </summary>
    Private Sub JDXstream_ToJDXobj_ReadDoc_Page_TextBox_Paragraph(ByRef paraXMLsubNode As System.Xml.XmlNode, ByRef x2aParagraph As VELVODOR_Paragraph, _
                                                                  ByRef replaceVarNames() As String, ByRef replaceVarValues() As String, ByVal replaceVarCount As Integer, _
                                                                  ByRef x2aTextBox As VELVODOR_Textbox)

        'Process individual Text Box Paragraphs
        ';This routine will handle a large amount of indivdual information
        ';so a dedicated Parser is called for sub-items in a Textbox group
        '-----------------------------------------------------------------------
        Dim ChildNode As System.Xml.XmlNode

        Dim arrTabs() As String
        Dim tmpI As Integer

        Dim stmpItem As String      ';localized sub key
        Dim stmpValue As String     ';localized sub value


        If paraXMLsubNode.HasChildNodes Then

            stmpItem = ""
            stmpValue = ""


            '------------------------------------------------------------------------------------------
            For Each ChildNode In paraXMLsubNode.ChildNodes

                '----> Set a reference to the Name and Value of the subNode 
                '----------------------------------------------------
                stmpItem = ChildNode.Name
                stmpItem = UCase$(VELVODOR_String_CleanSimpleXMLtext(stmpItem))

                stmpValue = ChildNode.InnerText


                '---->  Cleanup upper/lowercase if not a backslash string
                '-----------------------------------------------------
                If stmpItem <> "STRING" AndAlso stmpItem <> "PRESTEXT" Then
                    stmpValue = UCase$(VELVODOR_String_CleanSimpleXMLtext(stmpValue))
                End If

                ' Variables are replaced after upper-casing, so replacement values keep their own
                ' case.
                stmpValue = VELVODOR_String_ReplaceVars(stmpValue, replaceVarNames, replaceVarValues, replaceVarCount)

                '
                Select Case stmpItem

                    Case "COLOR"
                        x2aParagraph.textColor = stmpValue

                    Case "CODEDFONTNAME"
                        x2aParagraph.textCodedFontName = stmpValue

                    ' The value is already upper-cased here; "F" is stored as "J".
                    Case "ALIGNMENT"                            'In VELVODOR parm ALIGNMENT equals AFP JUSTIFY
                        x2aParagraph.paraAlignment = stmpValue
                        If UCase$(x2aParagraph.paraAlignment) = "F" Then
                            x2aParagraph.paraAlignment = "J"    'Legacy support for older VELVODOR versions
                        End If


                    ' A paragraph's WRAPWIDTH sets the width of the whole textbox; the last one
                    ' read wins.
                    Case "WRAPWIDTH"
                        x2aTextBox.tboxWrapWidth_Inches = stmpValue

                    Case "LINESPACING"
                        x2aParagraph.paraLineSpacing_Inches = stmpValue

                    Case "PARASPACING"
                        x2aParagraph.paraSpacingA_Inches = stmpValue

                    Case "PARASPACINGB"
                        x2aParagraph.paraSpacingB_Inches = stmpValue

                    Case "STRING"
                        stmpValue = VELVODOR_String_ReplaceBackSlashCodes(stmpValue)
                        x2aParagraph.textString = stmpValue

                    Case "PRESTEXT"

                        'PresText text uses a surrounding <![CDATA[stuff goes here]]> wrapper for
                        ';escaping reverse slash control characters.  (e.g.  \r for Red)
                        stmpValue = VELVODOR_String_ReplaceBackSlashCodes(stmpValue)
                        x2aParagraph.presText = stmpValue

                    Case "INDENTL"
                        x2aParagraph.paraIndentL_Inches = stmpValue

                    Case "INDENTR"
                        x2aParagraph.paraIndentR_Inches = stmpValue

                    Case "INDENTFL"
                        x2aParagraph.paraIndentFL_Inches = stmpValue

                    Case "INDENTH"

                        x2aParagraph.paraIndentH_Inches = stmpValue

                    Case "TABS"
                        ' Format is "pos,align|pos,align". An entry with no comma is skipped. The
                        ' position is the leading number and the alignment is all text after the
                        ' first comma, e.g. "1.5,L" gives 1.5 and "L".
                        arrTabs = Split(stmpValue, "|")


                        For X0 As Integer = 0 To arrTabs.Length - 1
                            arrTabs(X0) = Trim(arrTabs(X0))

                            tmpI = InStr(1, arrTabs(X0), ",")

                            If tmpI <> 0 Then
                                ' Tabs are appended, so several TABS elements in one paragraph
                                ' accumulate.
                                ReDim Preserve x2aParagraph.paraTabs(x2aParagraph.paraTabCount)
                                x2aParagraph.paraTabs(x2aParagraph.paraTabCount).tabPos_Inches = Val(arrTabs(X0))
                                x2aParagraph.paraTabs(x2aParagraph.paraTabCount).tabAlignment = Mid(arrTabs(X0), tmpI + 1)
                                x2aParagraph.paraTabCount = x2aParagraph.paraTabCount + 1
                            End If

                        Next

                End Select

            Next

        End If

    End Sub

    ''' <summary>
    ''' Reads one textbox node. Each PARAGRAPH child is parsed into a fresh holder and appended in
    ''' document order; unknown children are ignored.
    ''' </summary>
    Private Sub JDXstream_ToJDXobj_ReadDoc_Page_TextBox(ByRef textXMLnode As System.Xml.XmlNode, ByRef x2aTextBox As VELVODOR_Textbox, _
                                                         ByRef replaceVarNames() As String, ByRef replaceVarValues() As String, ByVal replaceVarCount As Integer, _
                                                         ByRef x2aPage As VELVODOR_Page)

        'Process individual Text Box objects
        ';This routine will handle a large amount of indivdual information
        ';so a dedicated Parser is called for sub-items in a Textbox group
        '---------------------------------------------------------------------------------------------
        Dim tAP As VELVODOR_Paragraph = Nothing        'Temp holder var
        Dim ChildNode As System.Xml.XmlNode

        Dim stmpItem As String      ';localized sub key
        Dim stmpValue As String     ';localized sub value


        If textXMLnode.HasChildNodes Then

            stmpItem = ""
            stmpValue = ""


            '------------------------------------------------------------------------------------------
            For Each ChildNode In textXMLnode.ChildNodes

                '----> Set a reference to the Name and Value of the subNode 
                '----------------------------------------------------
                stmpItem = ChildNode.Name
                stmpItem = UCase$(VELVODOR_String_CleanSimpleXMLtext(stmpItem))

                stmpValue = ChildNode.InnerText

                '---->  Cleanup upper/lowercase if not a backslash string
                '-----------------------------------------------------
                If stmpItem <> "STRING" AndAlso stmpItem <> "PRESTEXT" Then
                    stmpValue = UCase$(VELVODOR_String_CleanSimpleXMLtext(stmpValue))
                End If


                stmpValue = VELVODOR_String_ReplaceVars(stmpValue, replaceVarNames, replaceVarValues, replaceVarCount)

                '
                Select Case stmpItem

                    Case "POSX"
                        x2aTextBox.tboxX_Inches = stmpValue

                    Case "POSY"
                        x2aTextBox.tboxY_Inches = stmpValue

                    Case "WRAPWIDTH"
                        x2aTextBox.tboxWrapWidth_Inches = stmpValue

                    Case "FILLCOLOR"
                        x2aTextBox.tboxFillColor = stmpValue

                        '--------------------------------------------------------------------------------------
                    Case "PARAGRAPH"

                        'Prep the temp Paragraph Holder
                        '------------------------------------------------------------------
                        tAP = New VELVODOR_Paragraph

                        '---->  Parse Paragraph content into a temp holder
                        '------------------------------------------------------------------
                        Call JDXstream_ToJDXobj_ReadDoc_Page_TextBox_Paragraph(ChildNode, tAP, replaceVarNames, replaceVarValues, replaceVarCount, x2aTextBox)

                        '---->  Redim a new elem in Page
                        '------------------------------------------------------------------
                        ReDim Preserve x2aTextBox.tboxParagraphs(x2aTextBox.tboxParagraphCount)
                        ' tboxParagraphCount is the number of used entries; the array is grown one
                        ' element per paragraph.
                        x2aTextBox.tboxParagraphs(x2aTextBox.tboxParagraphCount) = tAP
                        x2aTextBox.tboxParagraphCount = x2aTextBox.tboxParagraphCount + 1

                End Select

            Next

        End If


    End Sub


    ''' <summary>
    ''' Keeps a file-wide list of distinct medium map names in first-seen order and always sets the
    ''' page's own name. Names are compared whole with =, and an empty name is stored like any
    ''' other.
    ''' </summary>
    Private Sub JDXstream_ToJDXobj_ReadDoc_Page_SetMediumMap(ByRef x2aPage As VELVODOR_Page, ByVal mmapName As String)


        'Adds a page level MediumMap Name to the collection (global) if it
        'doesnt already exist.  If it already exists just sets the page
        'medium map name
        ';Calls at the end of the document should write the medium map names that are 
        'collected with this sub.
        '-----------------------------------------------------------------------
        Dim exists As Integer            'Temp IDX
        Dim i As Integer
        '-----------------------------------------------------------------------

        x2aPage.pageMediumMap = mmapName

        '---->  Check the collection of MediumMaps - update if available
        '-----------------------------------------------------------------------
        exists = -1
        ' The list may be empty; with count 0 the loop does not run and the name is added.
        For i = 0 To XMLtoAFP_FileMediumMapCount - 1
            If XMLtoAFP_FileMediumMaps(i) = x2aPage.pageMediumMap Then
                exists = i
                Exit For
            End If
        Next

        '---->  Add the page level Medium Map if it doesnt exist in the collection
        '-----------------------------------------------------------------------
        If exists = -1 Then
            ReDim Preserve XMLtoAFP_FileMediumMaps(XMLtoAFP_FileMediumMapCount)
            XMLtoAFP_FileMediumMaps(XMLtoAFP_FileMediumMapCount) = x2aPage.pageMediumMap
            XMLtoAFP_FileMediumMapCount = XMLtoAFP_FileMediumMapCount + 1
        End If

        '---->  Save the mediummap name for the new page we're building
        '-----------------------------------------------------------------------
        x2aPage.pageMediumMap = mmapName

    End Sub
End Class
