Imports System.IO

Partial Friend Class clsAFP
    'dependencies
    '=> modFileAPI.bas
    Public Const AFP_ERG As Integer = &HD3A9C6 'EndResourceGroup

    ''' <summary>
    ''' Copies afpFileName to outputFileName field by field and inserts the listed resource files
    ''' into the copy. If an EndResourceGroup field starts at or before afpBDToffset, the resources
    ''' go immediately in front of it. Otherwise a new begin and end group pair is written around
    ''' them, in front of the first field that starts at or after afpBDToffset. Returns False when
    ''' the source is missing or an opening step fails. All positions are 1-based.
    ''' </summary>
    Public Function AFPfile_AddResources(ByVal afpFileName As String, ByVal afpBDToffset As Long, ByRef resFileArray() As String, ByVal resFileCount As Integer, ByVal outputFileName As String) As Boolean
        ' A missing source returns before the output file is created or touched.
        If Not AFPfile_FileExists(afpFileName) Then Return False
        Dim fo As Integer '< file object
        Dim fs As Long '< file size
        ' Only the two opening blocks jump to ErrorHandler. A failure in the copy loops goes to
        ' CopyError, which closes the files and raises it to the caller instead of returning False.
        On Error GoTo ErrorHandler
        FileNum_OpenBINARY_ReadOnly(afpFileName, fo)
        fs = FileNum_GetFileSize(fo)
        On Error GoTo 0

        Dim fp As Long = 1 '< file position
        Dim fno_Copy As Integer '< file object from new file
        On Error GoTo ErrorHandler
        ' The copy is opened for output and closed again. The binary handle opened next is the one
        ' all later writes use.
        FileNum_OpenOUTPUT(outputFileName, fno_Copy)
        FileNum_Close(fno_Copy)
        FileNum_OpenBINARY(outputFileName, fno_Copy)
        On Error GoTo CopyError

        Dim fl As Integer '< field length
        Dim ft2 As Long '< field position in resfile
        Dim np As Long = 1 '< new position in new file
        Dim dataBuffer() As Byte = New Byte() {0} '< byte storage for read actions
        Dim fobjResFile As Integer '< file object of resource file (nested loop)
        Dim lenResFile As Long '< length of resource file content
        Dim outBDTposition As Long '< position of the EndResourceGroup - if not found, -1
        Dim fType As Integer = 0 '< field type
        Dim fName As String = "" '< BRG or ERG string

        Dim brByteString As String '< if resource stream exists
        Dim fullInclude As Boolean '< flag - if the whole file is included and not only the inner content
        Dim resName As String '< single string to build brInclude or erInclude
        ' -1 means no EndResourceGroup was found. Later branches test this to decide whether a
        ' begin and end group pair must be generated.
        outBDTposition = -1
        Dim resType As Integer

        'search for the EndResourceGroup
        While fp <= afpBDToffset 'out while loop -----------------------------
            ' Every field up to the offset is visited, and each match overwrites the position. So
            ' the last EndResourceGroup at or before afpBDToffset is the one used.
            AFPfile_ReadField(afpFileName, fp, fType, fl, fo)
            If fType = AFP_ERG Then
                outBDTposition = fp
            End If
            ' Each field must report a length of at least 1. A zero length would leave fp
            ' unchanged, and this and every later walk would never end.
            fp += fl
        End While

        ' Both copy branches restart from the first byte. fp is left at the insertion point, which
        ' the final copy loop relies on.
        fp = 1 'reset position marker
        If outBDTposition = -1 Then 'there is no ERG
            'copy until BDT or EOF
            While fp <= fs
                ' Fields starting before afpBDToffset are copied unchanged, and the new group
                ' begins in front of the next one. If the offset lies past the end, the whole file
                ' is copied here and the group ends up at the end.
                If fp >= afpBDToffset Then 'out while loop --------------------------------
                    Exit While
                End If
                ' Only the length is needed here, so the type argument is passed as Nothing.
                AFPfile_ReadField(afpFileName, fp, Nothing, fl, fo) 'in AFPfile_AddResources
                ' An upper bound of fl - 1 gives exactly fl bytes. Each write then puts out one
                ' whole field and nothing left over from a longer earlier field.
                ReDim Preserve dataBuffer(fl - 1) 'fit buffer array to known field length
                FileNum_Binary_GetBytes(fo, fp, fl, dataBuffer) 'puffer bytes to array
                FileNum_Binary_PutBytes(fno_Copy, -1, dataBuffer)
                fp += fl
            End While
            'add BRG
            fName = AFP_BuildBRGstring("") 'BRG

            ' The begin group goes after the last copied field and ahead of the first resource.
            FileNum_Binary_PutString(fno_Copy, -1, fName)
        Else 'there is an ERG - now find and stop at it
            While fp <= fs
                AFPfile_ReadField(afpFileName, fp, Nothing, fl, fo) 'in AFPfile_AddResources
                ReDim Preserve dataBuffer(fl - 1) 'fit buffer array to known field length
                FileNum_Binary_GetBytes(fo, fp, fl, dataBuffer) 'puffer bytes to array
                FileNum_Binary_PutBytes(fno_Copy, -1, dataBuffer)
                fp += fl
                ' The ERG was located by the same field walk, so fp lands exactly on its start.
                ' The ERG itself is not copied here, which leaves room for the resources in front
                ' of it.
                If fp = outBDTposition Then
                    Exit While
                End If
            End While
        End If

        'Analysis of resource files
        resName = ""
        fullInclude = False
        brByteString = ""

        For h As Integer = 0 To resFileCount - 1
            AFPfile_GetResourceFileInfo(resFileArray(h), resType, resName, fullInclude)
            ' When no name comes back, the file name without folder or extension is used, e.g.
            ' "res\OVL1.ovl" gives "OVL1".
            If (resName = "") Then
                resName = System.IO.Path.GetFileNameWithoutExtension(resFileArray(h)) 'Before getResourceFileInfo
            End If

            FileNum_OpenBINARY_ReadOnly(resFileArray(h), fobjResFile)
            ' FileLen gives the resource size in bytes, so the 1-based walk below stops after its
            ' last field.
            lenResFile = FileLen(resFileArray(h))

            ' When only the inner content is included, the begin and end wrapper fields are
            ' generated here around the copied bytes. With fullInclude the file is copied as it
            ' stands.
            If Not fullInclude Then
                brByteString = AFP_BuildBRstring(resName, resType)
                FileNum_Binary_PutString(fno_Copy, -1, brByteString)
            End If

            ft2 = 1 'reset field position
            ' Resource fields are copied whole and in file order. Their types are not checked.
            While ft2 <= lenResFile
                AFPfile_ReadField(resFileArray(h), ft2, Nothing, fl, fobjResFile)
                ReDim Preserve dataBuffer(fl - 1) 'fit buffer array to known field length
                FileNum_Binary_GetBytes(fobjResFile, ft2, fl, dataBuffer) 'puffer bytes to array
                FileNum_Binary_PutBytes(fno_Copy, -1, dataBuffer)

                ft2 = ft2 + fl
            End While

            If Not fullInclude Then
                brByteString = AFP_BuildERstring(resName)
                FileNum_Binary_PutString(fno_Copy, -1, brByteString)
            End If
            ' Closed per file, so the same handle variable can be reused for the next entry.
            FileNum_Close(fobjResFile)
        Next

        ' Only a group opened by this method is closed here. An existing ERG is still ahead in the
        ' source and is copied by the loop below.
        If outBDTposition = -1 Then
            'add ERG
            fName = AFP_BuildERGstring("")

            FileNum_Binary_PutString(fno_Copy, -1, fName)
        End If

        ' fp still holds the insertion point. This loop copies the ERG, when there was one, or
        ' else the field at afpBDToffset, followed by everything after it.
        While fp <= fs
            AFPfile_ReadField(afpFileName, fp, Nothing, fl, fo) 'in AFPfile_AddResources
            ReDim Preserve dataBuffer(fl - 1) 'fit buffer array to known field length
            FileNum_Binary_GetBytes(fo, fp, fl, dataBuffer) 'puffer bytes to array
            FileNum_Binary_PutBytes(fno_Copy, -1, dataBuffer)
            fp += fl
        End While

        FileNum_Close(fo)
        FileNum_Close(fno_Copy)
        Return True

CopyError:
        Dim copyEx As Exception = Err.GetException()
        FileNum_Close(fobjResFile)
        FileNum_Close(fo)
        FileNum_Close(fno_Copy)
        Throw copyEx

ErrorHandler:
        FileNum_Close(fobjResFile)
        FileNum_Close(fo)
        FileNum_Close(fno_Copy)
        Return False
    End Function

    ''' <summary>
    ''' Copies afpFileName to outputFileName and writes a new zero-filled structured field in front
    ''' of the field that starts exactly at newFieldOffset. newFieldLen is the full field size,
    ''' including the 0x5A byte when include5A is set. The CR LF pair comes on top of that.
    ''' </summary>
    Public Function AFPfile_AddEmptyField(ByVal afpFileName As String, ByVal newFieldOffset As Long, ByVal newFieldType As Integer, ByVal newFieldLen As Integer, ByVal include5A As Boolean, ByVal includeCRLF As Boolean, ByVal outputFileName As String) As Boolean

        If Not AFPfile_FileExists(afpFileName) Then Return False
        Dim fo As Integer '< file object
        Dim fs As Long '< file size
        On Error GoTo ErrorHandler
        FileNum_OpenBINARY_ReadOnly(afpFileName, fo)
        fs = FileNum_GetFileSize(fo)
        On Error GoTo 0

        Dim fp As Long = 1 '< file position
        Dim fno_Copy As Integer '< file object from current file
        On Error GoTo ErrorHandler
        FileNum_OpenOUTPUT(outputFileName, fno_Copy)
        FileNum_Close(fno_Copy)
        FileNum_OpenBINARY(outputFileName, fno_Copy)
        On Error GoTo 0

        Dim fl As Integer '< field length
        Dim ft As Integer = 0 '< field position
        Dim np As Long = 1 '< new position in new file
        Dim dataBuffer() As Byte = New Byte() {0} '< byte storage for read actions
        Dim newFieldData() As Byte = New Byte(0) {}
        Dim newFieldDataPos As Integer = 0 'position in newFieldData() array - including startPos5a
        ' These receive the bytes split from a value by AFP_4BytesFromLONG. The first split byte
        ' is always discarded, and the second is used only for the type.
        Dim SP_SP_TT, SP_SP_LL, SP_SP_CC As Byte

        If includeCRLF Then
            ' ReDim without Preserve leaves every byte zero, so everything after the header is
            ' empty data. The CR LF pair sits beyond newFieldLen and is not counted in the written
            ' length.
            ReDim newFieldData(newFieldLen - 1 + 2)
        Else
            ReDim newFieldData(newFieldLen - 1)
        End If

        ' newFieldLen must be at least 6 with include5A and at least 5 without. Otherwise the
        ' header writes below run past the array.
        If include5A Then
            newFieldData(0) = &H5A
            newFieldDataPos += 1
            ' The 0x5A byte is left out of the length. For example, newFieldLen = 9 writes a
            ' length of 8 into a 9-byte array: 5A, two length bytes, three type bytes and three
            ' zero bytes.
            AFP_4BytesFromLONG(newFieldLen - 1, 0, 0, SP_SP_LL, SP_SP_CC)
        Else
            AFP_4BytesFromLONG(newFieldLen, 0, 0, SP_SP_LL, SP_SP_CC)
        End If

        ' Only the last two of the four split bytes are stored as the length.
        newFieldData(newFieldDataPos) = SP_SP_LL 'fL
        newFieldData(newFieldDataPos + 1) = SP_SP_CC
        newFieldDataPos += 2

        ' The type takes the last three split bytes, e.g. AFP_ERG (&HD3A9C6) fills fT1 to fT3.
        AFP_4BytesFromLONG(newFieldType, 0, SP_SP_TT, SP_SP_LL, SP_SP_CC)
        newFieldData(newFieldDataPos) = SP_SP_TT 'fT1
        newFieldData(newFieldDataPos + 1) = SP_SP_LL 'fT2
        newFieldData(newFieldDataPos + 2) = SP_SP_CC 'fT3
        newFieldDataPos += 3

        If includeCRLF Then
            ' Indexed from the array end, so the pair follows the zero-filled data and never
            ' overwrites the header of a field large enough to hold it.
            newFieldData(newFieldData.Length - 2) = 13  'CRLF
            newFieldData(newFieldData.Length - 1) = 10  'CRLF
        End If
        While fp <= fs 'out while loop -----------------------------
            ' The new field is written only when fp hits the offset exactly. An offset inside a
            ' field, or past the end of the file, never matches, and the copy is then made without
            ' the new field.
            If fp = newFieldOffset Then 'add new field
                FileNum_Binary_PutBytes(fno_Copy, -1, newFieldData)
            End If

            AFPfile_ReadField(afpFileName, fp, Nothing, fl, fo) 'in AFP_AddEmptyField
            ReDim Preserve dataBuffer(fl - 1)  'fit buffer array to known field length
            FileNum_Binary_GetBytes(fo, fp, fl, dataBuffer) 'puffer bytes to array
            FileNum_Binary_PutBytes(fno_Copy, -1, dataBuffer) 'copy field to new file
            fp += fl
        End While

        FileNum_Close(fo)
        FileNum_Close(fno_Copy)
        Return True

ErrorHandler:
        FileNum_Close(fo)
        FileNum_Close(fno_Copy)
        Return False
    End Function


    '*******************************************************************************************************************************************************
    'GOCA Reading
    '*******************************************************************************************************************************************************
    '*******************************************************************************************************************************************************
    '*******************************************************************************************************************************************************
    'BYTES
    '*******************************************************************************************************************************************************
    '*******************************************************************************************************************************************************

    Public Sub GOCA_GetFARCinfo_Bytes(ByRef afpFieldData() As Byte, ByVal cmdPos As Integer, ByVal cmdLength As Integer, ByRef farcCenterPosX As Integer, ByRef farcCenterPosY As Integer, ByRef farcMutltINT As Integer, ByRef farcMultFRAC As Integer)
        'GOC-2.3.21 3.59 Defined Area Rectangular Arc (FARC)
        '< GOCA control sequence >
        'The Define Area Rectangular Arc (FARC) command contains a compressed data structure for defining a rectangular arc.

        'Name    Type   Range   Description
        'CID     UBIN   x'FD9C' ID of Define Area Rectangular Arc (FARC) command
        'X-cent  SBIN           X-coordinate of arc center
        'Y-cent  SBIN           Y-coordinate of arc center
        'M-INT   UBIN           integer true multiplier of Ma
        'M-FRAC  UBIN           fractional part of Ma
        farcCenterPosX = AFP_4BytesToLONG(0, 0, afpFieldData(cmdPos + 2), afpFieldData(cmdPos + 3), 16, False)
        ' In these readers cmdPos is the index of the command's ID byte, and for commands with a
        ' length byte, cmdPos + 1 holds L, the count of bytes after it. Two-byte values are read
        ' with 16 where the table marks them SBIN, and with 0 for UBIN. Here the center X and Y
        ' take +2 to +5.
        farcCenterPosY = AFP_4BytesToLONG(0, 0, afpFieldData(cmdPos + 4), afpFieldData(cmdPos + 5), 16, False)
        ' The integer and fractional multipliers are single unsigned bytes at +6 and +7.
        farcMutltINT = afpFieldData(cmdPos + 6)
        farcMultFRAC = afpFieldData(cmdPos + 7)
    End Sub
    ''' <summary>
    ''' Only cell width and height are read. The marker-cell byte pairs after +5 are not read here.
    ''' </summary>
    Public Sub GOCA_GetSMCinfo_Bytes(ByRef afpFieldData() As Byte, ByVal cmdPos As Integer, ByVal cmdLength As Integer, ByRef smcWidth As Integer, ByRef smcHeight As Integer)
        'GOC-2.3.53 3.62 Set Marker Cell
        '< GOCA control sequence >
        'The Set Marker Cell (SMC) command describes the shape and size of a marker cell.

        'A currently defined marker cell is used to paint all marker symbols described within a marker set. 
        'A marker cell is a rectangular array of bi-level color values. 
        'Each value, depending on the types of dither specified, maps to a pel on a specific rendering device. 
        'The marker set may replicate the marker cell many times vertically or 
        'horizontally to complete the marker. 
        'If the marker cell contains a color-dither pattern, 
        'that pattern is replicated over the entire marker area.
        'Cell-width is established in the marker by replicating the marker cell N times horizontally,
        'where N is the capacity of the color dither pattern. 
        'Cell-height is established in the marker by replicating the marker cell M times vertically,
        'where M is the number of byte pairs in the marker cell. 
        'Because the number of bytes per row and byte pairs per column are both multiples of 1,
        'the above calculations are not affected by resolution. 
        'Although the number of bits in a byte pair need not correspond to 
        'the configuration or capacity of the color-dither pattern, the most efficient use of marker-cell data
        'is an integral number of color values, including a single color, based on the capacity of color-dither pattern.
        'The pel containing the reference point is always the leftmost pel in the top row of the marker cell.
        'The bit-map description and format are similar to the General Raster Pattern data format. 
        'The significance of a marker-cell data bit pair depends
        'on the Set Color Dither (SCD) command and the Set Reference Color Value (SRCV) command.
        'The current color (blank) is used to paint background raster values.

        'Name    Type   Range    Description
        'CID     UBIN   x’FD57’  ID of Set Marker Cell (SMC) command
        'Cell-W  UBIN            width of the marker cell in pels
        'Cell-H  UBIN            height of the marker cell in pels
        'ByteI1  Bit string      byte pairs that create the marker cell data
        '                                   :
        'ByteIn  Bit string      byte pairs that create the marker cell data
        smcWidth = AFP_4BytesToLONG(0, 0, afpFieldData(cmdPos + 2), afpFieldData(cmdPos + 3), 16, False)
        smcHeight = AFP_4BytesToLONG(0, 0, afpFieldData(cmdPos + 4), afpFieldData(cmdPos + 5), 16, False)
    End Sub
    ''' <summary>
    ''' The value is the single byte right after the ID byte. BMX, SMP, SMS, SMT, SMX, SPS and SPT
    ''' below use the same layout.
    ''' </summary>
    Public Sub GOCA_GetSCRinfo_Bytes(ByRef afpFieldData() As Byte, ByVal cmdPos As Integer, ByVal cmdLength As Integer, ByRef scrCharPrecisionCode As Integer)
        'GOC-2.3.52 3.68 Set Character Precision (SCR)
        '< GOCA control sequence >
        'The Set Character Precision (SCR) command specifies the precision with which character boxes are transformed.

        'Name    Type   Range    Description
        'CID     UBIN   x’FD01’  ID of Set Character Precision (SCR) command
        'PREC    UBIN   0-255        Type of precision which applies to chracter boxes
        '      0                                        String
        '      1-255                                    Reserved for future use

        scrCharPrecisionCode = afpFieldData(cmdPos + 1)
    End Sub
    Public Sub GOCA_GetBMXinfo_Bytes(ByRef afpFieldData() As Byte, ByVal cmdPos As Integer, ByVal cmdLength As Integer, ByRef bkgndMixCode As Integer)
        'GOC-2.3.54 3.113 Set Background Mix (BMX)
        '< GOCA control sequence >
        'The Set Background Mix (BMX) command controls how color and bi-level colors of graphics primitive
        'affect the raster background data.

        'Name    Type   Range    Description
        'CID     UBIN   x’FD81’  ID of Set Background Mix (BMX) command
        'BMX_rv  UBIN   0-8         Background Mix Values
        '        0,4,7                            Leave Current Pel Value
        '        1-3,5,6                          Reserved for future use
        '        8                                Assign External Color Value
        '        9-15                             Reserved for future use
        bkgndMixCode = afpFieldData(cmdPos + 1)
    End Sub
    Public Sub GOCA_GetSMPinfo_Bytes(ByRef afpFieldData() As Byte, ByVal cmdPos As Integer, ByVal cmdLength As Integer, ByRef smpMarkerPrecisionCode As Integer)
        'GOC-2.3.55 3.126 Set Marker Precision(SMP)
        '< GOCA control sequence >
        'The Set Marker Precision (SMP) command specifies the precision with which marker boxes are transformed.

        'Name    Type   Range   Description
        'CID     UBIN   x'FD88' ID of Set Marker Precision (SMP) command
        'PREC    UBIN   0-255   Type of precision which applies to marker boxes
        '      0                   String
        '      1-255               Reserved for future use
        smpMarkerPrecisionCode = afpFieldData(cmdPos + 1)
    End Sub
    Public Sub GOCA_GetSMSinfo_Bytes(ByRef afpFieldData() As Byte, ByVal cmdPos As Integer, ByVal cmdLength As Integer, ByRef smsMarkerSetCode As Integer)
        'GOC-2.3.54 3.104 Set Marker Set (SMS)
        '< GOCA control sequence >
        'The Set Marker Set (SMS) command specifies the default set of marker symbols used to draw
        'the marker graphics primitives.

        'Name    Type   Range    Description
        'CID     UBIN   x′FD84′  ID of Set Marker Set (SMS) command
        'SET     UBIN   0, 1, 2  marker set
        '                             0: Set 0
        '                             1: Set 1
        '             3-254           Graphic Character Set Global Identifier
        '             255         not used
        smsMarkerSetCode = afpFieldData(cmdPos + 1)
    End Sub
    Public Sub GOCA_GetSMTinfo_Bytes(ByRef afpFieldData() As Byte, ByVal cmdPos As Integer, ByVal cmdLength As Integer, ByRef smtMarkerTypeCode As Integer)
        'GOC-2.3.50 3.116 Set Marker Type (SMT)
        '< GOCA control sequence >
        'The Set Marker Type (SMT) command specifies the default marker symbol used to draw the marker
        'graphics primitives.

        'Name    Type   Range    Description
        'CID     UBIN   x′FD71′  ID of Set Marker Type (SMT) command
        'MTYP    UBIN   0-255    marker-type code
        '              0                     PT15
        '              1-31                  Marker symbol as defined by the GCSGID for Marker Set 0 
        '              32-255          not used
        smtMarkerTypeCode = afpFieldData(cmdPos + 1)
    End Sub
    Public Sub GOCA_GetSMXinfo_Bytes(ByRef afpFieldData() As Byte, ByVal cmdPos As Integer, ByVal cmdLength As Integer, ByRef smxMixTypeCode As Integer)
        'GOC-2.3.60 3.117 Set Mix Type (SMX)
        '< GOCA control sequence >
        'The Set Mix Type (SMX) command specifies how the color specified on the Set Marker Color (SMC)
        'command affects the raster data (if at all).

        'Name    Type   Range    Description
        'CID     UBIN   x'FD72'  ID of Set Mix Type (SMX) command
        'MixType UBIN   sbcs       mix type
        '          x'00'              Type 0 Mix
        '         x'01'               Type 01 Mix
        '         x'02'               Type 02 Mix
        '         x'03'               Type 03 Mix
        smxMixTypeCode = afpFieldData(cmdPos + 1)
    End Sub
    Public Sub GOCA_GetSPSinfo_Bytes(ByRef afpFieldData() As Byte, ByVal cmdPos As Integer, ByVal cmdLength As Integer, ByRef spsPatternSetCode As Integer)
        'GOC-2.3.53 3.129 Set Pattern Set (SPS)
        '< GOCA control sequence >
        'The Set Pattern Set(SPS) command specifies the default pattern set used to draw the pattern
        'graphics primitives.

        'Name   Type   Range      Description
        'CID    UBIN   x'FD85'    ID of Set Pattern Set (SPS) command
        'SET    ***               pattern symbol set code global identifier (GCSGID)
        spsPatternSetCode = afpFieldData(cmdPos + 1)
    End Sub
    Public Sub GOCA_GetSPTinfo_Bytes(ByRef afpFieldData() As Byte, ByVal cmdPos As Integer, ByVal cmdLength As Integer, ByRef sptPatternSymbolCode As Integer)
        'GOC-2.3.61 3.132 Set Pattern Symbol (SPT)
        '< GOCA control sequence >
        'The Set Pattern Symbol (SPT) command specifies the pattern symbol used when the
        'boundaries of a graphic primitive are drawn in the area attribute pattern.

        'Name    Type   Range      Description
        'CID     UBIN   x'FD73'    ID of Set Pattern Symbol (SPT) command
        'SYM     UBIN   0-255  Identification of pattern symbol 
        '          0                       Solid background pattern
        '          1-255                   Pattern symbol as defined by the GCSGID for Pattern Set 0
        sptPatternSymbolCode = afpFieldData(cmdPos + 1)
    End Sub
    ''' <summary>
    ''' The colour specification is taken from cmdPos + 3 and the components from +12 to +15. For
    ''' any cspec other than 1, 4 or 64, the three out values keep whatever the caller passed in.
    ''' </summary>
    Public Sub GOCA_GetSPCOLinfo_Bytes(ByRef afpFieldData() As Byte, ByVal cmdPos As Integer, ByVal cmdLength As Integer, ByRef spcolRed As Integer, ByRef spcolGreen As Integer, ByRef spcolBlue As Integer)
        'GOC-2.3.57 3.131 Set Pattern Color (SPCOL)
        '< GOCA control sequence >
        'The Set Pattern Color(SPCOL) command specifies the color used when the current pattern
        'graphics primitive is drawing.

        'The Set Pattern Color (SPCOL) command is used to define the foreground color used by pattern set 0 member 16.
        '********************************************************************************************************
        'Identifier/Parameter   Type    Range   Description
        'CID                    UBIN    xFD86   Identifier of Set Pattern Color (SPCOL) command
        'L                      UBIN    2-254   Logical length of command primitive
        'CSPEC                  UBIN    0-255   Color specification for foreground
        'COLCOMP11              UBIN    0-255   Color component 1
        'COLCOMP12              UBIN    0-255   Color component 2
        'COLCOMP13              UBIN    0-255   Color component 3
        'COLCOMP14              UBIN    0-255   Color component 4
        'COLORI1,2,3,4          **      **      color value i (i = 1,2,3,4 as applicable)
        'RESERVED               UBIN    0-255   Reserved
        'COLCOMPn,m             UBIN            color component n (i.e. red) of color i in color table
        'A4                     SBIN    0-255   Address of 4th byte
        '.                          :
        'An                     SBIN    0-255   Address of nth byte
        Dim cspec, colComp11, colComp12, colComp13, colComp14 As Byte
        Dim colorValue1, colorValue2, colorValue3, colorValue4 As Integer
        cspec = afpFieldData(cmdPos + 3)

        colorValue1 = afpFieldData(cmdPos + 8)
        colorValue2 = afpFieldData(cmdPos + 9)
        colorValue3 = afpFieldData(cmdPos + 10)
        colorValue4 = afpFieldData(cmdPos + 11)

        colComp11 = afpFieldData(cmdPos + 12)
        colComp12 = afpFieldData(cmdPos + 13)
        colComp13 = afpFieldData(cmdPos + 14)
        colComp14 = afpFieldData(cmdPos + 15)

        Select Case cspec
            Case 1 'RGB Color Space
                ' RGB uses the first three components, and the fourth is ignored.
                spcolRed = colComp11
                spcolGreen = colComp12
                spcolBlue = colComp13
            Case 4 'CMYK Color Space
                ' CMYK is the only case that uses all four components.
                AFP_ColorCMYK2ColorRGB(colComp11, colComp12, colComp13, colComp14, spcolRed, spcolGreen, spcolBlue)
            Case 64 '64 (0x40) color code
                ' The first two components are combined into one unsigned value (flag 0) before it
                ' is mapped to RGB.
                AFP_ColorCode2ColorRGB(AFP_4BytesToLONG(0, 0, colComp11, colComp12, 0, False), spcolRed, spcolGreen, spcolBlue)
        End Select
    End Sub
    ''' <summary>
    ''' Unlike FARC there is no center position. The multipliers sit directly after the length byte,
    ''' at +2 and +3.
    ''' </summary>
    Public Sub GOCA_GetCFARCinfo_Bytes(ByRef afpFieldData() As Byte, ByVal cmdPos As Integer, ByVal cmdLength As Integer, ByRef farcMutltINT As Integer, ByRef farcMultFRAC As Integer)
        'GOC-2.3.22 3.17 Defined Area Circular Arc (CFARC)
        '< GOCA control sequence >
        'The Define Area Circular Arc (CFARC) command contains a repeating pattern structure for defining circular arcs.

        'Name    Type   Range    Description
        'CID     UBIN   x'F954'  ID of Define Area Circular Arc (CFARC) command
        'M-INT   UBIN            integer true multiplier of Ma
        'M-FRAC  UBIN            fractional part of Ma
        farcMutltINT = afpFieldData(cmdPos + 2)
        farcMultFRAC = afpFieldData(cmdPos + 3)
    End Sub
    Public Sub GOCA_GetFLTinfo_Bytes(ByRef afpFieldData() As Byte, ByVal cmdPos As Integer, ByVal cmdLength As Integer, ByRef fltStartPosX As Integer, ByRef fltStartPosY As Integer, ByRef endPointsXarray() As Integer, ByRef endPointsYarray() As Integer, ByRef endPointsCount As Integer)
        'GOC-G2.3.25 3.33 Filled Polyline (FLT)
        'FLT is another GOCA command to draw a shape - this time a closed shape characterized by a polyline 	
        'Command Length: 	        CL  0-254	                E-G 2.3.19

        '< Pel Coordinate Data >	

        'NAME	    TYPE    RANGE	                DESCRIPTION
        'Sx-coord	SBIN	-32767 to +32767	    X-coordinate of start position
        'Sy-coord	SBIN	-32767 to +32767	    Y-coordinate of start position
        'X-coord 1	SBIN	-32767 to +32767	    X-coordinate of first endpoint
        'Y-coord 1	SBIN	-32767 to +32767	    Y-coordinate of first endpoint
        '	                                        *
        '  X-coord n	SBIN	-32767 to +32767	    X-coordinate of nth endpoint
        'Y-cooord n	SBIN	-32767 to +32767	    Y-coordinate of nth endpoint
        fltStartPosX = AFP_4BytesToLONG(0, 0, afpFieldData(cmdPos + 2), afpFieldData(cmdPos + 3), 16, False)
        fltStartPosY = AFP_4BytesToLONG(0, 0, afpFieldData(cmdPos + 4), afpFieldData(cmdPos + 5), 16, False)

        ' L counts 4 bytes per X/Y pair, and the first pair is the start position. For example, L
        ' = 12 gives 3 pairs and so 2 endpoints. Leftover bytes when L is not a multiple of 4 are
        ' ignored. With L = 4 the arrays come back empty and only the start position is set.
        endPointsCount = afpFieldData(cmdPos + 1)
        endPointsCount \= 4
        endPointsCount -= 1 'subtract the fltStartPosX fltStartPosY position
        '     End Point
        ReDim endPointsXarray(endPointsCount - 1)
        ReDim endPointsYarray(endPointsCount - 1)

        ' Endpoints begin after the ID byte, the length byte and the 4-byte start position.
        Dim arrPos As Integer = 6
        For ptCount As Integer = 0 To endPointsCount - 1
            '      In Pels
            '     X-coord
            endPointsXarray(ptCount) = AFP_4BytesToLONG(0, 0, afpFieldData(cmdPos + arrPos + 0), afpFieldData(cmdPos + arrPos + 1), 16, False)
            '       Y-coord
            endPointsYarray(ptCount) = AFP_4BytesToLONG(0, 0, afpFieldData(cmdPos + arrPos + 2), afpFieldData(cmdPos + arrPos + 3), 16, False)

            arrPos += 4
        Next
    End Sub
    Public Sub GOCA_GetLINEinfo_Bytes(ByRef afpFieldData() As Byte, ByVal cmdPos As Integer, ByVal cmdLength As Integer, ByRef lineStartPosX As Integer, ByRef lineStartPosY As Integer, ByRef endPointsXarray() As Integer, ByRef endPointsYarray() As Integer, ByRef endPointsCount As Integer)
        'GOC-G2.3.29 3.41 Line (LINE)
        '< GOCA control sequence >
        'The Line (LINE) command draws a series of connected line segments 

        'Name      Type  Range                  Description 
        'CID        UBIN  x’F97B’                ID of Line (LINE) command 
        'L             UBIN     6-254                         Logical length of command primitive 
        'Sx-coord  SBIN  -32767 to +32767        X-coordinate of start position 
        'Sy-coord  SBIN  -32767 to +32767        Y-coordinate of start position 
        'X-coord 1  SBIN  -32767 to +32767        X-coordinate of first endpoint 
        'Y-coord 1  SBIN  -32767 to +32767        Y-coordinate of first endpoint 
        '     * !!!!!!!! X-coord n SBIN -32767 to +32767 X-coordinate of nth endpoint 
        'Y-cooord n SBIN -32767 to +32767 Y-coordinate of nth endpoint 
        lineStartPosX = AFP_4BytesToLONG(0, 0, afpFieldData(cmdPos + 2), afpFieldData(cmdPos + 3), 16, False)
        lineStartPosY = AFP_4BytesToLONG(0, 0, afpFieldData(cmdPos + 4), afpFieldData(cmdPos + 5), 16, False)

        ' Same count rule as FLT: L \ 4 pairs, minus one for the start position.
        endPointsCount = afpFieldData(cmdPos + 1)
        endPointsCount \= 4
        endPointsCount -= 1 'subtract the lineStartPosX lineStartPosY position
        '     End Point
        ReDim endPointsXarray(endPointsCount - 1)
        ReDim endPointsYarray(endPointsCount - 1)

        Dim arrPos As Integer = 6
        For ptCount As Integer = 0 To endPointsCount - 1
            '      In Pels
            '     X-coord
            endPointsXarray(ptCount) = AFP_4BytesToLONG(0, 0, afpFieldData(cmdPos + arrPos + 0), afpFieldData(cmdPos + arrPos + 1), 16, False)
            '       Y-coord
            endPointsYarray(ptCount) = AFP_4BytesToLONG(0, 0, afpFieldData(cmdPos + arrPos + 2), afpFieldData(cmdPos + arrPos + 3), 16, False)

            arrPos += 4
        Next
    End Sub

    Public Sub GOCA_GetRLINEinfo_Bytes(ByRef afpFieldData() As Byte, ByVal cmdPos As Integer, ByVal cmdLength As Integer, ByRef lineStartPosX As Integer, ByRef lineStartPosY As Integer, ByRef endPointsXoffsetArray() As Integer, ByRef endPointsYoffsetArray() As Integer, ByRef endPointsCount As Integer)
        'GOC-G2.3.31 3.113 Relative Line (RLINE)
        '< GOCA control sequence >
        'The Relative Line (RLINE) command draws a series of connected line segments, the coordinates of which are specified as offsets from the previous position.

        'Name      Type  Range                  Description
        'CID        UBIN  x’F974’                ID of Relative Line (RLINE) command
        'L             UBIN     6-254                         Logical length of command primitive
        'Sx-coord  SBIN  -32767 to +32767        X-coordinate of start position
        'Sy-coord  SBIN  -32767 to +32767        Y-coordinate of start position
        'X-coord 1  SBIN  -32767 to +32767        X-coordinate of first endpoint
        'Y-coord 1  SBIN  -32767 to +32767        Y-coordinate of first endpoint
        '   * !!!!! X-coord n SBIN  -32767 to +32767        X-coordinate of nth endpoint
        'Y-cooord n SBIN  -32767 to +32767        Y-coordinate of nth endpoint
        'Result Moves ∆x1=X-coord1 and ∆ y1=Y-cord 1 with respect to Sx-coord, Sy-coord.
        lineStartPosX = AFP_4BytesToLONG(0, 0, afpFieldData(cmdPos + 2), afpFieldData(cmdPos + 3), 16, False)
        lineStartPosY = AFP_4BytesToLONG(0, 0, afpFieldData(cmdPos + 4), afpFieldData(cmdPos + 5), 16, False)

        ' Same count rule as LINE. The pairs are returned as offsets exactly as read, not turned
        ' into absolute positions.
        endPointsCount = afpFieldData(cmdPos + 1)
        endPointsCount \= 4
        endPointsCount -= 1  'subtract the lineStartPosX lineStartPosY position
        '     End Point Offset
        ReDim endPointsXoffsetArray(endPointsCount - 1)
        ReDim endPointsYoffsetArray(endPointsCount - 1)

        Dim arrPos As Integer = 6
        For ptCount As Integer = 0 To endPointsCount - 1
            '      In Pels
            '     X-coord
            endPointsXoffsetArray(ptCount) = AFP_4BytesToLONG(0, 0, afpFieldData(cmdPos + arrPos + 0), afpFieldData(cmdPos + arrPos + 1), 16, False)
            '       Y-coord
            endPointsYoffsetArray(ptCount) = AFP_4BytesToLONG(0, 0, afpFieldData(cmdPos + arrPos + 2), afpFieldData(cmdPos + arrPos + 3), 16, False)

            arrPos += 4
        Next
    End Sub

    Public Sub GOCA_GetCFLTinfo_Bytes(ByRef afpFieldData() As Byte, ByVal cmdPos As Integer, ByVal cmdLength As Integer, ByRef endPointsXarray() As Integer, ByRef endPointsYarray() As Integer, ByRef endPointsCount As Integer)
        'GOC-2.3.23 3.21 Contingent Filled Polyline (CFLT)
        'This command draws CONTIGUOUS FILLED polylines - the bottom end point of each line is the starting point for the next line.
        'NAME Type RANGE Description
        '  CID UBIN x'F970' ID of Contingent Filled Polyline (CFLT) command
        '    L UBIN 4-254 Logical length of command primitive
        'X-coord 1 SBIN -32767 to +32767 X-coordinate of first endpoint
        'Y-coord 1 SBIN -32767 to +32767 Y-coordinate of first endpoint
        'X-coord 2 SBIN -32767 to +32767 X-coordinate of second endpoint
        'Y-coord 2 SBIN -32767 to +32767 Y-coordinate of second endpoint
        'X-coord 3 SBIN -32767 to +32767 X-coordinate of third endpoint
        'Y-coord 3 SBIN -32767 to +32767 Y-coordinate of third endpoint
        ' !!!!!!!! X-coord N SBIN -32767 to +32767 X-coordinate of Nth endpoint
        'Y-coord N SBIN -32767 to +32767 Y-coordinate of Nth endpoint
        endPointsCount = afpFieldData(cmdPos + 1)
        endPointsCount \= 4
        '     End Point
        ReDim endPointsXarray(endPointsCount - 1)
        ReDim endPointsYarray(endPointsCount - 1)

        Dim arrPos As Integer = 2
        For ptCount As Integer = 0 To endPointsCount - 1
            '      In Pels
            '     X-coord
            endPointsXarray(ptCount) = AFP_4BytesToLONG(0, 0, afpFieldData(cmdPos + arrPos + 0), afpFieldData(cmdPos + arrPos + 1), 16, False)
            '       Y-coord
            endPointsYarray(ptCount) = AFP_4BytesToLONG(0, 0, afpFieldData(cmdPos + arrPos + 2), afpFieldData(cmdPos + arrPos + 3), 16, False)

            arrPos += 4
        Next
    End Sub
    Public Sub GOCA_GetCLINEinfo_Bytes(ByRef afpFieldData() As Byte, ByVal cmdPos As Integer, ByVal cmdLength As Integer, ByRef endPointsXarray() As Integer, ByRef endPointsYarray() As Integer, ByRef endPointsCount As Integer)
        'GOC-2.3.32 3.28 Contingent Line (CLINE)
        'The Contingent Line(CLINE) command draws a series of connected line segments 
        'Name    Type   Range    Description
        'CID     UBIN   x'F96F'  ID of Contingent Line (CLINE) command
        'L       UBIN   4-254    Logical length of command primitive
        'X-coord 1 SBIN -32767 to +32767 X-coordinate of first endpoint
        'Y-coord 1 SBIN -32767 to +32767 Y-coordinate of first endpoint
        '    * !!!!! X-coord N SBIN -32767 to +32767 X-coordinate of Nth F-1
        'Y-coord N SBIN -32767 to +32767 Y-coordinate of Nth endpoint

        endPointsCount = afpFieldData(cmdPos + 1)
        endPointsCount \= 4
        '     End Point
        ReDim endPointsXarray(endPointsCount - 1)
        ReDim endPointsYarray(endPointsCount - 1)

        Dim arrPos As Integer = 2
        For ptCount As Integer = 0 To endPointsCount - 1
            '      In Pels
            '     X-coord
            endPointsXarray(ptCount) = AFP_4BytesToLONG(0, 0, afpFieldData(cmdPos + arrPos + 0), afpFieldData(cmdPos + arrPos + 1), 16, False)
            '       Y-coord
            endPointsYarray(ptCount) = AFP_4BytesToLONG(0, 0, afpFieldData(cmdPos + arrPos + 2), afpFieldData(cmdPos + arrPos + 3), 16, False)

            arrPos += 4
        Next
    End Sub
    Public Sub GOCA_GetCRLINEinfo_Bytes(ByRef afpFieldData() As Byte, ByVal cmdPos As Integer, ByVal cmdLength As Integer, ByRef endPointsXoffsetArray() As Integer, ByRef endPointsYoffsetArray() As Integer, ByRef endPointsCount As Integer)
        'GOC-G2.3.33 3.30 Contingent Relative Line (CRLINE)
        '< GOCA control sequence >
        'The Contingent Relative Line (CRLINE) command draws a series of connected line segments, 
        'the coordinates of which are specified as offsets from the previous position.

        'Name     Type   Range    Description
        'CID      UBIN   x’F96A’  ID of Contingent Relative Line (CRLINE) command
        'L        UBIN   4-254    Logical length of command primtive
        'X-coord 1 SBIN -32767 to +32767 X-coordinate of first endpoint
        'Y-coord 1 SBIN -32767 to +32767 Y-coordinate of first endpoint
        '      * !!!!!  X-coord Nth SBIN -32767 to +32767 X-coordinate of Nth endpoint
        'Y-coord Nth SBIN -32767 to +32767 Y-coordinate of Nth endpoint

        endPointsCount = afpFieldData(cmdPos + 1)
        endPointsCount \= 4
        '     End Point Offset
        ReDim endPointsXoffsetArray(endPointsCount - 1)
        ReDim endPointsYoffsetArray(endPointsCount - 1)

        Dim arrPos As Integer = 2
        For ptCount As Integer = 0 To endPointsCount - 1
            '      In Pels
            '     X-coord
            endPointsXoffsetArray(ptCount) = AFP_4BytesToLONG(0, 0, afpFieldData(cmdPos + arrPos + 0), afpFieldData(cmdPos + arrPos + 1), 16, False)
            '       Y-coord
            endPointsYoffsetArray(ptCount) = AFP_4BytesToLONG(0, 0, afpFieldData(cmdPos + arrPos + 2), afpFieldData(cmdPos + arrPos + 3), 16, False)

            arrPos += 4
        Next
    End Sub
    Public Sub GOCA_GetMRKinfo_Bytes(ByRef afpFieldData() As Byte, ByVal cmdPos As Integer, ByVal cmdLength As Integer, ByRef mrkPointsXarray() As Integer, ByRef mrkPointsYarray() As Integer, ByRef mrkPointsCount As Integer)
        'GOC-2.3.23 3.93 Marker (MRK)
        '< GOCA control sequence >
        'The Marker (MRK) command places the current marker at the specified positions.
        'Name    Type   Range    Description
        'CID     UBIN   x'F966'  ID of Marker (MRK) command
        'L       UBIN     4-254          Logical length of command primitive
        'X-coord 1 SBIN -32767 to +32767 X-coordinate of first endpoint
        'Y-coord 1 SBIN -32767 to +32767 Y-coordinate of first endpoint
        '      * !!!!!   X-coord Nth SBIN -32767 to +32767 X-coordinate of Nth endpoint
        'Y-coord N SBIN -32767 to +32767 Y-coordinate of Nth endpoint
        'Remark
        'The position is determined by placing the bottom-left corner of the first marker symbol at the current position with respect to x and y coordinates.

        mrkPointsCount = afpFieldData(cmdPos + 1)
        mrkPointsCount \= 4
        '     End Point
        ReDim mrkPointsXarray(mrkPointsCount - 1)
        ReDim mrkPointsYarray(mrkPointsCount - 1)

        ' Points start right after the length byte, and each X/Y pair takes 4 bytes.
        Dim arrPos As Integer = 2
        For ptCount As Integer = 0 To mrkPointsCount - 1
            '      In Pels
            '     X-coord
            mrkPointsXarray(ptCount) = AFP_4BytesToLONG(0, 0, afpFieldData(cmdPos + arrPos), afpFieldData(cmdPos + arrPos + 1), 16, False)
            '       Y-coord
            mrkPointsYarray(ptCount) = AFP_4BytesToLONG(0, 0, afpFieldData(cmdPos + arrPos + 2), afpFieldData(cmdPos + arrPos + 3), 16, False)

            arrPos += 4
        Next
    End Sub
    Public Sub GOCA_GetCMRKinfo_Bytes(ByRef afpFieldData() As Byte, ByVal cmdPos As Integer, ByVal cmdLength As Integer, ByRef cmrkPointsXarray() As Integer, ByRef cmrkPointsYarray() As Integer, ByRef cmrkPointsCount As Integer)
        'GOC-2.3.24 3.94 Contingent Marker (CMRK)
        '< GOCA control sequence >
        'The Contingent Marker (CMRK) command places the current marker at the specified position.
        'Name    Type   Range    Description
        'CID     UBIN   x'F967'  ID of Contingent Marker (CMRK) command
        'L       UBIN     4-254          Logical length of command primitive
        'X-coord 1 SBIN -32767 to +32767 X-coordinate of first endpoint
        'Y-coord 1 SBIN -32767 to +32767 Y-coordinate of first endpoint
        '      * !!!!!   X-coord Nth SBIN -32767 to +32767 X-coordinate of first endpoint
        'Y-coord N SBIN -32767 to +32767 Y-coordinate of first endpoint
        'Remark
        'The position is determined by placing the bottom-left corner of the first marker symbol at the current position with respect to x and y coordinates.

        cmrkPointsCount = afpFieldData(cmdPos + 1)
        cmrkPointsCount \= 4
        '     End Point
        ReDim cmrkPointsXarray(cmrkPointsCount - 1)
        ReDim cmrkPointsYarray(cmrkPointsCount - 1)

        Dim arrPos As Integer = 2
        For ptCount As Integer = 0 To cmrkPointsCount - 1
            '      In Pels
            '     X-coord
            cmrkPointsXarray(ptCount) = AFP_4BytesToLONG(0, 0, afpFieldData(cmdPos + arrPos), afpFieldData(cmdPos + arrPos + 1), 16, False)
            '       Y-coord
            cmrkPointsYarray(ptCount) = AFP_4BytesToLONG(0, 0, afpFieldData(cmdPos + arrPos + 2), afpFieldData(cmdPos + arrPos + 3), 16, False)

            arrPos += 4
        Next
    End Sub
    ''' <summary>
    ''' The bytes at cmdPos + 2 and +3 are skipped. The second corner is read signed from +4 to +7,
    ''' and the rounding values unsigned from +8 to +11.
    ''' </summary>
    Public Sub GOCA_GetCBOXinfo_Bytes(ByRef afpFieldData() As Byte, ByVal cmdPos As Integer, ByVal cmdLength As Integer, ByRef boxPosX2 As Integer, ByRef boxPosY2 As Integer, ByRef boxRoundedX As Integer, ByRef boxRoundedY As Integer)
        'GOC-2.3.20 3.12 Contingent Filled Box (CBOX)
        '< GOCA control sequence >
        'The Contingent Filled Box (CBOX) command draws a box between the current position and the specified positions.

        'Name    Type   Range    Description
        'CID     UBIN   x'F956'  ID of Contingent Filled Box (CBOX) command
        'L       UBIN     8, 12          Logical length of command primitive
        'X2-coord SBIN  -32767-+32767 X-coordinate of second position
        'Y2-coord SBIN  -32767-+32767 Y-coordinate of second position
        'Round-X  UBIN  0-32767        Rounding value for X-axis. This field is only present if L = 12.
        'Round-Y  UBIN  0-32767        Rounding value for Y-axis. This field is only present if L = 12.

        boxPosX2 = AFP_4BytesToLONG(&H0, &H0, afpFieldData(cmdPos + 4), afpFieldData(cmdPos + 5), 16, False)
        boxPosY2 = AFP_4BytesToLONG(&H0, &H0, afpFieldData(cmdPos + 6), afpFieldData(cmdPos + 7), 16, False)
        boxRoundedX = AFP_4BytesToLONG(&H0, &H0, afpFieldData(cmdPos + 8), afpFieldData(cmdPos + 9), 0, False)
        boxRoundedY = AFP_4BytesToLONG(&H0, &H0, afpFieldData(cmdPos + 10), afpFieldData(cmdPos + 11), 0, False)
    End Sub
    Public Sub GOCA_GetCHSTinfo_Bytes(ByRef afpFieldData() As Byte, ByVal cmdPos As Integer, ByVal cmdLength As Integer, ByRef chstPosX As Integer, ByRef chstPosY As Integer, ByRef chstText As String)
        'GOC-2.3.24 3.24 Contingent Single-Byte Character String (CHST)
        '< GOCA control sequence >
        'The Contingent Single-Byte Character String (CHST) command draws a string of single-byte 
        'characters beginning at the current position.

        'Name   Type   Range    Description
        'CID    UBIN   x'F96F'  ID of Contigent Single-Byte Character String (CHST) command
        'L      UBIN      6-254         Logical length of command primitive
        'X-coord SBIN  -32767-+32767 X-coordinate of first character
        'Y-coord SBIN  -32767-+32767 Y-coordinate of first character
        'Character-1 GRAPHIC Character First character to be drawn
        '       :         :             :
        'Character-n GRAPHIC Character Last character to be drawn
        chstPosX = AFP_4BytesToLONG(0, 0, afpFieldData(cmdPos + 2), afpFieldData(cmdPos + 3), 16, False)
        chstPosY = AFP_4BytesToLONG(0, 0, afpFieldData(cmdPos + 4), afpFieldData(cmdPos + 5), 16, False)
        Dim textLength As Integer
        textLength = afpFieldData(cmdPos + 1)
        ' L also covers the 4 coordinate bytes, so the text is L - 4 bytes starting at cmdPos + 6.
        ' For example, L = 9 gives 5 characters.
        textLength -= 4
        chstText = ArrayB_GetString(afpFieldData, cmdPos + 2 + 4, textLength)
    End Sub
    ''' <summary>
    ''' Four signed values follow the length byte, in the order of the out parameters: X major, Y
    ''' minor, X minor, Y major.
    ''' </summary>
    Public Sub GOCA_GetSAPinfo_Bytes(ByRef afpFieldData() As Byte, ByVal cmdPos As Integer, ByVal cmdLength As Integer, ByRef sapEndPointXmajor As Integer, ByRef sapEndPointYminor As Integer, ByRef sapEndPointXminor As Integer, ByRef sapEndPointYmajor As Integer)
        'GOC-2.3.54 3.112 Set Arc Parameters (SAP)
        '< GOCA control sequence >
        'The Set Arc Parameters (SAP) command specifies the arc parameters that control 
        'how the current arc (as defined by AAPC, AAPS AAPT, AFARC or AAPRC graphics primitives) is drawn. 
        'The X-axis major diameter end point is defined as the intersection of the line XMAJ = "M"COS(Rotation) and 
        'the arc's profile, where XMAJ is rotated by "Rotation" with respect to the arc's coordinate system and 
        '"Rotation" is the counter-clockwise angle of XMAJ defined in the GOCA. 
        'Unless the ellipse is rotated by 90 degrees or 180 degrees, the X-axis major diameter end point is different 
        'from where the X'-axis intersects the ellipse.
        'Minor axis is defined as the normal axis to the major axis.
        'Name    Type   Range    Description
        'CID     UBIN   x'FD89'  ID of Set Arc Parameters (SAP ) command
        'X-end   SBIN           X-coordinate of X-axis major diameter end point
        'Y-end   SBIN           Y-coordinate of Y-axis minor diameter end point
        'X1-end  SBIN           X-coordinate of X’-axis minoR
        'Y1-end  SBIN           Y-coordinate of Y’-axis major diameter end point

        sapEndPointXmajor = AFP_4BytesToLONG(&H0, &H0, afpFieldData(cmdPos + 2), afpFieldData(cmdPos + 3), 16, False)
        sapEndPointYminor = AFP_4BytesToLONG(&H0, &H0, afpFieldData(cmdPos + 4), afpFieldData(cmdPos + 5), 16, False)
        sapEndPointXminor = AFP_4BytesToLONG(&H0, &H0, afpFieldData(cmdPos + 6), afpFieldData(cmdPos + 7), 16, False)
        sapEndPointYmajor = AFP_4BytesToLONG(&H0, &H0, afpFieldData(cmdPos + 8), afpFieldData(cmdPos + 9), 16, False)
    End Sub
    Public Sub GOCA_GetSCPinfo_Bytes(ByRef afpFieldData() As Byte, ByVal cmdPos As Integer, ByVal cmdLength As Integer, ByRef scpPosX As Integer, ByRef scpPosY As Integer)
        'GOC-2.3.56 3.121 Set Current Position (SCP)
        '< GOCA control sequence >
        'The Set Current Position (SCP) command specifies the current position to be used by subsequent commands.

        'Name    Type   Range    Description
        'CID     UBIN   x'FD8E'  ID of Set Current Position (SCP) command
        'X-coord SBIN           X-coordinate of current position
        'Y-coord SBIN           Y-coordinate of current position

        scpPosX = AFP_4BytesToLONG(&H0, &H0, afpFieldData(cmdPos + 2), afpFieldData(cmdPos + 3), 16, False)
        scpPosY = AFP_4BytesToLONG(&H0, &H0, afpFieldData(cmdPos + 4), afpFieldData(cmdPos + 5), 16, False)
    End Sub

End Class
