' Measures the printable extent of AFP containers: a medium map, a page segment, an overlay or an
' IM image, each read from a byte offset in an AFP file. Each reader walks the structured fields
' one after another, using the length that AFPfile_ReadField returns, until it reaches its End
' field or a Begin Page. Along the way it hands embedded image, graphics and bar code objects to
' their own extent readers and keeps the widest and tallest result. When the caller passes an
' already open file number, nested readers reuse that handle and leave it open. Only a handle the
' reader opens itself is closed at the end. AFPread_GetObjectDimensions picks the right reader
' from the field ID at an offset, and the two last-field helpers find the final field of a file.
Option Strict Off
Option Explicit On

Imports VB = Microsoft.VisualBasic
Imports System.IO
Imports Microsoft.VisualBasic.Compatibility
Partial Friend Class clsAFP

    ''' <summary>
    ''' Field identifiers compared with the fieldID that AFPfile_ReadField reports. They are used
    ''' only as Select Case keys, so each value must match exactly what the reader decodes from a
    ''' field header.
    ''' </summary>
    Public Const AFP_BII As Integer = 13871227
    Public Const AFP_IOC As Integer = 13870971
    Public Const AFP_IID As Integer = 13870715
    Public Const AFP_ICP As Integer = 13872251
    Public Const AFP_EII As Integer = 13871483
    Public Const AFP_BMM As Integer = 13871308
    Public Const AFP_PGP1 As Integer = 13872303
    Public Const AFP_EMM As Integer = 13871564
    Public Const AFP_BBC As Integer = 13871339
    Public Const AFP_IEL As Integer = 13873831
    Public Const AFP_MMO As Integer = 13873631


    '************************************************************************************
    '*** INDEXING-SEARCHING-READING PROCEDURES ******************************************
    '************************************************************************************

#Region "INDEXING_READING_FUNCTIONS"


#Region "READ_BMM"

    ''' <summary>
    ''' Scans a medium map from bmmOffset and returns its name, page position and the largest extent
    ''' of the overlays and images it places. For an MMC field, bpgPageNum picks which one is
    ''' decoded, counting from 1, and 0 means the first. ExternalResourcePaths is passed on to the
    ''' overlay reader. Returns True when the scan finishes and False when the file could not be
    ''' opened or sized.
    ''' </summary>
    Public Overloads Function AFPread_GetObjectExtents_BMM(ByVal afpFileName As String, ByVal bmmOffset As Long, ByVal bpgPageNum As Integer, ByRef bmmWidth As Integer, ByRef bmmHeight As Integer, ByRef bmmDPIx As Integer, ByRef bmmDPIy As Integer, ByRef bmmPageOffsetX As Integer, ByRef bmmPageOffsetY As Integer, ByRef bmmExtentBYTES As Integer, ByRef bmmName As String, ByVal ExternalResourcePaths As String, Optional ByVal openFileNumber As Integer = -1) As Boolean
        '--- reads the object extents of the medium map for the given page (first page when bpgPageNum = 0)

        bmmWidth = 0
        ' Every output is reset first, so a scan that finds nothing returns zeros and an empty
        ' name rather than the caller's old values.
        bmmHeight = 0
        bmmDPIx = 0
        bmmDPIy = 0
        bmmPageOffsetX = 0
        bmmPageOffsetY = 0
        bmmName = ""
        bmmExtentBYTES = 0

        '--- open AFP file
        Dim fn As Integer
        ' A caller-supplied handle (1 or more) is reused and never closed here, so nested readers
        ' can share one open file. Otherwise the file is opened here and closed before returning.
        On Error GoTo L0
        If (openFileNumber < 1) Then
            FileNum_OpenBINARY_ReadOnly(afpFileName, fn)
        Else
            fn = openFileNumber
        End If
        Dim FileLen As Long
        FileLen = FileNum_GetFileSize(fn)
        ' Error trapping covers only the open and the size query. From here on, a runtime error
        ' goes to the caller instead of reaching L0.
        On Error GoTo 0

        '--- find objects decoding information
        Dim MaxBMMtopRESwidth As Integer
        Dim MaxBMMtopRESheight As Integer
        Dim MaxBMMtopRESdpix As Integer
        Dim MaxBMMtopRESdpiy As Integer

        Dim fieldLEN As Integer
        Dim fieldID As Integer
        Dim anyFieldOffset As Long

        Dim aByte() As Byte
        Dim mmcName As String
        Dim resFileNum As Integer
        Dim bOK As Boolean
        Dim Rwidth As Integer
        Dim Rheight As Integer
        Dim Rdpix As Integer
        Dim Rdpiy As Integer
        Dim Roffx As Integer
        Dim Roffy As Integer

        Dim setmm As Integer
        Dim mccnt As Integer
        Dim mmcPageMap() As Integer
        Dim numMMC As Integer
        Dim numMMO As Integer
        Dim mmo(0) As String
        Dim sfName As String
        Dim sfOffset As Long

        '--- set return variables for BMM Object Extent
        anyFieldOffset = bmmOffset
        ' The running maximum starts at width 0 and resolution 1, so the first comparison divides
        ' by 1 and any object with a positive extent replaces it.
        MaxBMMtopRESwidth = 0
        MaxBMMtopRESheight = 0
        MaxBMMtopRESdpix = 1
        MaxBMMtopRESdpiy = 1
        ' mccnt counts MMC fields in stream order so that the one matching bpgPageNum can be
        ' picked out.
        mccnt = 0
        ReDim mmcPageMap(0)
        mmcName = ""
        sfName = ""

        ' Each field's length moves the offset to the next field header. A length below 1 ends the
        ' loop so that it cannot spin on one offset.
        Do Until (anyFieldOffset >= FileLen)
            '--- read data object header
            AFPfile_ReadField("", anyFieldOffset, fieldID, fieldLEN, fn)
            If fieldLEN < 1 Then Exit Do
            ' The field's length is added before its type is tested, so the terminating End Medium
            ' Map or Begin Page field is counted in the returned byte extent too.
            bmmExtentBYTES = bmmExtentBYTES + fieldLEN

            Select Case fieldID
                Case AFP_EMM    '.... End Medium Map
                    '--- STOP looking for BMM
                    Exit Do

                ' The raw field bytes are read whole and decoded to a name, which is then
                ' converted from EBCDIC to ASCII for the caller.
                Case AFP_BMM    '.... Begin Medium Map
                    '--- save BMM Name to variable that is returned as output
                    ReDim aByte(fieldLEN - 1)
                    FileNum_Binary_GetBytes(fn, anyFieldOffset, -1, aByte)
                    AFP_GetBMMinfo_Bytes(aByte, bmmName)
                    bmmName = AFP_ebcdic2ascii_String(bmmName)

                ' bpgPageNum is passed to the PGP decoder to choose which page position entry
                ' supplies the returned page offsets.
                Case AFP_PGP    '.... Page Position
                    ReDim aByte(fieldLEN - 1)
                    FileNum_Binary_GetBytes(fn, anyFieldOffset, -1, aByte)
                    AFP_GetPGPinfo_ByRGindex_Bytes(aByte, fieldLEN, bpgPageNum, Roffx, Roffy, 0, 0, False)
                    bmmPageOffsetX = Roffx
                    bmmPageOffsetY = Roffy

                Case AFP_PGP1
                    ReDim aByte(fieldLEN - 1)
                    FileNum_Binary_GetBytes(fn, anyFieldOffset, -1, aByte)
                    AFP_GetPGP1info_Bytes(aByte, Roffx, Roffy)

                Case AFP_MDD    '.... Medium Descriptor
                    ReDim aByte(fieldLEN - 1)
                    FileNum_Binary_GetBytes(fn, anyFieldOffset, -1, aByte)
                    AFP_GetMDDinfo_Bytes(aByte, fieldLEN, Rdpix, Rdpiy, Rwidth, Rheight, 0)

                ' Fills mmo with the names of the mapped overlays. The MMC branch looks these
                ' names up by index, so an MMO must come before the MMC in the stream for them to
                ' resolve.
                Case AFP_MMO    '.... Map Medium Overlay
                    ReDim aByte(fieldLEN - 1)
                    FileNum_Binary_GetBytes(fn, anyFieldOffset, -1, aByte)
                    AFP_GetMMOinfo_Bytes(aByte, fieldLEN, mmo, numMMO)

                ' Only the MMC whose ordinal equals bpgPageNum is decoded. With bpgPageNum = 0,
                ' the first MMC (mccnt = 1) is used. mmcPageMap then holds numMMC indexes into the
                ' mmo overlay names.
                Case AFP_MMC    '.... Medium Modification Control
                    ReDim aByte(fieldLEN - 1)
                    mccnt = mccnt + 1
                    If (bpgPageNum = mccnt) Or (bpgPageNum = 0 And mccnt = 1) Then
                        FileNum_Binary_GetBytes(fn, anyFieldOffset, -1, aByte)
                        AFP_GetMMCinfo_Bytes(aByte, fieldLEN, False, 0, 0, 0, 0, mmcPageMap, numMMC, 0)
                        For setmm = 0 To numMMC - 1
                            mmcName = mmo(mmcPageMap(setmm))
                            ' Looks up where the named overlay resource is stored. sfName receives
                            ' the file that holds it and sfOffset its position. An sfOffset of 0
                            ' or less means it was not found, and that overlay is skipped.
                            bOK = AFPread_GetResourceInfo_EBCDIC(afpFileName, mmcName, sfName, sfOffset, 0, "")
                            If sfOffset > 0 Then
                                ' If the overlay sits in the same AFP file, the open handle is
                                ' shared. Passing -1 makes the overlay reader open sfName itself
                                ' and close it again.
                                If sfName = afpFileName Then
                                    resFileNum = fn
                                Else
                                    resFileNum = -1
                                End If
                                bOK = AFPread_GetObjectExtents_BMO(sfName, sfOffset, Rwidth, Rheight, Rdpix, Rdpiy, 0, "", ExternalResourcePaths, resFileNum)
                                Roffx = 0
                                Roffy = 0

                                ' Extents are compared in physical units, dividing pixels by
                                ' resolution. For example, 2400 wide at 300 dpi is 8.0, which
                                ' beats a stored 1700 at 240 dpi (about 7.08), so width becomes
                                ' 2400 and dpix becomes 300. Objects without a positive resolution
                                ' product are ignored.
                                If Rdpix * Rdpiy > 0 Then
                                    If (Roffx + Rwidth) / Rdpix > MaxBMMtopRESwidth / MaxBMMtopRESdpix Then
                                        MaxBMMtopRESwidth = Rwidth + Roffx
                                        MaxBMMtopRESdpix = Rdpix
                                    End If
                                    If (Rheight + Roffy) / Rdpiy > MaxBMMtopRESheight / MaxBMMtopRESdpiy Then
                                        MaxBMMtopRESheight = Rheight + Roffy
                                        MaxBMMtopRESdpiy = Rdpiy
                                    End If
                                End If
                            End If
                        Next
                    End If

                ' The IM image reader is given the shared handle and the field's own offset, and
                ' it scans forward to that image's End field on its own. The outer loop still
                ' steps over the fields one by one.
                Case AFP_BII    '.... Begin IM Image
                    ReDim aByte(fieldLEN - 1)
                    AFPread_GetObjectExtents_BII(afpFileName, anyFieldOffset, Rwidth, Rheight, Rdpix, Rdpiy, Roffx, Roffy, 0, "", 0, fn)
                    If Rdpix * Rdpiy > 0 Then
                        If (Roffx + Rwidth) / Rdpix > MaxBMMtopRESwidth / MaxBMMtopRESdpix Then
                            MaxBMMtopRESwidth = Rwidth + Roffx
                            MaxBMMtopRESdpix = Rdpix
                        End If
                        If (Rheight + Roffy) / Rdpiy > MaxBMMtopRESheight / MaxBMMtopRESdpiy Then
                            MaxBMMtopRESheight = Rheight + Roffy
                            MaxBMMtopRESdpiy = Rdpiy
                        End If
                    End If

                ' The IOCA image reader takes the same shared handle and feeds the same
                ' physical-size comparison as the IM image above.
                Case AFP_BIM    '.... Begin Image Object (IOCA Image)
                    ReDim aByte(fieldLEN - 1)
                    AFPread_GetObjectExtents_BIM(afpFileName, anyFieldOffset, Rwidth, Rheight, Rdpix, Rdpiy, Roffx, Roffy, 0, 0, 0, 0, 0, "", fn)
                    If Rdpix * Rdpiy > 0 Then
                        If (Roffx + Rwidth) / Rdpix > MaxBMMtopRESwidth / MaxBMMtopRESdpix Then
                            MaxBMMtopRESwidth = Rwidth + Roffx
                            MaxBMMtopRESdpix = Rdpix
                        End If
                        If (Rheight + Roffy) / Rdpiy > MaxBMMtopRESheight / MaxBMMtopRESdpiy Then
                            MaxBMMtopRESheight = Rheight + Roffy
                            MaxBMMtopRESdpiy = Rdpiy
                        End If
                    End If

                ' The graphics reader's extent and offsets feed the same running maximum. Each
                ' axis is kept with the resolution it was measured at.
                Case AFP_BGR    '.... Begin Graphics Data
                    ReDim aByte(fieldLEN - 1)
                    AFPread_GetObjectExtents_BGR(afpFileName, anyFieldOffset, Rwidth, Rheight, Rdpix, Rdpiy, Roffx, Roffy, 0, "", 0, 0, 0, 0, 0, 0, 0, fn)
                    If Rdpix * Rdpiy > 0 Then
                        If (Roffx + Rwidth) / Rdpix > MaxBMMtopRESwidth / MaxBMMtopRESdpix Then
                            MaxBMMtopRESwidth = Rwidth + Roffx
                            MaxBMMtopRESdpix = Rdpix
                        End If
                        If (Rheight + Roffy) / Rdpiy > MaxBMMtopRESheight / MaxBMMtopRESdpiy Then
                            MaxBMMtopRESheight = Rheight + Roffy
                            MaxBMMtopRESdpiy = Rdpiy
                        End If
                    End If

                ' A Begin Page means the map's resources are finished and page data follows, so
                ' the scan stops here.
                Case AFP_BPG    '.... Begin Page
                    '--- beginning of data
                    Exit Do

            End Select

            '--- next object on page:
            anyFieldOffset = anyFieldOffset + fieldLEN
        Loop
        ' Only a handle opened by this call is closed. A caller's handle stays open for further
        ' reads.
        If openFileNumber < 1 Then
            FileNum_Close(fn)
        End If
        '--- set return variables
        bmmWidth = MaxBMMtopRESwidth
        bmmHeight = MaxBMMtopRESheight
        bmmDPIx = MaxBMMtopRESdpix
        bmmDPIy = MaxBMMtopRESdpiy

        AFPread_GetObjectExtents_BMM = True
        Exit Function

' Reached only through a failure while opening or sizing the file. The outputs are cleared, and
' False is returned.
L0:
        bmmWidth = 0
        bmmHeight = 0
        bmmDPIx = 0
        bmmDPIy = 0
        bmmName = ""
        bmmExtentBYTES = 0
        If openFileNumber < 1 Then
            FileNum_Close(fn)
        End If
        AFPread_GetObjectExtents_BMM = False
    End Function

#End Region


#Region "READ_BPS"

    ''' <summary>
    ''' Scans a page segment from bpsOffset, stopping at its End Page Segment or at a Begin Page. It
    ''' returns the segment's name and the largest physical extent of the IM images, IOCA images,
    ''' graphics and bar codes inside it. It follows the same open, reuse and close rules for
    ''' openFileNumber as the medium map reader.
    ''' </summary>
    Public Overloads Function AFPread_GetObjectExtents_BPS(ByVal afpFileName As String, ByVal bpsOffset As Long, ByRef bpsWidth As Integer, ByRef bpsHeight As Integer, ByRef bpsDPIx As Integer, ByRef bpsDPIy As Integer, ByRef bpsExtentBYTES As Integer, ByRef bpsName As String, ByVal ExternalResourcePaths As String, Optional ByVal openFileNumber As Integer = -1) As Boolean
        '--- reads the object extents of a page segment

        bpsWidth = 0
        bpsHeight = 0
        bpsDPIx = 0
        bpsDPIy = 0
        bpsName = ""
        bpsExtentBYTES = 0

        '--- open AFP file
        Dim fn As Integer
        ' Only the open and the size query are guarded. Errors after On Error GoTo 0 go to the
        ' caller.
        On Error GoTo L0
        If (openFileNumber < 1) Then
            FileNum_OpenBINARY_ReadOnly(afpFileName, fn)
        Else
            fn = openFileNumber
        End If
        Dim FileLen As Long
        FileLen = FileNum_GetFileSize(fn)
        On Error GoTo 0

        '--- find objects decoding information
        Dim MaxBPStopRESwidth As Integer
        Dim MaxBPStopRESheight As Integer
        Dim MaxBPStopRESdpix As Integer
        Dim MaxBPStopRESdpiy As Integer

        Dim fieldLEN As Integer
        Dim fieldID As Integer
        Dim anyFieldOffset As Long

        Dim aByte() As Byte
        Dim Rwidth As Integer
        Dim Rheight As Integer
        Dim Rdpix As Integer
        Dim Rdpiy As Integer
        Dim Roffx As Integer
        Dim Roffy As Integer

        '--- set return variables for BPS Object Extent
        anyFieldOffset = bpsOffset
        ' A starting resolution of 1 keeps the first division defined and lets the first measured
        ' object set the maximum.
        MaxBPStopRESwidth = 0
        MaxBPStopRESheight = 0
        MaxBPStopRESdpix = 1
        MaxBPStopRESdpiy = 1
        Do Until anyFieldOffset >= FileLen
            '--- read data object header
            AFPfile_ReadField("", anyFieldOffset, fieldID, fieldLEN, fn)
            ' A zero or negative length would keep the offset in place, so the scan stops there.
            If fieldLEN < 1 Then Exit Do
            ' The counted bytes include the field that ends the scan, because the length is added
            ' before the Select.
            bpsExtentBYTES = bpsExtentBYTES + fieldLEN

            Select Case fieldID
                Case AFP_EPS    '.... End Page Segment
                    '--- stop looking for BPS
                    Exit Do

                ' The segment name comes from the Begin Page Segment field and is converted from
                ' EBCDIC before it is returned.
                Case AFP_BPS    '.... Begin Page Segment
                    ReDim aByte(fieldLEN - 1)
                    FileNum_Binary_GetBytes(fn, anyFieldOffset, -1, aByte)
                    AFP_GetBPSinfo_Bytes(aByte, fieldLEN, bpsName, "", "", "")
                    bpsName = AFP_ebcdic2ascii_String(bpsName)

                Case AFP_BII    '.... Begin IM Image
                    ReDim aByte(fieldLEN - 1)
                    AFPread_GetObjectExtents_BII(afpFileName, anyFieldOffset, Rwidth, Rheight, Rdpix, Rdpiy, Roffx, Roffy, 0, "", 0, fn)
                    If Rdpix * Rdpiy > 0 Then
                        If (Roffx + Rwidth) / Rdpix > MaxBPStopRESwidth / MaxBPStopRESdpix Then
                            MaxBPStopRESwidth = Rwidth + Roffx
                            MaxBPStopRESdpix = Rdpix
                        End If
                        If (Rheight + Roffy) / Rdpiy > MaxBPStopRESheight / MaxBPStopRESdpiy Then
                            MaxBPStopRESheight = Rheight + Roffy
                            MaxBPStopRESdpiy = Rdpiy
                        End If
                    End If

                Case AFP_BIM    '.... Begin Image Object (IOCA Image)
                    ReDim aByte(fieldLEN - 1)
                    AFPread_GetObjectExtents_BIM(afpFileName, anyFieldOffset, Rwidth, Rheight, Rdpix, Rdpiy, Roffx, Roffy, 0, 0, 0, 0, 0, "", fn)
                    If Rdpix * Rdpiy > 0 Then
                        If (Roffx + Rwidth) / Rdpix > MaxBPStopRESwidth / MaxBPStopRESdpix Then
                            MaxBPStopRESwidth = Rwidth + Roffx
                            MaxBPStopRESdpix = Rdpix
                        End If
                        If (Rheight + Roffy) / Rdpiy > MaxBPStopRESheight / MaxBPStopRESdpiy Then
                            MaxBPStopRESheight = Rheight + Roffy
                            MaxBPStopRESdpiy = Rdpiy
                        End If
                    End If

                Case AFP_BGR    '.... Begin Graphics Data
                    ReDim aByte(fieldLEN - 1)
                    AFPread_GetObjectExtents_BGR(afpFileName, anyFieldOffset, Rwidth, Rheight, Rdpix, Rdpiy, Roffx, Roffy, 0, "", 0, 0, 0, 0, 0, 0, 0, fn)
                    If Rdpix * Rdpiy > 0 Then
                        If (Roffx + Rwidth) / Rdpix > MaxBPStopRESwidth / MaxBPStopRESdpix Then
                            MaxBPStopRESwidth = Rwidth + Roffx
                            MaxBPStopRESdpix = Rdpix
                        End If
                        If (Rheight + Roffy) / Rdpiy > MaxBPStopRESheight / MaxBPStopRESdpiy Then
                            MaxBPStopRESheight = Rheight + Roffy
                            MaxBPStopRESdpiy = Rdpiy
                        End If
                    End If

                ' Bar code objects are measured only in page segments. They feed the same
                ' physical-size maximum as the image and graphics objects.
                Case AFP_BBC    '.... Begin Bar Code Object
                    ReDim aByte(fieldLEN - 1)
                    AFPread_GetObjectExtents_BBC(afpFileName, anyFieldOffset, Rwidth, Rheight, Rdpix, Rdpiy, Roffx, Roffy, 0, "", 0, 0, 0, 0, 0, fn)
                    If Rdpix * Rdpiy > 0 Then
                        If (Roffx + Rwidth) / Rdpix > MaxBPStopRESwidth / MaxBPStopRESdpix Then
                            MaxBPStopRESwidth = Rwidth + Roffx
                            MaxBPStopRESdpix = Rdpix
                        End If
                        If (Rheight + Roffy) / Rdpiy > MaxBPStopRESheight / MaxBPStopRESdpiy Then
                            MaxBPStopRESheight = Rheight + Roffy
                            MaxBPStopRESdpiy = Rdpiy
                        End If
                    End If

                ' A Begin Page marks page data, so nothing past it belongs to the segment.
                Case AFP_BPG    '.... Begin Page
                    '--- beginning of data
                    Exit Do

            End Select

            '--- next object on page:
            anyFieldOffset = anyFieldOffset + fieldLEN
        Loop

        ' Closes the file only when this call opened it.
        If openFileNumber < 1 Then
            FileNum_Close(fn)
        End If
        '--- set return variables
        bpsWidth = MaxBPStopRESwidth
        bpsHeight = MaxBPStopRESheight
        bpsDPIx = MaxBPStopRESdpix
        bpsDPIy = MaxBPStopRESdpiy

        AFPread_GetObjectExtents_BPS = True
        Exit Function

' Open or size failure: all outputs are cleared, and False tells the caller that the extents are
' not valid.
L0:
        bpsWidth = 0
        bpsHeight = 0
        bpsDPIx = 0
        bpsDPIy = 0
        bpsName = ""
        bpsExtentBYTES = 0
        If openFileNumber < 1 Then
            FileNum_Close(fn)
        End If
        AFPread_GetObjectExtents_BPS = False
    End Function

#End Region


#Region "READ_BMO"

    ''' <summary>
    ''' Scans an overlay from bmoOffset up to its End Overlay or a Begin Page and returns the
    ''' largest physical extent. It considers the Page Descriptor's declared size and every embedded
    ''' IM image, IOCA image and graphics object. The medium map reader calls this for each overlay
    ''' it maps, passing a shared handle when the overlay lives in the same file.
    ''' </summary>
    Public Overloads Function AFPread_GetObjectExtents_BMO(ByVal afpFileName As String, ByVal bmoOffset As Long, ByRef bmoWidth As Integer, ByRef bmoHeight As Integer, ByRef bmoDPIx As Integer, ByRef bmoDPIy As Integer, ByRef bmoExtentBYTES As Integer, ByRef bmoName As String, ByVal ExternalResourcePaths As String, Optional ByVal openFileNumber As Integer = -1) As Boolean
        '--- reads the object extents of an overlay

        bmoWidth = 0
        bmoHeight = 0
        bmoDPIx = 0
        bmoDPIy = 0
        bmoName = ""
        bmoExtentBYTES = 0

        '--- open AFP file
        Dim fn As Integer
        On Error GoTo L0
        If (openFileNumber < 1) Then
            FileNum_OpenBINARY_ReadOnly(afpFileName, fn)
        Else
            fn = openFileNumber
        End If
        Dim FileLen As Long
        FileLen = FileNum_GetFileSize(fn)
        On Error GoTo 0

        '--- find objects decoding information
        Dim MaxBMOtopRESwidth As Integer
        Dim MaxBMOtopRESheight As Integer
        Dim MaxBMOtopRESdpix As Integer
        Dim MaxBMOtopRESdpiy As Integer

        Dim fieldLEN As Integer
        Dim fieldID As Integer
        Dim anyFieldOffset As Long

        Dim aByte() As Byte
        Dim Rwidth As Integer
        Dim Rheight As Integer
        Dim Rdpix As Integer
        Dim Rdpiy As Integer
        Dim Roffx As Integer
        Dim Roffy As Integer

        '--- set return variables for BMO Object Extent
        anyFieldOffset = bmoOffset
        ' The running maximum starts at 0 over 1, so the first object with a valid resolution
        ' always wins.
        MaxBMOtopRESwidth = 0
        MaxBMOtopRESheight = 0
        MaxBMOtopRESdpix = 1
        MaxBMOtopRESdpiy = 1

        '--- follow field linking to find the BMO data objects and extract BMO data objects
        Do Until anyFieldOffset >= FileLen
            '--- read data object header
            AFPfile_ReadField("", anyFieldOffset, fieldID, fieldLEN, fn)
            If fieldLEN < 1 Then Exit Do
            bmoExtentBYTES = bmoExtentBYTES + fieldLEN

            ' Each field's ID decides its handling. Unlisted fields add their length to the byte
            ' count and are otherwise skipped.
            Select Case fieldID
                Case AFP_EMO    '.... End Overlay
                    '--- stop looking for BMO
                    Exit Do

                ' The overlay's declared page size and resolution count as one more candidate, so
                ' the result is at least the descriptor's size whenever it has a valid resolution.
                Case AFP_PGD    '.... Page Descriptor
                    ReDim aByte(fieldLEN - 1)
                    FileNum_Binary_GetBytes(fn, anyFieldOffset, -1, aByte)
                    AFP_GetPGDinfo_Bytes(aByte, Rwidth, Rheight, Rdpix, Rdpiy)
                    ' For example, a descriptor of 2550 by 3300 at 300 dpi gives 8.5 by 11 in
                    ' physical units. An image must exceed that to change the result.
                    If Rdpix * Rdpiy > 0 Then
                        If (Roffx + Rwidth) / Rdpix > MaxBMOtopRESwidth / MaxBMOtopRESdpix Then
                            MaxBMOtopRESwidth = Rwidth + Roffx
                            MaxBMOtopRESdpix = Rdpix
                        End If
                        If (Rheight + Roffy) / Rdpiy > MaxBMOtopRESheight / MaxBMOtopRESdpiy Then
                            MaxBMOtopRESheight = Rheight + Roffy
                            MaxBMOtopRESdpiy = Rdpiy
                        End If
                    End If

                Case AFP_BII    '.... Begin IM Image
                    ReDim aByte(fieldLEN - 1)
                    AFPread_GetObjectExtents_BII(afpFileName, anyFieldOffset, Rwidth, Rheight, Rdpix, Rdpiy, Roffx, Roffy, 0, "", 0, fn)
                    If Rdpix * Rdpiy > 0 Then
                        If (Roffx + Rwidth) / Rdpix > MaxBMOtopRESwidth / MaxBMOtopRESdpix Then
                            MaxBMOtopRESwidth = Rwidth + Roffx
                            MaxBMOtopRESdpix = Rdpix
                        End If
                        If (Rheight + Roffy) / Rdpiy > MaxBMOtopRESheight / MaxBMOtopRESdpiy Then
                            MaxBMOtopRESheight = Rheight + Roffy
                            MaxBMOtopRESdpiy = Rdpiy
                        End If
                    End If

                Case AFP_BIM    '.... Begin Image Object (IOCA Image)
                    ReDim aByte(fieldLEN - 1)
                    AFPread_GetObjectExtents_BIM(afpFileName, anyFieldOffset, Rwidth, Rheight, Rdpix, Rdpiy, Roffx, Roffy, 0, 0, 0, 0, 0, "", fn)
                    If Rdpix * Rdpiy > 0 Then
                        If (Roffx + Rwidth) / Rdpix > MaxBMOtopRESwidth / MaxBMOtopRESdpix Then
                            MaxBMOtopRESwidth = Rwidth + Roffx
                            MaxBMOtopRESdpix = Rdpix
                        End If
                        If (Rheight + Roffy) / Rdpiy > MaxBMOtopRESheight / MaxBMOtopRESdpiy Then
                            MaxBMOtopRESheight = Rheight + Roffy
                            MaxBMOtopRESdpiy = Rdpiy
                        End If
                    End If

                Case AFP_BGR    '.... Begin Graphics Data
                    ReDim aByte(fieldLEN - 1)
                    AFPread_GetObjectExtents_BGR(afpFileName, anyFieldOffset, Rwidth, Rheight, Rdpix, Rdpiy, Roffx, Roffy, 0, "", 0, 0, 0, 0, 0, 0, 0, fn)
                    If Rdpix * Rdpiy > 0 Then
                        If (Roffx + Rwidth) / Rdpix > MaxBMOtopRESwidth / MaxBMOtopRESdpix Then
                            MaxBMOtopRESwidth = Rwidth + Roffx
                            MaxBMOtopRESdpix = Rdpix
                        End If
                        If (Rheight + Roffy) / Rdpiy > MaxBMOtopRESheight / MaxBMOtopRESdpiy Then
                            MaxBMOtopRESheight = Rheight + Roffy
                            MaxBMOtopRESdpiy = Rdpiy
                        End If
                    End If

                ' A Begin Page ends the overlay's resource area.
                Case AFP_BPG    '.... Begin Page
                    '--- beginning of PAGE data
                    Exit Do

            End Select

            '--- next object on page:
            anyFieldOffset = anyFieldOffset + fieldLEN
        Loop

        ' Only a handle opened by this call is closed.
        If openFileNumber < 1 Then
            FileNum_Close(fn)
        End If
        '--- set returns
        bmoWidth = MaxBMOtopRESwidth
        bmoHeight = MaxBMOtopRESheight
        bmoDPIx = MaxBMOtopRESdpix
        bmoDPIy = MaxBMOtopRESdpiy

        AFPread_GetObjectExtents_BMO = True
        Exit Function

' Reached only through a failure while opening or sizing the file. The outputs are reset, and
' False is returned.
L0:
        bmoWidth = 0
        bmoHeight = 0
        bmoDPIx = 0
        bmoDPIy = 0
        bmoName = ""
        bmoExtentBYTES = 0
        If openFileNumber < 1 Then
            FileNum_Close(fn)
        End If
        AFPread_GetObjectExtents_BMO = False
    End Function

#End Region


    ' goes to file offset objOffset of a specified object and returns its dimensions
    Public Function AFPread_GetObjectDimensions(ByVal afpFileName As String, ByVal objOffset As Long, ByRef objWidth As Integer, ByRef objHeight As Integer, ByRef objDPIx As Integer, ByRef objDPIy As Integer, ByRef objOffsetX As Integer, ByRef objOffsetY As Integer, ByRef objNumBytes As Integer, ByRef objName As String, ByRef objTypeCode As Integer, ByVal ExternalResourcePaths As String, Optional ByVal openFileNumber As Integer = -1) As Boolean
        ' Reads the field header at objOffset and sends the call to the matching extent reader by
        ' field ID. The result only reports whether the ID is one of the handled object types. It
        ' does not report whether the chosen reader succeeded.
        Dim bKnownObject As Boolean = True
        objWidth = 0
        objHeight = 0
        objDPIx = 0
        objDPIy = 0
        objOffsetX = 0
        objOffsetY = 0
        objNumBytes = 0
        objName = ""
        objTypeCode = 0

        '**************************************************
        '*** GET WIDTH/HEIGHT DIMENSIONS OF AN AFP OBJECT *
        '**************************************************
        Dim fieldLEN As Integer
        Dim fieldID As Integer
        Dim success As Boolean
        ' The field read uses the caller's handle when one is given, and the chosen reader then
        ' receives that same handle.
        success = AFPfile_ReadField(afpFileName, objOffset, fieldID, fieldLEN, openFileNumber)

        Select Case fieldID
            Case AFP_BIM
                AFPread_GetObjectExtents_BIM(afpFileName, objOffset, objWidth, objHeight, objDPIx, objDPIy, objOffsetX, objOffsetY, 0, 0, 0, 0, objNumBytes, objName, openFileNumber)
            Case AFP_BII
                AFPread_GetObjectExtents_BII(afpFileName, objOffset, objWidth, objHeight, objDPIx, objDPIy, objOffsetX, objOffsetY, objNumBytes, objName, 0, openFileNumber)
            ' Pages and IMM are measured with the page reader.
            Case AFP_BPG, AFP_IMM
                AFPread_GetObjectExtents_BPG(afpFileName, objOffset, objWidth, objHeight, objDPIx, objDPIy, objNumBytes, objName, ExternalResourcePaths, openFileNumber)
            Case AFP_BPS
                AFPread_GetObjectExtents_BPS(afpFileName, objOffset, objWidth, objHeight, objDPIx, objDPIy, objNumBytes, objName, ExternalResourcePaths, openFileNumber)
            Case AFP_BMO
                AFPread_GetObjectExtents_BMO(afpFileName, objOffset, objWidth, objHeight, objDPIx, objDPIy, objNumBytes, objName, ExternalResourcePaths, openFileNumber)
            ' TLE and IEL IDs are also routed to the page reader. Their extents come from the page
            ' data around that offset.
            Case AFP_TLE, AFP_IEL
                AFPread_GetObjectExtents_BPG(afpFileName, objOffset, objWidth, objHeight, objDPIx, objDPIy, objNumBytes, objName, ExternalResourcePaths, openFileNumber)
            ' Any other field ID returns False, and every output keeps the zero or empty value set
            ' above.
            Case Else
                bKnownObject = False    '-- failure: fieldID is not a known OBJECT identifier
        End Select
        AFPread_GetObjectDimensions = bKnownObject
    End Function


#Region "READ_BII"

    ''' <summary>
    ''' Reads an IM image from biiOffset to its End IM Image. It returns the name, the size and
    ''' resolution from the Image Input Descriptor, the output offset from the IOC, and the color
    ''' converted to RGB. Image cell positions can enlarge the reported width and height. The count
    ''' of bytes read includes the closing field.
    ''' </summary>
    Public Function AFPread_GetObjectExtents_BII(ByVal afpFileName As String, ByVal biiOffset As Long, ByRef iidWidth As Integer, ByRef iidHeight As Integer, ByRef iidDPIx As Integer, ByRef iidDPIy As Integer, ByRef iocOffsetX As Integer, ByRef iocOffsetY As Integer, ByRef biiExtentBYTES As Integer, ByRef biiName As String, ByRef iidColorRGB As Integer, Optional ByVal openFileNumber As Integer = -1) As Boolean

        iidWidth = 0
        iidHeight = 0
        iidDPIx = 0
        iidDPIy = 0
        iocOffsetX = 0
        iocOffsetY = 0
        biiName = ""
        ' If no IID supplies a color, the color stays 0, which the inline note gives as black.
        iidColorRGB = 0 'default color = BLACK
        biiExtentBYTES = 0

        '--- open AFP file
        Dim fn As Integer
        ' The caller's handle is reused when one is given. Otherwise the file is opened here and
        ' closed before returning.
        On Error GoTo L0
        If (openFileNumber < 1) Then
            FileNum_OpenBINARY_ReadOnly(afpFileName, fn)
        Else
            fn = openFileNumber
        End If
        Dim FileLen As Long
        FileLen = FileNum_GetFileSize(fn)
        On Error GoTo 0

        '--- find objects decoding information
        Dim fieldLEN As Integer
        Dim fieldID As Integer
        Dim anyFieldOffset As Long

        Dim aByte() As Byte
        Dim mmoiidColorRGB As Integer
        Dim iidDefaultHorizDPI As Integer
        Dim iidDefaultVertDPI As Integer
        Dim ochipWidthPix As Integer
        Dim ochipHeightPix As Integer
        Dim ochipHorizDPI As Integer
        Dim ochipVertDPI As Integer

        Dim ochipXoffsetPix As Integer
        Dim ochipYoffsetPix As Integer


        '--- get the image input descriptor & image object content extents (max, incomplete)
        anyFieldOffset = biiOffset

        ' The loop checks the offset against the file length at the top and the handle's
        ' end-of-file state at the bottom. It stops at whichever comes first, or at a non-positive
        ' field length.
        Do
            If anyFieldOffset > FileLen Then Exit Do

            '--- read data object header
            AFPfile_ReadField(afpFileName, anyFieldOffset, fieldID, fieldLEN, fn)
            If fieldLEN < 1 Then Exit Do
            ' The length is added before the Select, so the End IM Image field itself is counted
            ' in the byte extent.
            biiExtentBYTES = biiExtentBYTES + fieldLEN

            Select Case fieldID
                Case AFP_EII    '.... End IM Image
                    ' --- yes it is, so stop searching for all IID objects
                    Exit Do

                ' Begin IM Image supplies the image name, which is converted from EBCDIC to ASCII.
                Case AFP_BII    '.... Begin IM Image
                    ReDim aByte(fieldLEN - 1)
                    FileNum_Binary_GetBytes(fn, anyFieldOffset, -1, aByte)
                    AFP_GetBIIinfo_Bytes(aByte, biiName)
                    biiName = AFP_ebcdic2ascii_String(biiName)

                ' The IID gives the base size and resolution, plus the default cell resolutions
                ' that ICP fields fall back on later. It also gives a color code, which is turned
                ' into an RGB value.
                Case AFP_IID    '.... Image Input Descriptor
                    ReDim aByte(fieldLEN - 1)
                    FileNum_Binary_GetBytes(fn, anyFieldOffset, -1, aByte)
                    AFP_GetIIDinfo_Bytes(aByte, iidWidth, iidHeight, iidDPIx, iidDPIy, iidDefaultHorizDPI, iidDefaultVertDPI, mmoiidColorRGB)
                    iidColorRGB = AFP_ColorCode2ColorRGB(mmoiidColorRGB, 0, 0, 0)

                ' The IOC gives the image's output offset, which is returned unchanged as
                ' iocOffsetX and iocOffsetY.
                Case AFP_IOC    '.... IM Image Output Control
                    ReDim aByte(fieldLEN - 1)
                    FileNum_Binary_GetBytes(fn, anyFieldOffset, -1, aByte)
                    AFP_GetIOCinfo_Bytes(aByte, iocOffsetX, iocOffsetY, 0, 0)

                ' Each image cell can extend the image beyond the IID size. Cell values of 65535
                ' or 0 mean "not given" and are replaced before the extent check.
                Case AFP_ICP    '.... IM Image Cell Position
                    ReDim aByte(fieldLEN - 1)
                    FileNum_Binary_GetBytes(fn, anyFieldOffset, -1, aByte)
                    AFP_GetICPinfo_Bytes(aByte, fieldLEN, ochipWidthPix, ochipHeightPix, ochipHorizDPI, ochipVertDPI, ochipXoffsetPix, ochipYoffsetPix)
                    ' A missing cell resolution takes the IID default resolution read earlier, so
                    ' the IID must come before any ICP for the fallback to apply.
                    If ochipHorizDPI = 65535 Or ochipHorizDPI = 0 Then
                        ochipHorizDPI = iidDefaultHorizDPI
                    End If
                    If ochipVertDPI = 65535 Or ochipVertDPI = 0 Then
                        ochipVertDPI = iidDefaultVertDPI
                    End If

                    If ochipXoffsetPix = 65535 Or ochipXoffsetPix = 0 Then
                        ochipXoffsetPix = ochipHorizDPI
                    End If
                    If ochipYoffsetPix = 65535 Or ochipYoffsetPix = 0 Then
                        ochipYoffsetPix = ochipVertDPI
                    End If
                    ' Width and height grow to the furthest cell edge. For example, a cell at
                    ' offset 100 with a width of 500 raises iidWidth to 600 if it was smaller.
                    If ochipXoffsetPix + ochipWidthPix > iidWidth Then
                        iidWidth = ochipXoffsetPix + ochipWidthPix
                    End If
                    If ochipYoffsetPix + ochipHeightPix > iidHeight Then
                        iidHeight = ochipYoffsetPix + ochipHeightPix
                    End If
            End Select

            '--- next object field:
            anyFieldOffset = anyFieldOffset + fieldLEN
        Loop While FileNum_IsEOF(fn) = False

        ' Only a handle opened here is closed. A shared handle stays open for the caller's own
        ' scan.
        If openFileNumber < 1 Then
            FileNum_Close(fn)
        End If

        AFPread_GetObjectExtents_BII = True
        Exit Function

' Reached only through a failure while opening or sizing the file. The outputs are cleared, and
' False is returned.
L0:
        iidWidth = 0
        iidHeight = 0
        iidDPIx = 0
        iidDPIy = 0
        iocOffsetX = 0
        iocOffsetY = 0
        biiName = ""
        mmoiidColorRGB = 0 'default color = BLACK
        biiExtentBYTES = 0
        If openFileNumber < 1 Then
            FileNum_Close(fn)
        End If
        AFPread_GetObjectExtents_BII = False
    End Function

#End Region


#End Region


#Region "FIELD_FUNCTIONS"

    Public Function AFPfile_GetLastFileField(ByVal afpFileName As String, ByVal anyFieldOffset As Long) As Integer
        '*** returns the AFP file's LAST FIELD (AFP CODE, so it must be an AFP file)

        If anyFieldOffset < 1 Then
            ' Offsets below 1 are moved up to 1, the first byte position used for field reads
            ' here.
            anyFieldOffset = 1
        End If

        ' Always opens its own handle, reads the file's length, and closes the handle on every
        ' exit path.
        Dim fn As Integer
        On Error GoTo L0

        FileNum_OpenBINARY_ReadOnly(afpFileName, fn)
        Dim FileLen As Long
        FileLen = FileNum_GetFileSize(fn)

        '--- now seek the LAST FIELD
        Dim fieldLen As Integer
        Dim fieldId As Integer
        Dim nextFieldOff As Long
        ' Walks the field chain forward from the start offset. Each field's length moves to the
        ' next header until the position passes the end of the file.
        nextFieldOff = anyFieldOffset
        On Error GoTo 0

        '*** find highest LEN/TAG/ID
        Do Until nextFieldOff > FileLen
            ' A failed header read or a zero length breaks the chain. The function then returns -1
            ' instead of the last good ID.
            If Not AFPfile_ReadField(afpFileName, nextFieldOff, fieldId, fieldLen, fn) Then
                fieldId = -1
                Exit Do
            End If
            If fieldLen < 1 Then
                fieldId = -1
                Exit Do
            End If
            ' For example, with a 100-byte file, a final field at 93 with length 8 moves the
            ' position to 101. The loop then ends, and that field's ID is returned.
            nextFieldOff = nextFieldOff + fieldLen
        Loop
        ' After a normal walk, fieldId holds the ID of the last field read.
        FileNum_Close(fn)
        AFPfile_GetLastFileField = fieldId
        Exit Function

L0:
        FileNum_Close(fn)
        AFPfile_GetLastFileField = -1
    End Function


    ''' <summary>
    ''' Finds the final field by probing candidate header positions backwards from the end. It
    ''' accepts the first position whose decoded length ends exactly at the last byte. Returns -1 if
    ''' none is found.
    ''' </summary>
    Public Function AFPfile_GetLastField(ByVal afpFileName As String) As Integer
        '*** returns the AFP file's LAST FIELD (AFP CODE, so it must be an AFP file), searching backwards from EOF

        Dim fClass As Integer, fLen As Integer
        Dim fieldAdr As Long, FileLen As Long
        Dim ct As Integer
        Dim fn As Integer
        ' The default result is -1, so an empty or too-short file, or one with no matching
        ' position, returns -1.
        AFPfile_GetLastField = -1
        On Error GoTo L0
        FileNum_OpenBINARY_ReadOnly(afpFileName, fn)
        FileLen = FileNum_GetFileSize(fn)
        On Error GoTo 0

        '--- now seek the LAST FIELD
        ct = 0
        Do
            ' The probe starts 7 bytes before the end and moves back one byte per try.
            fieldAdr = FileLen - 7 - ct
            If fieldAdr < 1 Then Exit Do
            If AFPfile_ReadField(afpFileName, fieldAdr, fClass, fLen, fn) Then
                ' A candidate is accepted only if its length reaches exactly one past FileLen. For
                ' example, with FileLen = 100, a header at 93 must report a length of 8, because
                ' 93 + 8 = 101.
                If fieldAdr + fLen = FileLen + 1 Then
                    AFPfile_GetLastField = fClass
                    Exit Do
                End If
            End If
            ' At most 32767 positions are tried, so a final field longer than that span is not
            ' found, and -1 is returned.
            ct = ct + 1
        Loop Until ct > 32766

        FileNum_Close(fn)
        Exit Function

' An open or size failure closes the handle and returns -1.
L0:
        FileNum_Close(fn)
        AFPfile_GetLastField = -1
    End Function

#End Region


End Class
