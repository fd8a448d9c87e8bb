' Reads AFP structured fields starting at a caller-supplied byte offset, one field at a time
' through AFPfile_ReadField, and hands the bytes of the fields of interest to per-field parsers
' that fill the ByRef outputs. Each walk stops at the object's closing field, at a field length
' below 1, at end of file, or once the offset passes the file size. Every function opens and
' closes the file itself when openFileNumber is below 1; otherwise it uses the caller's open
' handle and leaves it open. The extent readers also total the bytes of every field they read. The
' TLE readers collect tag triples into three parallel string arrays.
Option Strict Off
Option Explicit On

Partial Friend Class clsAFP

    ''' <summary>
    ''' Three-byte structured field identifiers, compared with the afpID that AFPfile_ReadField
    ''' returns, to pick which parser gets a field's bytes.
    ''' </summary>
    Public Const AFP_BPG As Integer = &HD3A8AF 'BEGIN PAGE
    Public Const AFP_PGD As Integer = &HD3A6AF 'PAGE DESCRIPTOR
    Public Const AFP_EPG As Integer = &HD3A9AF 'END PAGE
    Public Const AFP_BIM As Integer = &HD3A8FB 'BEGIN IMAGE
    Public Const AFP_OBP As Integer = &HD3AC6B 'OBJECT AREA POSITION
    Public Const AFP_IPD As Integer = &HD3EEFB 'IMAGE PICTURE DATA
    Public Const AFP_EIM As Integer = &HD3A9FB 'END IMAGE
    Public Const AFP_BGR As Integer = &HD3A8BB 'BEGIN GRAPHICS
    Public Const AFP_MGO As Integer = &HD3ABBB 'MAP GRAPHICS OBJECT
    Public Const AFP_GDD As Integer = &HD3A6BB 'GRAPHICS DATA DESCRIPTOR    
    Public Const AFP_EGR As Integer = &HD3A9BB 'END GRAHICS
    Public Const AFP_EBC As Integer = &HD3A9EB 'END BARCODE
    Public Const AFP_BDD As Integer = &HD3A6EB 'BARCODE DATA DESCRIPTOR    
    Public Const AFP_TLE As Integer = &HD3A090 'TAG LOGICAL ELEMENT    
    Public Const AFP_BNG As Integer = &HD3A8AD 'BEGIN NAME GROUP
    Public Const AFP_ENG As Integer = &HD3A9AD 'END NAME GROUP
    Public Const AFP_BPM As Integer = &HD3A8CB 'BEGIN PAGE MAP
    Public Const AFP_LNC As Integer = &HD3AAE7 'LINE COUNT        
    Public Const AFP_LND As Integer = &HD3A6E7 'LINE DESCRIPTOR

    ''' <summary>
    ''' IOCA command identifier that AFPread_GetObjectInfo_BIM counts, inside IPD field data, to
    ''' produce ipdNumTiles.
    ''' </summary>
    Public Const IOCA_FIELD_BTL As Integer = &H8C


    ''' <summary>
    ''' Walks an image object from bimOffset through its EIM field. Returns the OBD area size and
    ''' resolution, the OBP area position, the IDD size and resolution, the object name, and the
    ''' total byte length of the object. Returns True on a normal walk and False with zeroed outputs
    ''' on any error.
    ''' </summary>
    Public Function AFPread_GetObjectExtents_BIM(ByVal afpFileName As String, ByVal bimOffset As Long, ByRef obdWidth As Integer, ByRef obdHeight As Integer, ByRef obdDPIx As Integer, ByRef obdDPIy As Integer, ByRef obpAreaPosX As Integer, ByRef obpAreaPosY As Integer, ByRef iddWidth As Integer, ByRef iddHeight As Integer, ByRef iddDPIx As Integer, ByRef iddDPIy As Integer, ByRef bimExtentBYTES As Integer, ByRef bimName As String, Optional ByVal openFileNumber As Integer = -1) As Boolean
        Dim afpID As Integer
        Dim afpLenINT As Integer
        Dim fnumAFP As Integer
        Dim faL As Long
        Dim L As Long
        Dim abin() As Byte
        Dim orientIL As Integer
        Dim obpAreaRotX As Integer
        Dim obpAreaRotY As Integer
        Dim obpContentPosX As Integer
        Dim obpContentPosY As Integer
        Dim obpContentRotX As Integer
        Dim obpContentRotY As Integer
        Dim obpOrientationBL As Byte

        ' Outputs are cleared first, so any field missing from the object comes back as 0 or an
        ' empty name.
        obdWidth = 0
        obdHeight = 0
        obdDPIx = 0
        obdDPIy = 0
        obpAreaPosX = 0
        obpAreaPosY = 0
        iddWidth = 0
        iddHeight = 0
        iddDPIx = 0
        iddDPIy = 0
        bimName = ""
        bimExtentBYTES = 0

        '--- BIM objects appear to span multiple x'5A', x'D3', x'xx', x'xx' fields, ASCII fields...

        On Error GoTo FRBIMerror
        ' Handle ownership: below 1 means this function opens the file and must close it; a
        ' caller's handle is never closed here.
        If openFileNumber < 1 Then
            FileNum_OpenBINARY_ReadOnly(afpFileName, fnumAFP)
        Else
            fnumAFP = openFileNumber
        End If

        ' The file size bounds the walk, so a missing EIM cannot carry the offset past the data.
        faL = FileNum_GetFileSize(fnumAFP)
        ' Errors while walking the fields are also routed to FRBIMerror, which closes a file opened
        ' here and gives the False result with zeroed outputs.
        On Error GoTo FRBIMerror

        ' L is the byte offset of the current field. Each pass reads the field's ID and length at
        ' L, then advances L by that length to reach the next field.
        L = bimOffset
        Do While L <= faL
            Call AFPfile_ReadField(afpFileName, L, afpID, afpLenINT, fnumAFP)
            ' A length below 1 would leave L unchanged and loop forever, so it ends the walk.
            If afpLenINT < 1 Then Exit Do
            ' The length is added before the ID is checked, so the closing EIM is included. For
            ' example, fields of 25, 30, 40 and 17 bytes ending at EIM give bimExtentBYTES = 112.
            bimExtentBYTES = (bimExtentBYTES + afpLenINT)
            Select Case afpID
                Case AFP_EIM
                    Exit Do
                Case AFP_BIM
                    ' The buffer is sized to exactly this field's length, and its bytes are read
                    ' from L, so the parser sees only this field.
                    ReDim abin(afpLenINT - 1)
                    FileNum_Binary_GetBytes(fnumAFP, L, -1, abin)
                    Call AFP_GetBIMinfo_Bytes(abin, afpLenINT, bimName, "", "", "")
                    ' The name is held in EBCDIC in the field and is converted before it is
                    ' returned.
                    bimName = AFP_ebcdic2ascii_String(bimName)
                Case AFP_OBD
                    ReDim abin(afpLenINT - 1)
                    FileNum_Binary_GetBytes(fnumAFP, L, -1, abin)
                    Call AFP_GetOBDinfo_Bytes(abin, afpLenINT, obdWidth, obdHeight, obdDPIx, obdDPIy, orientIL)
                Case AFP_IDD
                    ReDim abin(afpLenINT - 1)
                    FileNum_Binary_GetBytes(fnumAFP, L, -1, abin)
                    Call AFP_GetIDDinfo_Bytes(abin, afpLenINT, iddWidth, iddHeight, iddDPIx, iddDPIy, 0, 0)
                    ' The image size is recomputed from the object area rather than kept from the
                    ' IDD. For example, obdWidth 2400 at obdDPIx 1440 with iddDPIx 240 gives
                    ' 2400*240/1440 = 400. This depends on the OBD field coming before the IDD in
                    ' the object, so that obdDPIx and obdDPIy are already set. Without them the
                    ' IDD size is kept as read.
                    If obdDPIx <> 0 Then iddWidth = CInt((obdWidth * iddDPIx) / obdDPIx)
                    If obdDPIy <> 0 Then iddHeight = CInt((obdHeight * iddDPIy) / obdDPIy)
                Case AFP_OBP
                    ReDim abin(afpLenINT - 1)
                    FileNum_Binary_GetBytes(fnumAFP, L, -1, abin)
                    ' Only the area position leaves this function; the rotations, content position
                    ' and orientation are read into locals and dropped.
                    Call AFP_GetOBPinfo_Bytes(abin, obpAreaPosX, obpAreaPosY, obpAreaRotX, obpAreaRotY, obpContentPosX, obpContentPosY, obpContentRotX, obpContentRotY, obpOrientationBL)
                Case Else
                    'dont care
            End Select
            L = L + afpLenINT
            ' A second stop, for the case where reading has reached the physical end of the file
            ' before L exceeds faL.
            If FileNum_IsEOF(fnumAFP) = True Then Exit Do
        Loop

        ' Closes the file only when it was opened above.
        If openFileNumber < 1 Then Call FileNum_Close(fnumAFP)
        AFPread_GetObjectExtents_BIM = True

FRBIMcleanUP:
        ' Keeps the success path from falling into the error handler below.
        Exit Function
FRBIMerror:
        ' Any error during the open or the walk lands here. Every output is reset so the caller
        ' never gets a partial mix of parsed values.
        obdWidth = 0
        obdHeight = 0
        obdDPIx = 0
        obdDPIy = 0
        obpAreaPosX = 0
        obpAreaPosY = 0
        iddWidth = 0
        iddHeight = 0
        iddDPIx = 0
        iddDPIy = 0
        bimName = ""
        bimExtentBYTES = 0
        If openFileNumber < 1 Then Call FileNum_Close(fnumAFP)
        AFPread_GetObjectExtents_BIM = False
    End Function

    ''' <summary>
    ''' Walks a page map from bpmOffset and returns the PGD page size and resolution, the LNC line
    ''' count, the LND offsets and orientations, the map name, and the total bytes read. Returns
    ''' True when the walk ends normally.
    ''' </summary>
    Public Function AFPread_GetObjectInfo_BPM(ByVal afpFileName As String, ByVal bpmOffset As Long, ByRef pgdWidth As Integer, ByRef pgdHeight As Integer, ByRef pgdDPIx As Integer, ByRef pgdDPIy As Integer,
                                         ByRef lndCount As Integer, ByRef lndOffsetX As Integer, ByRef lndOffsetY As Integer, ByRef lndOrientIL As Integer, ByRef lndOrientBL As Integer, ByRef bpmExtentBYTES As Integer, ByRef bpmName As String, Optional ByVal openFileNumber As Integer = -1) As Boolean
        Dim afpID As Integer
        Dim afpLenINT As Integer
        Dim fnumAFP As Integer
        Dim faL As Long
        Dim L As Long
        Dim abin() As Byte

        pgdWidth = 0
        pgdHeight = 0
        pgdDPIx = 0
        pgdDPIy = 0
        lndCount = 0
        lndOffsetX = 0
        lndOffsetY = 0
        lndOrientIL = 0
        lndOrientBL = 0
        bpmExtentBYTES = 0

        '--- BPM objects appear to span multiple x'5A', x'D3', x'xx', x'xx' fields, ASCII fields...

        On Error GoTo FRBPMerror
        If openFileNumber < 1 Then
            FileNum_OpenBINARY_ReadOnly(afpFileName, fnumAFP)
        Else
            fnumAFP = openFileNumber
        End If

        faL = FileNum_GetFileSize(fnumAFP)
        ' From here the error handler is off. Only the open and size steps route to FRBPMerror; an
        ' error while walking fields goes to the caller.
        On Error GoTo 0

        L = bpmOffset
        Do While L <= faL
            Call AFPfile_ReadField(afpFileName, L, afpID, afpLenINT, fnumAFP)
            If afpLenINT < 1 Then Exit Do
            bpmExtentBYTES = (bpmExtentBYTES + afpLenINT)
            Select Case afpID
                ' Either of these two IDs ends the walk. Its length has already been added to
                ' bpmExtentBYTES.
                Case &HD3A9CB, &HD3A9CE
                    Exit Do
                Case AFP_BPM
                    ReDim abin(afpLenINT - 1)
                    FileNum_Binary_GetBytes(fnumAFP, L, -1, abin)
                    ' The name parser takes only the bytes, not the length, unlike the LND parser
                    ' below.
                    Call AFP_GetBPMinfo_Bytes(abin, bpmName)
                Case AFP_PGD
                    ReDim abin(afpLenINT - 1)
                    FileNum_Binary_GetBytes(fnumAFP, L, -1, abin)
                    Call AFP_GetPGDinfo_Bytes(abin, pgdWidth, pgdHeight, pgdDPIx, pgdDPIy)
                Case AFP_LNC
                    ReDim abin(afpLenINT - 1)
                    FileNum_Binary_GetBytes(fnumAFP, L, -1, abin)
                    Call AFP_GetLNCinfo_Bytes(abin, lndCount)
                Case AFP_LND
                    ReDim abin(afpLenINT - 1)
                    FileNum_Binary_GetBytes(fnumAFP, L, -1, abin)
                    ' LND parsing also gets the field length, along with the offset and
                    ' orientation outputs.
                    Call AFP_GetLNDinfo_Bytes(abin, afpLenINT, lndOffsetX, lndOffsetY, lndOrientIL, lndOrientBL)
                Case Else
                    'don't care
            End Select
            L = L + afpLenINT
            If FileNum_IsEOF(fnumAFP) = True Then Exit Do
        Loop

        If openFileNumber < 1 Then FileNum_Close(fnumAFP)
        AFPread_GetObjectInfo_BPM = True

FRBPMcleanUP:
        Exit Function
FRBPMerror:
        ' Only the handle is dealt with here; the outputs keep whatever they held when the error
        ' was raised.
        If openFileNumber < 1 Then FileNum_Close(fnumAFP)
        AFPread_GetObjectInfo_BPM = False
    End Function

    ''' <summary>
    ''' A fuller reader for the same image object walk as AFPread_GetObjectExtents_BIM. It also
    ''' returns the OBP rotations and content position, a pixel colour, the MIO mapping type and a
    ''' tile count. The IDD size is returned as read, without rescaling against the OBD resolution.
    ''' </summary>
    Public Function AFPread_GetObjectInfo_BIM(ByVal afpFileName As String, ByVal bimOffset As Long,
     ByRef obdWidth As Integer, ByRef obdHeight As Integer, ByRef obdDPIx As Integer, ByRef obdDPIy As Integer,
     ByRef obpAreaPosX As Integer, ByRef obpAreaPosY As Integer, ByRef obpAreaRotX As Integer, ByRef obpAreaRotY As Integer, ByRef obpContentPosX As Integer, ByRef obpContentPosY As Integer, ByRef obpContentRotX As Integer, ByRef obpContentRotY As Integer,
     ByRef iddWidth As Integer, ByRef iddHeight As Integer, ByRef iddDPIx As Integer, ByRef iddDPIy As Integer, ByRef iddPixelColor As Integer,
     ByRef mioMappingType As Byte, ByRef ipdNumTiles As Integer, ByRef bimExtentBYTES As Integer, ByRef bimName As String,
     Optional ByVal openFileNumber As Integer = -1) As Boolean

        Dim afpID As Integer
        Dim afpLenINT As Integer
        Dim fnumAFP As Integer
        Dim faL As Long
        Dim L As Long
        Dim abin() As Byte
        Dim orientIL As Integer
        Dim imagePrimaryFieldLenINT As Integer
        Dim IOCAid As Integer
        Dim IOCAlengthINT As Integer
        Dim IOCAoffsetINT As Integer
        Dim obpOrientationBL As Byte

        obdWidth = 0
        obdHeight = 0
        obdDPIx = 0
        obdDPIy = 0
        obpAreaPosX = 0
        obpAreaPosY = 0
        obpAreaRotX = 0
        obpAreaRotY = 0
        obpContentPosX = 0
        obpContentPosY = 0
        obpContentRotX = 0
        obpContentRotY = 0
        iddWidth = 0
        iddHeight = 0
        iddDPIx = 0
        iddDPIy = 0
        iddPixelColor = 0
        mioMappingType = 0
        ipdNumTiles = 0
        bimName = ""
        bimExtentBYTES = 0

        '--- BIM objects appear to span multiple x'5A', x'D3', x'xx', x'xx' fields, ASCII fields...

        On Error GoTo FRBIMerror
        If openFileNumber < 1 Then
            FileNum_OpenBINARY_ReadOnly(afpFileName, fnumAFP)
        Else
            fnumAFP = openFileNumber
        End If

        faL = FileNum_GetFileSize(fnumAFP)
        On Error GoTo 0

        L = bimOffset
        Dim firstIPD As Boolean = False
        Dim vbyte(0) As Byte

        Do While L <= faL
            Call AFPfile_ReadField(afpFileName, L, afpID, afpLenINT, fnumAFP)
            If afpLenINT < 1 Then Exit Do
            bimExtentBYTES = (bimExtentBYTES + afpLenINT)
            Select Case afpID
                Case AFP_EIM
                    Exit Do
                Case AFP_BIM
                    ReDim abin(afpLenINT - 1)
                    FileNum_Binary_GetBytes(fnumAFP, L, -1, abin)
                    Call AFP_GetBIMinfo_Bytes(abin, afpLenINT, bimName, "", "", "")
                    bimName = AFP_ebcdic2ascii_String(bimName)
                Case AFP_OBD
                    ReDim abin(afpLenINT - 1)
                    FileNum_Binary_GetBytes(fnumAFP, L, -1, abin)
                    Call AFP_GetOBDinfo_Bytes(abin, afpLenINT, obdWidth, obdHeight, obdDPIx, obdDPIy, orientIL)
                Case AFP_IDD
                    ReDim abin(afpLenINT - 1)
                    FileNum_Binary_GetBytes(fnumAFP, L, -1, abin)
                    ' The last argument receives a value that is then passed to the colour
                    ' converter below, rather than being returned directly.
                    Call AFP_GetIDDinfo_Bytes(abin, afpLenINT, iddWidth, iddHeight, iddDPIx, iddDPIy, 0, imagePrimaryFieldLenINT)
                    ' The colour is taken from that IDD value through AFP_ColorCode2ColorRGB, with
                    ' zeros for the remaining arguments.
                    iddPixelColor = AFP_ColorCode2ColorRGB(imagePrimaryFieldLenINT, 0, 0, 0)
                Case AFP_OBP
                    ReDim abin(afpLenINT - 1)
                    FileNum_Binary_GetBytes(fnumAFP, L, -1, abin)
                    Call AFP_GetOBPinfo_Bytes(abin, obpAreaPosX, obpAreaPosY, obpAreaRotX, obpAreaRotY, obpContentPosX, obpContentPosY, obpContentRotX, obpContentRotY, obpOrientationBL)
                Case AFP_MIO
                    ReDim abin(afpLenINT - 1)
                    FileNum_Binary_GetBytes(fnumAFP, L, -1, abin)
                    ' The MIO parser stores the mapping type byte directly in the ByRef output.
                    Call AFP_GetMIOinfo_Bytes(abin, afpLenINT, mioMappingType)
                Case AFP_IPD
                    ReDim abin(afpLenINT - 1)
                    FileNum_Binary_GetBytes(fnumAFP, L, -1, abin)
                    ' The IOCA commands start at byte 9 of the field when the byte at index 3 is
                    ' &HD3, and at byte 8 otherwise. The length check keeps index 3 inside the
                    ' buffer.
                    If afpLenINT > 3 AndAlso abin(3) = &HD3 Then
                        IOCAoffsetINT = 9
                    Else
                        IOCAoffsetINT = 8
                    End If
                    ' Walks the IOCA commands inside this one field, each found at IOCAoffsetINT
                    ' and stepped over by its own length. The walk stops before the last byte.
                    Do While IOCAoffsetINT < afpLenINT - 1
                        Call AFPfield_ReadIOCAcommand_Bytes(abin, IOCAoffsetINT, IOCAid, IOCAlengthINT)
                        ' A zero or negative command length would stall the offset, so it ends
                        ' this field's command walk.
                        If IOCAlengthINT < 1 Then Exit Do
                        Select Case IOCAid
                            Case IOCA_FIELD_BTL
                                ' Tiles are counted across every IPD field in the object, not
                                ' reset per field. For example, two IPD fields holding 2 and 3
                                ' such commands give ipdNumTiles = 5.
                                ipdNumTiles = ipdNumTiles + 1
                            Case Else
                                'don't care
                        End Select
                        ' Moves to the next command. The field walk then continues at L plus the
                        ' field length, whatever offset this inner loop reached.
                        IOCAoffsetINT = (IOCAoffsetINT + IOCAlengthINT)
                    Loop
                Case Else
                    'dont care
            End Select
            L = L + afpLenINT
            If FileNum_IsEOF(fnumAFP) = True Then Exit Do
        Loop


        If openFileNumber < 1 Then FileNum_Close(fnumAFP)
        AFPread_GetObjectInfo_BIM = True

FRBIMcleanUP:
        Exit Function
FRBIMerror:
        ' The error path resets the outputs to the same zero values set at the start.
        obdWidth = 0
        obdHeight = 0
        obdDPIx = 0
        obdDPIy = 0
        obpAreaPosX = 0
        obpAreaPosY = 0
        obpAreaRotX = 0
        obpAreaRotY = 0
        obpContentPosX = 0
        obpContentPosY = 0
        obpContentRotX = 0
        obpContentRotY = 0
        iddWidth = 0
        iddHeight = 0
        iddDPIx = 0
        iddDPIy = 0
        imagePrimaryFieldLenINT = 0
        mioMappingType = 0
        ipdNumTiles = 0
        bimName = ""
        bimExtentBYTES = 0
        If openFileNumber < 1 Then FileNum_Close(fnumAFP)
        AFPread_GetObjectInfo_BIM = False
    End Function

    ''' <summary>
    ''' Walks one page from afpPageOffset through its EPG field. It collects the name, value name
    ''' and value data of each TLE into three parallel arrays, and takes the page name from BPG.
    ''' Returns True on a normal walk; on failure it returns False with pageTLEcount set to -1.
    ''' </summary>
    Public Function AFPread_GetPageTLEarray(ByVal afpFileName As String, ByVal afpPageOffset As Long, ByRef pageTLEnames() As String, ByRef pageTLEvalNames() As String, ByRef pageTLEvalDatas() As String, ByRef pageTLEcount As Integer, ByRef pageName As String, Optional ByVal openFileNumber As Integer = -1) As Boolean
        Dim afpID As Integer
        Dim afpLenINT As Integer
        Dim fnumAFP As Integer
        Dim faL As Long
        Dim L As Long
        Dim abin() As Byte
        Dim TLEname As String
        Dim TLEevalNames As String
        Dim TLEevalDatas As String
        Dim sAFPobjectNM As String
        Dim sAFPobjectNMeval As String

        '--- PGDs

        ReDim pageTLEnames(0)
        ' Each array starts with a single empty slot. With no TLEs, UBound is 0 while pageTLEcount
        ' is 0, so callers must rely on the count rather than the array bounds.
        ReDim pageTLEvalNames(0)
        ReDim pageTLEvalDatas(0)
        pageName = ""
        pageTLEcount = 0

        On Error GoTo FRerror
        If openFileNumber < 1 Then
            FileNum_OpenBINARY_ReadOnly(afpFileName, fnumAFP)
        Else
            fnumAFP = openFileNumber
        End If

        faL = FileNum_GetFileSize(fnumAFP)

        sAFPobjectNM = ""
        sAFPobjectNMeval = ""
        TLEevalDatas = ""
        TLEevalNames = ""
        TLEname = ""

        ' The handler covers only opening and sizing; errors in the field walk go to the caller.
        On Error GoTo 0

        L = afpPageOffset
        ' Here the walk needs a field to start strictly before the file size.
        Do While L < faL

            Call AFPfile_ReadField("", L, afpID, afpLenINT, fnumAFP)
            If afpLenINT < 1 Then Exit Do
            Select Case afpID
                Case AFP_TLE
                    ReDim abin(afpLenINT - 1)
                    FileNum_Binary_GetBytes(fnumAFP, L, -1, abin)
                    ' The two object-name outputs of the parser are read into locals and not
                    ' returned.
                    Call AFP_GetTLEinfo_Bytes(abin, afpLenINT, TLEname, TLEevalNames, TLEevalDatas, sAFPobjectNMeval, sAFPobjectNM)
                    ' The three arrays grow by one in step, so the same index holds one TLE's
                    ' triple. For example, after three TLEs each array spans indices 0 to 2 and
                    ' pageTLEcount is 3.
                    ReDim Preserve pageTLEnames(pageTLEcount)
                    ReDim Preserve pageTLEvalNames(pageTLEcount)
                    ReDim Preserve pageTLEvalDatas(pageTLEcount)
                    pageTLEnames(pageTLEcount) = TLEname
                    pageTLEvalNames(pageTLEcount) = TLEevalNames
                    pageTLEvalDatas(pageTLEcount) = TLEevalDatas
                    pageTLEcount = pageTLEcount + 1
                Case AFP_BPG
                    ReDim abin(afpLenINT - 1)
                    FileNum_Binary_GetBytes(fnumAFP, L, -1, abin)
                    ' Only the page name is kept from BPG; the other parser outputs get literals.
                    Call AFP_GetBPGinfo_Bytes(abin, afpLenINT, pageName, "", 0, 0)
                Case AFP_EPG
                    ' The page ends at EPG, so TLEs after it belong to later pages and are not
                    ' collected.
                    Exit Do
                Case Else
                    'dont care 
            End Select
            L = L + afpLenINT
            If FileNum_IsEOF(fnumAFP) = True Then Exit Do
        Loop

        If openFileNumber < 1 Then Call FileNum_Close(fnumAFP)
        AFPread_GetPageTLEarray = True

FRclean:
        Exit Function
FRerror:
        If openFileNumber < 1 Then Call FileNum_Close(fnumAFP)
        ReDim pageTLEnames(0)
        ReDim pageTLEvalNames(0)
        ReDim pageTLEvalDatas(0)
        ' A count of -1 tells a failed read apart from a page that simply has no TLEs (count 0).
        pageTLEcount = -1
        AFPread_GetPageTLEarray = False
    End Function

    ''' <summary>
    ''' Walks a named page group from bngNamedGroupOffset through its ENG field. It collects the
    ''' group-level TLEs, counts the pages, reads the group name from BNG and reports the ENG
    ''' offset. Returns True on a normal walk; on failure it returns False with the counts set to
    ''' -1.
    ''' </summary>
    Public Function AFPread_GetPageGroupTLEarray(ByVal afpFileName As String,
     ByVal bngNamedGroupOffset As Long, ByRef pagegroupTLEnames() As String, ByRef pagegroupTLEvalNames() As String,
     ByRef pagegroupTLEvalDatas() As String, ByRef pagegroupTLEcount As Integer, ByRef pagegroupNumPages As Integer,
     ByRef bngName As String, ByRef retENGoffset As Long, Optional ByVal openFileNumber As Integer = -1) As Boolean

        Dim afpID As Integer
        Dim afpLenINT As Integer
        Dim fnumAFP As Integer
        Dim faL As Long
        Dim L As Long
        Dim abin() As Byte
        Dim TLEname As String
        Dim TLEevalNames As String
        Dim TLEevalDatas As String
        Dim sAFPobjectNM As String
        Dim sAFPobjectNMeval As String
        Dim firstPageFound As Boolean

        ReDim pagegroupTLEnames(0)
        ReDim pagegroupTLEvalNames(0)
        ReDim pagegroupTLEvalDatas(0)
        pagegroupTLEcount = 0
        pagegroupNumPages = 0

        On Error GoTo FRerror
        If openFileNumber < 1 Then
            FileNum_OpenBINARY_ReadOnly(afpFileName, fnumAFP)
        Else
            fnumAFP = openFileNumber
        End If

        faL = FileNum_GetFileSize(fnumAFP)

        sAFPobjectNM = ""
        sAFPobjectNMeval = ""
        TLEevalDatas = ""
        TLEevalNames = ""
        TLEname = ""
        firstPageFound = False

        On Error GoTo 0

        L = bngNamedGroupOffset
        Do While L < faL

            Call AFPfile_ReadField("", L, afpID, afpLenINT, fnumAFP)
            If afpLenINT < 1 Then Exit Do
            Select Case afpID
                ' TLEs are kept only until the first BPG. After it they are treated as page-level
                ' and skipped without being read.
                Case AFP_TLE
                    If firstPageFound = False Then 'pagegroup-level TLEs only
                        ReDim abin(afpLenINT - 1)
                        FileNum_Binary_GetBytes(fnumAFP, L, -1, abin)
                        Call AFP_GetTLEinfo_Bytes(abin, afpLenINT, TLEname, TLEevalNames, TLEevalDatas, sAFPobjectNMeval, sAFPobjectNM)
                        ReDim Preserve pagegroupTLEnames(pagegroupTLEcount)
                        ReDim Preserve pagegroupTLEvalNames(pagegroupTLEcount)
                        ReDim Preserve pagegroupTLEvalDatas(pagegroupTLEcount)
                        pagegroupTLEnames(pagegroupTLEcount) = TLEname
                        pagegroupTLEvalNames(pagegroupTLEcount) = TLEevalNames
                        pagegroupTLEvalDatas(pagegroupTLEcount) = TLEevalDatas
                        pagegroupTLEcount = pagegroupTLEcount + 1
                    End If
                Case AFP_BNG
                    ReDim abin(afpLenINT - 1)
                    FileNum_Binary_GetBytes(fnumAFP, L, -1, abin)
                    Call AFP_GetBNGinfo_Bytes(abin, afpLenINT, bngName, "")
                ' retENGoffset is written only here, as the start offset of the ENG field. If the
                ' walk ends another way, it keeps the value the caller passed in.
                Case AFP_ENG
                    retENGoffset = L 'useful to know for various reasons
                    Exit Do
                Case AFP_BPG
                    ' Pages are counted by BPG fields alone, without reading their bytes. For
                    ' example, three BPG fields before ENG give pagegroupNumPages = 3.
                    pagegroupNumPages = (pagegroupNumPages + 1)
                    firstPageFound = True
                Case Else
                    'don't care
            End Select
            L = L + afpLenINT
            If FileNum_IsEOF(fnumAFP) = True Then Exit Do
        Loop

        If openFileNumber < 1 Then Call FileNum_Close(fnumAFP)
        AFPread_GetPageGroupTLEarray = True

FRclean:
        Exit Function
FRerror:
        If openFileNumber < 1 Then Call FileNum_Close(fnumAFP)
        ReDim pagegroupTLEnames(0)
        ReDim pagegroupTLEvalNames(0)
        ReDim pagegroupTLEvalDatas(0)
        ' Both counts are set to -1 so a failed read is not mistaken for an empty group.
        pagegroupTLEcount = -1
        pagegroupNumPages = -1
        AFPread_GetPageGroupTLEarray = False
    End Function

    ''' <summary>
    ''' Walks a bar code object from bbcOffset through EBC. It gathers the name, the BDD size,
    ''' resolution and colour, the OBD area and the OBP placement. It then converts the placed box
    ''' through the OBP rotation into a normalised position and size, and returns the total bytes
    ''' read.
    ''' </summary>
    Public Function AFPread_GetObjectExtents_BBC(ByVal afpFileName As String, ByVal bbcOffset As Long,
     ByRef obdWidth As Integer, ByRef obdHeight As Integer, ByRef obdDPIx As Integer, ByRef obdDPIy As Integer,
     ByRef obpAreaPosX As Integer, ByRef obpAreaPosY As Integer, ByRef bbcExtentBYTES As Integer, ByRef bbcName As String,
     ByRef bddWidth As Integer, ByRef bddHeight As Integer, ByRef bddDPIx As Integer, ByRef bddDPIy As Integer, ByRef bddColorRGB As Integer,
     Optional ByVal openFileNumber As Integer = -1) As Boolean

        Dim afpID As Integer
        Dim afpLenINT As Integer
        Dim fnumAFP As Integer
        Dim faL As Long
        Dim L As Long
        Dim abin() As Byte
        Dim orientIL As Integer
        Dim bddColorCode As Integer
        Dim obpAreaRotX As Integer
        Dim obpAreaRotY As Integer
        Dim obpContentPosX As Integer
        Dim obpContentPosY As Integer
        Dim obpContentRotX As Integer
        Dim obpContentRotY As Integer
        Dim obpOrientationBL As Byte
        Dim getX1 As Integer
        Dim getY1 As Integer
        Dim getX2 As Integer
        Dim getY2 As Integer

        obdWidth = 0
        obdHeight = 0
        obdDPIx = 0
        obdDPIy = 0
        obpAreaPosX = 0
        obpAreaPosY = 0
        bddWidth = 0
        bddHeight = 0
        bddDPIx = 0
        bddDPIy = 0
        bbcName = ""
        bbcExtentBYTES = 0

        On Error GoTo FRerror
        If openFileNumber < 1 Then
            FileNum_OpenBINARY_ReadOnly(afpFileName, fnumAFP)
        Else
            fnumAFP = openFileNumber
        End If

        faL = FileNum_GetFileSize(fnumAFP)
        On Error GoTo 0

        L = bbcOffset
        Dim tempValue As Integer

        Do While L <= faL
            Call AFPfile_ReadField(afpFileName, L, afpID, afpLenINT, fnumAFP)
            If afpLenINT < 1 Then Exit Do
            bbcExtentBYTES = (bbcExtentBYTES + afpLenINT)
            Select Case afpID
                Case AFP_EBC
                    Exit Do
                ' AFP_BBC is compared against afpID the same way as the identifiers declared at
                ' the top.
                Case AFP_BBC
                    ReDim abin(afpLenINT - 1)
                    FileNum_Binary_GetBytes(fnumAFP, L, -1, abin)
                    Call AFP_GetBBCinfo_Bytes(abin, afpLenINT, bbcName, "", "", "")
                    ' The BBC name is read as EBCDIC and converted for display.
                    bbcName = AFP_ebcdic2ascii_String(bbcName)
                Case AFP_BDD
                    ReDim abin(afpLenINT - 1)
                    FileNum_Binary_GetBytes(fnumAFP, L, -1, abin)
                    ' Only the resolution, size and colour code are taken from BDD; the remaining
                    ' parser arguments are literals.
                    Call AFP_GetBDDinfo_Bytes(abin, afpLenINT, bddDPIx, bddDPIy, bddWidth, bddHeight, 0, 0, 0, bddColorCode, 0.0, 0.0, 0, 0.0)
                    ' The BDD colour code is converted to an RGB value through
                    ' AFP_ColorCode2ColorRGB before it is returned.
                    bddColorRGB = AFP_ColorCode2ColorRGB(bddColorCode, 0, 0, 0)
                Case AFP_OBD
                    ReDim abin(afpLenINT - 1)
                    FileNum_Binary_GetBytes(fnumAFP, L, -1, abin)
                    Call AFP_GetOBDinfo_Bytes(abin, afpLenINT, obdWidth, obdHeight, obdDPIx, obdDPIy, orientIL)
                Case AFP_OBP
                    ReDim abin(afpLenINT - 1)
                    FileNum_Binary_GetBytes(fnumAFP, L, -1, abin)
                    Call AFP_GetOBPinfo_Bytes(abin, obpAreaPosX, obpAreaPosY, obpAreaRotX, obpAreaRotY, obpContentPosX, obpContentPosY, obpContentRotX, obpContentRotY, obpOrientationBL)
                Case Else
                    'dont care
            End Select
            L = L + afpLenINT
            If FileNum_IsEOF(fnumAFP) = True Then Exit Do
        Loop

        ' coord system is defined in OBP command
        Call AFPcoordinate_GetIBfromXY(obpAreaPosX, obpAreaPosY, obpAreaRotX, obpAreaRotY, obdWidth, obdHeight, getX1, getY1)
        ' Both corners are converted from the position as read, through the OBP rotation.
        ' The coordinate system comes from OBP, so OBD and OBP must both have been read by now.
        Call AFPcoordinate_GetIBfromXY(obpAreaPosX + bddWidth, obpAreaPosY + bddHeight, obpAreaRotX, obpAreaRotY, obdWidth, obdHeight, getX2, getY2)
        obpAreaPosX = getX1
        obpAreaPosY = getY1
        ' The rotation can put the second corner before the first, so the corners are swapped to
        ' make getX1 <= getX2. For example, getX1 = 500 and getX2 = 200 become 200 and 500, giving
        ' bddWidth = 300.
        If getX2 < getX1 Then
            tempValue = getX1
            getX1 = getX2
            getX2 = tempValue
        End If
        ' The same ordering is applied to Y, so bddHeight is never negative.
        If getY2 < getY1 Then
            tempValue = getY1
            getY1 = getY2
            getY2 = tempValue
        End If
        ' The returned position is the lower corner of the converted box, and bddWidth and
        ' bddHeight are replaced by its converted extent rather than the values read from BDD.
        obpAreaPosX = getX1
        obpAreaPosY = getY1
        bddWidth = getX2 - getX1
        bddHeight = getY2 - getY1

        If openFileNumber < 1 Then Call FileNum_Close(fnumAFP)
        AFPread_GetObjectExtents_BBC = True

FRclean:
        Exit Function
FRerror:
        ' Resets the same outputs that were cleared at the start, so a failure returns no partial
        ' box.
        obdWidth = 0
        obdHeight = 0
        obdDPIx = 0
        obdDPIy = 0
        obpAreaPosX = 0
        obpAreaPosY = 0
        bddWidth = 0
        bddHeight = 0
        bddDPIx = 0
        bddDPIy = 0
        bbcName = ""
        bbcExtentBYTES = 0
        If openFileNumber < 1 Then Call FileNum_Close(fnumAFP)
        AFPread_GetObjectExtents_BBC = False
    End Function

    ''' <summary>
    ''' Walks a graphics object from bgrOffset through EGR. It returns the OBD area size and
    ''' resolution, the OBP area position, the GDD window resolution and bounds, the MGO mapping
    ''' type, the object name and the total bytes read.
    ''' </summary>
    Public Function AFPread_GetObjectExtents_BGR(ByVal afpFileName As String, ByVal bgrOffset As Long, ByRef obdWidth As Integer, ByRef obdHeight As Integer, ByRef obdDPIx As Integer, ByRef obdDPIy As Integer, ByRef obpAreaPosX As Integer, ByRef obpAreaPosY As Integer, ByRef bgrExtentBYTES As Integer, ByRef bgrName As String, ByRef gddWinDPIx As Integer, ByRef gddWinDPIy As Integer, ByRef gddWinLeft As Integer, ByRef gddWinRight As Integer, ByRef gddWinBottom As Integer, ByRef gddWinTop As Integer, ByRef mgoMappingType As Byte, Optional ByVal openFileNumber As Integer = -1) As Boolean
        Dim afpID As Integer
        Dim afpLenINT As Integer
        Dim fnumAFP As Integer
        Dim faL As Long
        Dim L As Long
        Dim abin() As Byte
        Dim orientIL As Integer
        Dim obpAreaRotX As Integer
        Dim obpAreaRotY As Integer
        Dim obpContentPosX As Integer
        Dim obpContentPosY As Integer
        Dim obpContentRotX As Integer
        Dim obpContentRotY As Integer
        Dim obpOrientationBL As Byte

        obdWidth = 0
        obdHeight = 0
        obdDPIx = 0
        obdDPIy = 0
        obpAreaPosX = 0
        obpAreaPosY = 0
        bgrName = ""
        bgrExtentBYTES = 0
        gddWinDPIx = 0
        gddWinDPIy = 0
        gddWinLeft = 0
        gddWinRight = 0
        gddWinBottom = 0
        gddWinTop = 0
        mgoMappingType = 0

        '--- BGR objects appear to span multiple x'5A', x'D3', x'xx', x'xx' fields, ASCII fields...

        On Error GoTo FRBGRerror
        If openFileNumber < 1 Then
            FileNum_OpenBINARY_ReadOnly(afpFileName, fnumAFP)
        Else
            fnumAFP = openFileNumber
        End If

        faL = FileNum_GetFileSize(fnumAFP)
        ' As in the other readers, errors after sizing the file are not routed to FRBGRerror.
        On Error GoTo 0

        L = bgrOffset
        Do While L <= faL
            Call AFPfile_ReadField(afpFileName, L, afpID, afpLenINT, fnumAFP)
            If afpLenINT < 1 Then Exit Do
            bgrExtentBYTES = (bgrExtentBYTES + afpLenINT)
            Select Case afpID
                Case AFP_EGR
                    Exit Do
                Case AFP_BGR
                    ReDim abin(afpLenINT - 1)
                    FileNum_Binary_GetBytes(fnumAFP, L, -1, abin)
                    Call AFP_GetBGRinfo_Bytes(abin, afpLenINT, bgrName, "", "", "")
                    ' The object name is converted from EBCDIC before it is returned.
                    bgrName = AFP_ebcdic2ascii_String(bgrName)
                Case AFP_OBD
                    ReDim abin(afpLenINT - 1)
                    FileNum_Binary_GetBytes(fnumAFP, L, -1, abin)
                    Call AFP_GetOBDinfo_Bytes(abin, afpLenINT, obdWidth, obdHeight, obdDPIx, obdDPIy, orientIL)
                Case AFP_OBP
                    ReDim abin(afpLenINT - 1)
                    FileNum_Binary_GetBytes(fnumAFP, L, -1, abin)
                    ' Only the area position is returned; the rotation and content values stay
                    ' local.
                    Call AFP_GetOBPinfo_Bytes(abin, obpAreaPosX, obpAreaPosY, obpAreaRotX, obpAreaRotY, obpContentPosX, obpContentPosY, obpContentRotX, obpContentRotY, obpOrientationBL)
                Case AFP_GDD
                    ReDim abin(afpLenINT - 1)
                    FileNum_Binary_GetBytes(fnumAFP, L, -1, abin)
                    ' The GDD parser fills the window resolution and the left, right, bottom and
                    ' top bounds in one call.
                    Call AFP_GetGDDinfo_Bytes(abin, afpLenINT, gddWinDPIx, gddWinDPIy, gddWinLeft, gddWinRight, gddWinBottom, gddWinTop)
                Case AFP_MGO
                    ReDim abin(afpLenINT - 1)
                    FileNum_Binary_GetBytes(fnumAFP, L, -1, abin)
                    ' The mapping type byte from MGO is stored directly in the ByRef output.
                    Call AFP_GetMGOinfo_Bytes(abin, afpLenINT, mgoMappingType)
                Case Else
                    'dont care
            End Select
            L = L + afpLenINT
            If FileNum_IsEOF(fnumAFP) = True Then Exit Do
        Loop

        ' Closes the file only when this function opened it.
        If openFileNumber < 1 Then FileNum_Close(fnumAFP)
        AFPread_GetObjectExtents_BGR = True

FRBGRcleanUP:
        Exit Function
FRBGRerror:
        ' Only the OBD, OBP, name and extent outputs are reset here. The GDD and MGO outputs keep
        ' whatever was parsed before the error.
        obdWidth = 0
        obdHeight = 0
        obdDPIx = 0
        obdDPIy = 0
        obpAreaPosX = 0
        obpAreaPosY = 0
        bgrName = ""
        bgrExtentBYTES = 0
        If openFileNumber < 1 Then FileNum_Close(fnumAFP)
        AFPread_GetObjectExtents_BGR = False
    End Function


End Class
