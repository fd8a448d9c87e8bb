Option Strict Off
Option Explicit On

Imports VB = Microsoft.VisualBasic

Partial Friend Class clsConvert_AFP2DC

    ' rotate the position to get the appropriate X/Y position offset
    Private Sub AFP2DC_GetXYfromIB(ByVal coordinateIL As Double, ByVal coordinateBL As Double, ByVal RotationIL As Integer, ByVal RotationBL As Integer, ByVal pageWidth As Integer, ByVal pageHeight As Integer, ByRef coordinateX As Double, ByRef coordinateY As Double)
        ' Only the paired rotations below are mapped. Any other pairing with a listed inline
        ' rotation leaves coordinateX and coordinateY as the caller passed them. Example: inline
        ' 0, baseline 270, page height 1000 and a baseline value of 200 give X = inline and Y =
        ' 800.
        Select Case RotationIL
            ' With inline rotation 0 the inline value always becomes X. Baseline 90 passes the
            ' baseline value straight to Y, while baseline 270 counts Y up from the page bottom.
            Case 0
                If RotationBL = 90 Then
                    coordinateX = coordinateIL
                    coordinateY = coordinateBL

                ElseIf RotationBL = 270 Then
                    coordinateX = coordinateIL
                    coordinateY = pageHeight - coordinateBL

                End If
            ' Inline 90 swaps the axes: the inline value becomes Y and the baseline value drives
            ' X. Baseline 180 counts X back from the right edge, so width 800 and baseline 150
            ' give X = 650, while baseline 0 gives X = 150.
            Case 90
                If RotationBL = 180 Then
                    coordinateX = pageWidth - coordinateBL
                    coordinateY = coordinateIL
                ElseIf RotationBL = 0 Then
                    coordinateX = coordinateBL
                    coordinateY = coordinateIL
                End If
            ' Inline 180 always mirrors X from the right edge, so width 800 and inline 100 give X
            ' = 700. Baseline 270 also mirrors Y from the bottom, and baseline 90 keeps the
            ' baseline value as Y.
            Case 180
                If RotationBL = 270 Then
                    coordinateX = pageWidth - coordinateIL
                    coordinateY = pageHeight - coordinateBL
                ElseIf RotationBL = 90 Then
                    coordinateX = pageWidth - coordinateIL
                    coordinateY = coordinateBL
                End If
            ' Inline 270 always counts Y from the bottom using the inline value, so height 1000
            ' and inline 300 give Y = 700. X is the baseline value for baseline 0, or the page
            ' width minus it for baseline 180.
            Case 270
                If RotationBL = 0 Then
                    coordinateX = coordinateBL
                    coordinateY = pageHeight - coordinateIL
                ElseIf RotationBL = 180 Then
                    coordinateX = pageWidth - coordinateBL
                    coordinateY = pageHeight - coordinateIL
                End If
            ' An inline rotation other than 0, 90, 180 or 270 uses the inline and baseline values
            ' unchanged as X and Y.
            Case Else
                coordinateX = coordinateIL
                coordinateY = coordinateBL
        End Select

    End Sub
    ''' <summary>
    ''' The body is empty, so a call returns at once without reading the file name, offset or font
    ''' number and without changing any field.
    ''' </summary>
    Private Sub AFP2DC_GetAFPfont_InstallOutline(ByVal outlineFileName As String, ByVal outlineOffset As Long, ByVal fNum As Integer)

    End Sub
    Private Sub AFP2DC_UnloadOutlines()
        ' Deletes all of the temp files asociated with installed outlines,
        '  and removes the outlines from the sytem. Along the way it also
        '  deletes the variable array info. for the outline file listing.

        Dim idx As Integer
        Dim pathname As String
        Dim pfaName As String
        Dim goodUninstall As Boolean

        ' Unload the fonts from the system, and delete associated files
        pathname = System.IO.Path.GetTempPath
        ' Makes sure the temp path ends in a backslash so the file names below join onto it.
        If VB.Right(pathname, 1) <> "\" Then pathname = pathname & "\"
        pfaName = ""
        goodUninstall = True
        ' AFPread_RES_OutlineCount bounds the loop, so only that many leading entries of
        ' AFPread_RES_OutlinesLoaded are used. With a count of zero or less the body never runs,
        ' and only the reset below takes effect.
        For idx = 0 To AFPread_RES_OutlineCount - 1
            ' The name includes the current process ID, so only files carrying this process's name
            ' pattern are touched.
            pfaName = "AFPvwr_" & System.Diagnostics.Process.GetCurrentProcess.Id & "_" & AFPread_RES_OutlinesLoaded(idx)
            ' Both files are deleted only when the uninstall succeeds. After a failed uninstall
            ' they stay on disk, and the next entry is still tried.
            goodUninstall = modPFA.PFM_UninstallFontFilePrivate(pathname & pfaName & ".pfm", pathname & pfaName & ".pfb")
            If goodUninstall = True Then
                modFileAPI.File_Delete(pathname & pfaName & ".pfm")
                modFileAPI.File_Delete(pathname & pfaName & ".pfb")
            End If
        Next idx

        ' Reset the variable array info
        ReDim AFPread_RES_OutlinesLoaded(0)
        ' The ReDim above leaves one empty slot at index 0, so the array is never Nothing
        ' afterwards. The zero count is what marks it as holding no outline, so the two must be
        ' reset together for the loop above to behave on a later call.
        AFPread_RES_OutlineCount = 0
    End Sub

    ''' <summary>
    ''' Every field is a value type or a String, so assigning this structure to another variable
    ''' gives an independent copy, and later changes to one do not reach the other.
    ''' </summary>
    Private Structure AFP2DC_FileState
        Public afpFileName As String
        Public afpFileSize As Long
        Public afpFileNumber As Integer
        Public spotBrown As System.Drawing.Color
        Public lndOffsetX As Integer
        Public lndOffsetY As Integer
    End Structure

    ''' <summary>
    ''' Keeps window bounds and resolution, the current position, arc end points, foreground and
    ''' background mix types per primitive kind, and character, line, marker and pattern settings.
    ''' None of its fields is an array, so a copy of the structure is a full snapshot that can be
    ''' saved and restored as a unit.
    ''' </summary>
    Private Structure AFP2DC_GOCAstate
        Public winLeft As Integer
        Public winRight As Integer
        Public winTop As Integer
        Public winBottom As Integer
        Public winDPIx As Integer
        Public winDPIy As Integer
        Public winCurrPosX As Integer
        Public winCurrPosY As Integer
        Public arcEndMajorX As Integer
        Public arcEndMajorY As Integer
        Public arcEndMinorX As Integer
        Public arcEndMinorY As Integer
        Public MixTypeCharFG As Integer
        Public MixTypeImageFG As Integer
        Public MixTypeMarkerFG As Integer
        Public MixTypePatternFG As Integer
        Public MixTypeCharBG As Integer
        Public MixTypeImageBG As Integer
        Public MixTypeMarkerBG As Integer
        Public MixTypePatternBG As Integer
        Public charAngleX As Integer
        Public charAngleY As Integer
        ''' <summary>
        ''' Character cell sizes are Double, unlike the Integer marker cell sizes below, so
        ''' fractional character cell values are kept without rounding.
        ''' </summary>
        Public charCellWidth As Double
        Public charCellHeight As Double
        Public charDirection As Integer
        Public charPrecision As Integer
        Public charCharacterSet As Integer
        Public charShearDivisor As Integer
        Public charShearDividend As Integer
        Public currColor As Integer
        Public currAreaActive As Boolean
        Public currAreaDrawBorder As Boolean
        Public currAreaFillInside As Boolean
        Public currImageActive As Boolean
        Public imgWidth As Integer
        Public imgHeight As Integer
        Public imgCurrPosY As Integer
        Public imgOriginX As Integer
        Public imgOriginY As Integer
        Public lineWidth As Double
        Public lineType As Integer
        Public markCellWidth As Integer
        Public markCellHeight As Integer
        Public markPrecision As Integer
        Public markMarkerSet As Integer
        Public markSymbol As Integer
        Public patPatternSet As Integer
        Public patSymbol As Integer
        Public patHatch As Integer
    End Structure

    ''' <summary>
    ''' The two arrays are references. Copying the structure therefore shares them, and element
    ''' changes made through one copy are seen through the other until one of them is ReDim'd. In a
    ''' new instance both arrays are Nothing until they are sized, and each array has its own count
    ''' field rather than relying on its length.
    ''' </summary>
    Private Structure AFP2DC_ImageState
        Public ImageWidth As Integer
        Public ImageHeight As Integer
        Public imageDPIx As Integer
        Public imageDPIy As Integer
        Public OutputWidth As Integer
        Public OutputHeight As Integer
        Public Xposition As Integer
        Public Yposition As Integer
        Public EncodingType As Integer
        Public ColorRGB As Integer
        Public DataOffsetArray() As Long
        Public DataOffsetCount As Integer
        Public DataSizeArray() As Integer
        Public DataSizeCount As Integer
    End Structure

    ''' <summary>
    ''' ILposition, BLposition, ILRotation and BLrotation have the types AFP2DC_GetXYfromIB takes
    ''' for its inline and baseline values and rotations. Underline and overstrike each carry the
    ''' same set of four flags.
    ''' </summary>
    Private Structure AFP2DC_PTOCAstate
        Public SupressionEnabled As Boolean
        Public tempBLoffset As Integer
        Public ILposition As Double
        Public BLposition As Double
        Public ILRotation As Integer
        Public BLrotation As Integer
        Public ILmargin As Integer
        Public BLincrement As Integer
        Public FontNumber As Integer
        Public ColorRGB As Integer
        Public VarSpaceInc As Integer
        Public CharIncAdjust As Integer
        Public UL_Enabled As Boolean
        Public UL_BypassRMI As Boolean
        Public UL_BypassAMI As Boolean
        Public UL_BypassSpace As Boolean
        Public OS_Enabled As Boolean
        Public OS_BypassRMI As Boolean
        Public OS_BypassAMI As Boolean
        Public OS_BypassSpace As Boolean
        Public OS_CharVal As Integer
        Public LND_OffsetIL As Integer
        Public LND_OffsetBL As Integer
        Public LND_OrientIL As Integer
        Public LND_OrientBL As Integer
    End Structure

    ''' <summary>
    ''' pageWidth and pageHeight are Integer, the types AFP2DC_GetXYfromIB takes for the page
    ''' extent. The three MCF string arrays are shared between copies of the structure, each has its
    ''' own count, and all three are Nothing in a new instance until they are sized.
    ''' </summary>
    Private Structure AFP2DC_PageState
        Public pageWidth As Integer
        Public pageHeight As Integer
        Public PageDPIx As Integer
        Public PageDPIy As Integer
        Public Xposition As Integer
        Public Yposition As Integer
        Public MCF_CFarray() As String
        Public MCF_CFcount As Integer
        Public MCF_CParray() As String
        Public MCF_CPcount As Integer
        Public MCF_CSarray() As String
        Public MCF_CScount As Integer
    End Structure

    ''' <summary>
    ''' Holds per-character spacing, baseline offset, increment, raster offset and size, name,
    ''' ascender, descender and draw bytes with their count. Offset is Long, so it can hold values
    ''' beyond Integer range.
    ''' </summary>
    Private Structure AFPchar
        Public aSpace As Integer
        Public bSpace As Integer
        Public cSpace As Integer
        Public BLoffset As Integer
        Public Increment As Integer
        Public Offset As Long
        Public BitsPerRow As Integer
        Public NumRows As Integer
        Public NumCols As Integer
        Public CharName As String
        Public Ascender As Integer
        Public Descender As Integer
        Public drawBytes As String
        Public drawByteCount As Integer
        Public cpIndex As Integer
    End Structure

    ''' <summary>
    ''' Chars and FNGoffsets are arrays, so assigning an AFPfont to another variable shares them,
    ''' while the scalar and string fields are copied independently.
    ''' </summary>
    Private Structure AFPfont
        Public internalID As String
        Public fntFontName As String
        Public TypeFaceName As String
        Public CF_FileName As String
        Public CP_FileName As String
        Public CS_FileName As String
        ''' <summary>
        ''' AFPchar is a structure, so reading Chars(i) into a variable gives a copy. A change must
        ''' be made through the indexed element or assigned back to it, or it is lost.
        ''' </summary>
        Public Chars() As AFPchar
        Public CharRotation As Integer
        Public DefaultCharVal As Integer
        Public SpaceCharVal As Integer
        Public SpaceCharInc As Integer
        Public ULpos As Integer
        Public ULwidth As Double
        Public dpiX As Integer
        Public dpiY As Integer
        Public MaxW As Integer
        Public MaxH As Integer
        Public fntTechnology As Byte
        Public NominalVSize As Single
        ''' <summary>
        ''' Under Option Strict Off, a Double or Single assigned to these Integer fields is
        ''' converted implicitly with banker's rounding, so 10.5 stores 10 and 11.5 stores 12.
        ''' </summary>
        Public outlineVSize As Integer
        Public outlineHScale As Integer
        Public FNGoffsets() As Integer
        Public FNGoffsetCount As Integer
        Public mcfOutlinePointSize As Double
        Public outlineInstalledName As String
        Public outlineInstalledFileName As String
    End Structure

End Class
