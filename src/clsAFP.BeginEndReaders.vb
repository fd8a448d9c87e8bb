' Reads the name and selected triplets from begin and end structured fields held in byte arrays,
' plus two font fields and a helper that renders a number as binary text. Each reader picks its
' data offset from byte 3: 9 when that byte is &HD3, otherwise 8. It reads an 8-byte name at that
' offset, then walks the triplets that follow, advancing by each triplet's length until it reaches
' fieldLength or finds a zero-length triplet. Triplet contents are decoded by the shared AFPtrip_*
' helpers, and every result goes back to the caller through ByRef parameters. AFP_GetFNOinfo_Bytes
' relies on AFP_Dec2Bin to split its flag byte into individual bits.
Option Strict Off
Option Explicit On

Imports Microsoft.VisualBasic.Compatibility

Partial Friend Class clsAFP
    ''' <summary>
    ''' Triplet id that the BDI, BGR, BIM, BOC, BPT and BRG readers hand to AFPtrip_GetODTinfo_Bytes
    ''' to fill their date and time stamp outputs.
    ''' </summary>
    Public Const MODCA_TRIP_ODT As Integer = &H62
    Public Const GOCA_ORD_SLW As Integer = &H19

    ''' <summary>
    ''' Returns only the fixed 8-byte name and scans no triplets. There is no fieldLength argument,
    ''' so the name is complete only if the array holds at least 16 bytes, or 17 when byte 3 is
    ''' &amp;HD3.
    ''' </summary>
    Public Sub AFP_GetECPinfo_Bytes(ByRef fieldData() As Byte, ByRef ecpName As String)
        Dim ucIntroLength As Integer
        'name
        If fieldData(3) = &HD3 Then
            ucIntroLength = 9 'Extended SF Id
        Else
            ucIntroLength = 8 'Standard SF Id
        End If
        ecpName = ArrayB_GetString(fieldData, ucIntroLength, 8)
    End Sub
    ''' <summary>
    ''' Same single-name extraction as AFP_GetECPinfo_Bytes, with the same minimum array size and no
    ''' triplet scan.
    ''' </summary>
    Public Sub AFP_GetBIIinfo_Bytes(ByRef fieldData() As Byte, ByRef biiName As String)
        Dim ucIntroLength As Integer
        'name
        If fieldData(3) = &HD3 Then
            ucIntroLength = 9 'Extended SF Id
        Else
            ucIntroLength = 8 'Standard SF Id
        End If
        biiName = ArrayB_GetString(fieldData, ucIntroLength, 8)
    End Sub
    ''' <summary>
    ''' bngName is first taken from the fixed bytes and can be replaced by an &amp;H2 triplet of
    ''' type &amp;H1. bngMediumMapName is written only when a type &amp;H8D triplet appears;
    ''' otherwise it keeps whatever value the caller passed in, because this reader never resets it.
    ''' </summary>
    Public Sub AFP_GetBNGinfo_Bytes(ByRef fieldData() As Byte, ByVal fieldLength As Integer, ByRef bngName As String, ByRef bngMediumMapName As String)
        'BNG   /* Normally only supported in the MODCA Interchange Set (is3-10), it is     */
        Dim tripID As Integer
        Dim TripLen As Integer
        Dim ucIntroLength As Integer
        Dim fqTypeId As Integer
        Dim StrVal1 As String
        Dim StrVal As String
        Dim I1 As Integer
        'Application group name
        If fieldData(3) = &HD3 Then
            ucIntroLength = 9 'Extended SF Id
        Else
            ucIntroLength = 8 'Standard SF Id
        End If
        ' The name covers offsets ucIntroLength to ucIntroLength+7, for example 8 to 15 in a
        ' standard field. The first triplet therefore starts at 16, or at 17 in an extended field.
        bngName = ArrayB_GetString(fieldData, ucIntroLength, 8)
        StrVal = ""
        ' I1 is the offset of the current triplet. Each pass advances it by the length that
        ' AFPfield_ReadTriplet_Bytes returns, until it reaches fieldLength or that length is 0.
        I1 = ucIntroLength + 8
        'Loop through the triplets and find the Begin Named End triplet
        Do While (I1 < fieldLength)
            ' Reads the id and total length of the triplet that begins at I1; the returned TripLen
            ' is the only thing that moves I1 forward.
            AFPfield_ReadTriplet_Bytes(fieldData, I1, tripID, TripLen)
            ' A zero length would leave I1 unchanged, and the While test would then stay true
            ' forever, so a zero length ends the scan.
            If TripLen = 0 Then Exit Do 'last triplet has 0 len
            Select Case tripID
                Case &H2
                    ' The helper receives I1 and parses the triplet in place. StrVal gets the name
                    ' text, and fqTypeId decides which output, if any, receives it. When several
                    ' triplets of one type appear, the last one wins.
                    AFPtrip_GetFQNinfo_Bytes(fieldData, I1, StrVal, fqTypeId)
                    Select Case fqTypeId
                        Case &H8D
                            bngMediumMapName = StrVal
                        Case &H1
                            bngName = StrVal
                    End Select
            End Select
            I1 = I1 + TripLen
        Loop
    End Sub
    ''' <summary>
    ''' Every text output except bdiName is reset to empty first, so a value missing from the
    ''' triplets comes back empty rather than keeping the caller's value. bdiName starts as the
    ''' fixed 8-byte name.
    ''' </summary>
    Public Sub AFP_GetBDIinfo_Bytes(ByRef fieldData() As Byte, ByVal fieldLength As Integer, ByRef bdiName As String, ByRef BeginDocumentName As String, ByRef bdiComment As String, ByRef bdiDateStamp As String, ByRef bdiTimeStamp As String)
        'BDX   /* x identifies some kind of Begin Structured Field                     */
        Dim tripID As Integer
        Dim TripLen As Integer
        Dim ucIntroLength As Integer
        Dim StrVal1 As String
        Dim StrVal2 As String
        Dim fqTypeId As Integer
        Dim I1 As Integer
        'Document index name
        If fieldData(3) = &HD3 Then
            ucIntroLength = 9 'Extended SF Id
        Else
            ucIntroLength = 8 'Standard SF Id
        End If
        bdiName = ArrayB_GetString(fieldData, ucIntroLength, 8)
        BeginDocumentName = ""
        bdiComment = ""
        bdiDateStamp = ""
        bdiTimeStamp = ""
        StrVal1 = ""
        StrVal2 = ""
        I1 = ucIntroLength + 8
        'Loop through the triplets and find the Begin Named End triplet
        Do While (I1 < fieldLength)
            AFPfield_ReadTriplet_Bytes(fieldData, I1, tripID, TripLen)
            If TripLen = 0 Then Exit Do 'last triplet has 0 len
            Select Case tripID
                Case &H2
                    ' Type &H83 fills BeginDocumentName and type &H1 overrides bdiName. Name
                    ' triplets of other types are parsed and then discarded.
                    AFPtrip_GetFQNinfo_Bytes(fieldData, I1, StrVal1, fqTypeId)
                    Select Case fqTypeId
                        Case &H83
                            BeginDocumentName = StrVal1
                        Case &H1
                            bdiName = StrVal1
                    End Select
                Case MODCA_TRIP_NOP
                    AFPtrip_GetNOPinfo_Bytes(fieldData, I1, StrVal2)
                    ' Each comment triplet is appended after a vbNewLine, so a non-empty result
                    ' starts with a line break. For example, two triplets holding A and B give
                    ' vbNewLine & "A" & vbNewLine & "B".
                    bdiComment = bdiComment & vbNewLine & StrVal2
                Case MODCA_TRIP_ODT
                    ' Date and time are written straight into the ByRef outputs, so a second
                    ' triplet of this id overwrites the first.
                    AFPtrip_GetODTinfo_Bytes(fieldData, I1, bdiDateStamp, bdiTimeStamp)
            End Select
            I1 = I1 + TripLen
        Loop
    End Sub
    ''' <summary>
    ''' Runs the same scan as the BDI reader without a document-name output. Only type &amp;H1
    ''' names, comment triplets and the date/time triplet are used; everything else is skipped by
    ''' its length.
    ''' </summary>
    Public Sub AFP_GetBGRinfo_Bytes(ByRef fieldData() As Byte, ByVal fieldLength As Integer, ByRef bgrName As String, ByRef bgrComment As String, ByRef bgrDateStamp As String, ByRef bgrTimeStamp As String)
        'BGR   /* Normally only used in the MODCA Interchange Set (is3-10), it is          */
        Dim tripID As Integer
        Dim TripLen As Integer
        Dim ucIntroLength As Integer
        Dim StrVal1 As String
        Dim StrVal2 As String
        Dim fqTypeId As Integer
        Dim I1 As Integer
        'Resource group name
        If fieldData(3) = &HD3 Then
            ucIntroLength = 9 'Extended SF Id
        Else
            ucIntroLength = 8 'Standard SF Id
        End If
        bgrName = ArrayB_GetString(fieldData, ucIntroLength, 8)
        bgrComment = ""
        bgrDateStamp = ""
        bgrTimeStamp = ""
        StrVal1 = ""
        StrVal2 = ""
        I1 = ucIntroLength + 8
        'Loop through the triplets and find the Begin Named End triplet
        Do While (I1 < fieldLength)
            AFPfield_ReadTriplet_Bytes(fieldData, I1, tripID, TripLen)
            If TripLen = 0 Then Exit Do 'last triplet has 0 len
            Select Case tripID
                Case &H2
                    AFPtrip_GetFQNinfo_Bytes(fieldData, I1, StrVal1, fqTypeId)
                    Select Case fqTypeId
                        Case &H1
                            bgrName = StrVal1
                    End Select
                Case MODCA_TRIP_NOP
                    AFPtrip_GetNOPinfo_Bytes(fieldData, I1, StrVal2)
                    bgrComment = bgrComment & vbNewLine & StrVal2
                Case MODCA_TRIP_ODT
                    AFPtrip_GetODTinfo_Bytes(fieldData, I1, bgrDateStamp, bgrTimeStamp)
            End Select
            I1 = I1 + TripLen
        Loop
    End Sub
    ''' <summary>
    ''' Fills the fixed name and joins the comment triplets. No name triplet is handled here, so
    ''' bogName is always the 8 bytes at the intro offset.
    ''' </summary>
    Public Sub AFP_GetBOGinfo_Bytes(ByRef fieldData() As Byte, ByVal fieldLength As Integer, ByRef bogName As String, ByRef bogComment As String)
        'BOG   /* Normally not supported in the MODCA Interchange Set (is3-10), it is     */
        Dim tripID As Integer
        Dim TripLen As Integer
        Dim ucIntroLength As Integer
        Dim StrVal1 As String
        Dim StrVal2 As String
        Dim I1 As Integer
        'object name
        If fieldData(3) = &HD3 Then
            ucIntroLength = 9 'Extended SF Id
        Else
            ucIntroLength = 8 'Standard SF Id
        End If
        bogName = ArrayB_GetString(fieldData, ucIntroLength, 8)
        bogComment = ""
        StrVal1 = ""
        StrVal2 = ""
        I1 = ucIntroLength + 8
        'Loop through the triplets and find the Begin Named End triplet
        Do While (I1 < fieldLength)
            AFPfield_ReadTriplet_Bytes(fieldData, I1, tripID, TripLen)
            If TripLen = 0 Then Exit Do 'last triplet has 0 len
            Select Case tripID
                Case MODCA_TRIP_NOP
                    AFPtrip_GetNOPinfo_Bytes(fieldData, I1, StrVal2)
                    bogComment = bogComment & vbNewLine & StrVal2
            End Select
            I1 = I1 + TripLen
        Loop
    End Sub
    ''' <summary>
    ''' Same shape as AFP_GetBOGinfo_Bytes: a fixed 8-byte name plus comment triplets joined with
    ''' leading vbNewLine separators.
    ''' </summary>
    Public Sub AFP_GetBDGinfo_Bytes(ByRef fieldData() As Byte, ByVal fieldLength As Integer, ByRef bdgName As String, ByRef bdgComment As String)
        'BDG   /* Normally not supported in the MODCA Interchange Set (is3-10), it is     */
        Dim tripID As Integer
        Dim TripLen As Integer
        Dim ucIntroLength As Integer
        Dim StrVal2 As String
        Dim I1 As Integer
        'object name
        If fieldData(3) = &HD3 Then
            ucIntroLength = 9 'Extended SF Id
        Else
            ucIntroLength = 8 'Standard SF Id
        End If
        bdgName = ArrayB_GetString(fieldData, ucIntroLength, 8)
        bdgComment = ""
        StrVal2 = ""
        I1 = ucIntroLength + 8
        'Loop through the triplets and find the Begin Named End triplet
        Do While (I1 < fieldLength)
            AFPfield_ReadTriplet_Bytes(fieldData, I1, tripID, TripLen)
            If TripLen = 0 Then Exit Do 'last triplet has 0 len
            Select Case tripID
                Case MODCA_TRIP_NOP
                    AFPtrip_GetNOPinfo_Bytes(fieldData, I1, StrVal2)
                    bdgComment = bdgComment & vbNewLine & StrVal2
            End Select
            I1 = I1 + TripLen
        Loop
    End Sub
    ''' <summary>
    ''' Returns the name, comments and date/time as the BGR reader does. bimName may be replaced by
    ''' a type &amp;H1 name triplet found during the scan.
    ''' </summary>
    Public Sub AFP_GetBIMinfo_Bytes(ByRef fieldData() As Byte, ByVal fieldLength As Integer, ByRef bimName As String, ByRef bimComment As String, ByRef bimDateStamp As String, ByRef bimTimeStamp As String)
        'BIM   /* Normally only supported in the MODCA Interchange Set (is3-10), it is    */
        Dim tripID As Integer
        Dim TripLen As Integer
        Dim ucIntroLength As Integer
        Dim StrVal1 As String
        Dim StrVal2 As String
        Dim fqTypeId As Integer
        Dim I1 As Integer
        'Object group name
        If fieldData(3) = &HD3 Then
            ucIntroLength = 9 'Extended SF Id
        Else
            ucIntroLength = 8 'Standard SF Id
        End If
        bimName = ArrayB_GetString(fieldData, ucIntroLength, 8)
        bimComment = ""
        bimDateStamp = ""
        bimTimeStamp = ""
        StrVal1 = ""
        StrVal2 = ""
        I1 = ucIntroLength + 8
        'Loop through the triplets and find the Begin Named End triplet
        Do While (I1 < fieldLength)
            AFPfield_ReadTriplet_Bytes(fieldData, I1, tripID, TripLen)
            If TripLen = 0 Then Exit Do 'last triplet has 0 len
            Select Case tripID
                Case &H2
                    AFPtrip_GetFQNinfo_Bytes(fieldData, I1, StrVal1, fqTypeId)
                    Select Case fqTypeId
                        Case &H1
                            bimName = StrVal1
                    End Select
                Case MODCA_TRIP_NOP
                    AFPtrip_GetNOPinfo_Bytes(fieldData, I1, StrVal2)
                    bimComment = bimComment & vbNewLine & StrVal2
                Case MODCA_TRIP_ODT
                    AFPtrip_GetODTinfo_Bytes(fieldData, I1, bimDateStamp, bimTimeStamp)
            End Select
            I1 = I1 + TripLen
        Loop
    End Sub
    ''' <summary>
    ''' Unlike the other readers, a type &amp;H1 name is held in StrVal1 and applied only after the
    ''' scan, and only if it is non-empty. This reader also reads a character-set triplet, a
    ''' byte-count triplet and an &amp;H10 triplet whose text is kept in VBC_fquoid.
    ''' </summary>
    Public Sub AFP_GetBOCinfo_Bytes(ByRef fieldData() As Byte, ByVal fieldLength As Integer, ByRef bocName As String, ByRef bocComment As String, ByRef bocDateStamp As String, ByRef bocTimeStamp As String, ByRef bocByteCount As Integer)
        Dim tripID As Integer
        Dim TripLen As Integer
        Dim ucIntroLength As Integer
        Dim StrVal1 As String
        Dim StrVal2 As String
        Dim StrVal22 As String
        Dim fqTypeId As Integer
        Dim fqFormat As Integer
        Dim VBC_fquoid As String
        Dim iccsid As Integer
        Dim tmpCCSID As Integer
        Dim ival As Integer
        Dim I1 As Integer
        'object name
        If fieldData(3) = &HD3 Then
            ucIntroLength = 9 'Extended SF Id
        Else
            ucIntroLength = 8 'Standard SF Id
        End If
        bocName = ArrayB_GetString(fieldData, ucIntroLength, 8)
        bocComment = ""
        bocDateStamp = ""
        bocTimeStamp = ""
        ' The byte count is reset here, so it stays 0 when no MODCA_TRIP_OBE triplet is present.
        bocByteCount = 0
        VBC_fquoid = ""
        StrVal1 = ""
        StrVal22 = ""
        StrVal2 = ""
        I1 = ucIntroLength + 8
        'Loop through the triplets and find the Begin Named End triplet
        Do While (I1 < fieldLength)
            AFPfield_ReadTriplet_Bytes(fieldData, I1, tripID, TripLen)
            If TripLen = 0 Then Exit Do 'last triplet has 0 len
            Select Case tripID
                Case &H2
                    ' This call also returns fqFormat. iccsid holds whatever the most recent &H1
                    ' triplet set before this point; a character-set triplet placed after the name
                    ' triplet does not affect that name's encoding.
                    AFPtrip_GetFQNinfo_Bytes(fieldData, I1, StrVal22, fqTypeId, fqFormat)
                    If fqFormat = 0 Then 'is a string in the specified ccsid
                        StrVal22 = AFP_StrEncoding_EncodeString_ByCCSID(StrVal22, iccsid)
                    End If
                    Select Case fqTypeId
                        Case &H1
                            StrVal1 = StrVal22
                    End Select
                Case &H1
                    ' Here &H1 is a triplet id, not a name type. AFPtrip_GetCSIinfo_Bytes fills
                    ' iccsid, which is used by any name triplet that comes later in the scan.
                    AFPtrip_GetCSIinfo_Bytes(fieldData, I1, ival, tmpCCSID, iccsid)
                    iccsid = iccsid
                Case MODCA_TRIP_NOP
                    AFPtrip_GetNOPinfo_Bytes(fieldData, I1, StrVal2)
                    bocComment = bocComment & vbNewLine & StrVal2
                Case MODCA_TRIP_ODT
                    AFPtrip_GetODTinfo_Bytes(fieldData, I1, bocDateStamp, bocTimeStamp)
                Case MODCA_TRIP_OBE
                    ' The count lands directly in the ByRef output, so the last triplet of this id
                    ' wins.
                    AFPtrip_GetOBEinfo_Bytes(fieldData, I1, bocByteCount)
                Case &H10
                    AFPtrip_GetOCLinfo_Bytes(fieldData, I1, VBC_fquoid)
                    VBC_fquoid = VBC_fquoid
                Case Else
                    tripID = tripID
            End Select
            I1 = I1 + TripLen
        Loop
        ' Only a non-empty triplet name replaces the fixed one. For example, a type &H1 triplet
        ' yielding an empty string leaves bocName as the 8 bytes read at the start.
        If StrVal1 <> "" Then
            bocName = StrVal1
        End If
    End Sub
    ''' <summary>
    ''' Name-only end reader. A type &amp;H1 name triplet replaces the fixed 8 bytes, and every
    ''' other triplet is stepped over using its length.
    ''' </summary>
    Public Sub AFP_GetEIMinfo_Bytes(ByRef fieldData() As Byte, ByVal fieldLength As Integer, ByRef eimName As String)
        Dim tripID As Integer
        Dim TripLen As Integer
        Dim ucIntroLength As Integer
        Dim StrVal1 As String
        Dim fqTypeId As Integer
        Dim I1 As Integer
        'Object group name
        If fieldData(3) = &HD3 Then
            ucIntroLength = 9 'Extended SF Id
        Else
            ucIntroLength = 8 'Standard SF Id
        End If
        eimName = ArrayB_GetString(fieldData, ucIntroLength, 8)
        StrVal1 = ""
        I1 = ucIntroLength + 8
        'Loop through the triplets and find the Begin Named End triplet
        Do While (I1 < fieldLength)
            AFPfield_ReadTriplet_Bytes(fieldData, I1, tripID, TripLen)
            If TripLen = 0 Then Exit Do 'last triplet has 0 len
            Select Case tripID
                Case &H2
                    AFPtrip_GetFQNinfo_Bytes(fieldData, I1, StrVal1, fqTypeId)
                    Select Case fqTypeId
                        Case &H1
                            eimName = StrVal1
                    End Select
            End Select
            I1 = I1 + TripLen
        Loop
    End Sub
    ''' <summary>
    ''' Same name-only scan as AFP_GetEIMinfo_Bytes, with the same stop rules on fieldLength and
    ''' zero length.
    ''' </summary>
    Public Sub AFP_GetEPTinfo_Bytes(ByRef fieldData() As Byte, ByVal fieldLength As Integer, ByRef eptName As String)
        Dim tripID As Integer
        Dim TripLen As Integer
        Dim ucIntroLength As Integer
        Dim StrVal1 As String
        Dim fqTypeId As Integer
        Dim I1 As Integer
        'Object group name
        If fieldData(3) = &HD3 Then
            ucIntroLength = 9 'Extended SF Id
        Else
            ucIntroLength = 8 'Standard SF Id
        End If
        eptName = ArrayB_GetString(fieldData, ucIntroLength, 8)
        StrVal1 = ""
        I1 = ucIntroLength + 8
        'Loop through the triplets and find the Begin Named End triplet
        Do While (I1 < fieldLength)
            AFPfield_ReadTriplet_Bytes(fieldData, I1, tripID, TripLen)
            If TripLen = 0 Then Exit Do 'last triplet has 0 len
            Select Case tripID
                Case &H2
                    AFPtrip_GetFQNinfo_Bytes(fieldData, I1, StrVal1, fqTypeId)
                    Select Case fqTypeId
                        Case &H1
                            eptName = StrVal1
                    End Select
            End Select
            I1 = I1 + TripLen
        Loop
    End Sub
    ''' <summary>
    ''' Handles triplets the same way as the BIM reader: a name that may be overridden, a
    ''' newline-joined comment list and one date/time pair.
    ''' </summary>
    Public Sub AFP_GetBPTinfo_Bytes(ByRef fieldData() As Byte, ByVal fieldLength As Integer, ByRef bptName As String, ByRef bptComment As String, ByRef bptDateStamp As String, ByRef bptTimeStamp As String)
        Dim tripID As Integer
        Dim TripLen As Integer
        Dim ucIntroLength As Integer
        Dim StrVal1 As String
        Dim StrVal2 As String
        Dim fqTypeId As Integer
        Dim I1 As Integer
        'Page group name
        If fieldData(3) = &HD3 Then
            ucIntroLength = 9 'Extended SF Id
        Else
            ucIntroLength = 8 'Standard SF Id
        End If
        bptName = ArrayB_GetString(fieldData, ucIntroLength, 8)
        bptComment = ""
        bptDateStamp = ""
        bptTimeStamp = ""
        StrVal1 = ""
        StrVal2 = ""
        I1 = ucIntroLength + 8
        'Loop through the triplets and find the Begin Named End triplet
        Do While (I1 < fieldLength)
            AFPfield_ReadTriplet_Bytes(fieldData, I1, tripID, TripLen)
            If TripLen = 0 Then Exit Do 'last triplet has 0 len
            Select Case tripID
                Case &H2
                    AFPtrip_GetFQNinfo_Bytes(fieldData, I1, StrVal1, fqTypeId)
                    Select Case fqTypeId
                        Case &H1
                            bptName = StrVal1
                    End Select
                Case MODCA_TRIP_NOP
                    AFPtrip_GetNOPinfo_Bytes(fieldData, I1, StrVal2)
                    bptComment = bptComment & vbNewLine & StrVal2
                Case MODCA_TRIP_ODT
                    AFPtrip_GetODTinfo_Bytes(fieldData, I1, bptDateStamp, bptTimeStamp)
            End Select
            I1 = I1 + TripLen
        Loop
    End Sub
    ''' <summary>
    ''' Name-only end reader. If several type &amp;H1 name triplets appear, the last one replaces
    ''' the fixed bytes.
    ''' </summary>
    Public Sub AFP_GetERGinfo_Bytes(ByRef fieldData() As Byte, ByVal fieldLength As Integer, ByRef ergName As String)
        Dim tripID As Integer
        Dim TripLen As Integer
        Dim ucIntroLength As Integer
        Dim StrVal1 As String
        Dim fqTypeId As Integer
        Dim I1 As Integer
        'Resource environment group name
        If fieldData(3) = &HD3 Then
            ucIntroLength = 9 'Extended SF Id
        Else
            ucIntroLength = 8 'Standard SF Id
        End If
        ergName = ArrayB_GetString(fieldData, ucIntroLength, 8)
        StrVal1 = ""
        I1 = ucIntroLength + 8
        'Loop through the triplets and find the Begin Named End triplet
        Do While (I1 < fieldLength)
            AFPfield_ReadTriplet_Bytes(fieldData, I1, tripID, TripLen)
            If TripLen = 0 Then Exit Do 'last triplet has 0 len
            Select Case tripID
                Case &H2
                    AFPtrip_GetFQNinfo_Bytes(fieldData, I1, StrVal1, fqTypeId)
                    Select Case fqTypeId
                        Case &H1
                            ergName = StrVal1
                    End Select
            End Select
            I1 = I1 + TripLen
        Loop
    End Sub
    ''' <summary>
    ''' Same name-only scan as the other end readers. The output keeps the fixed 8 bytes unless a
    ''' type &amp;H1 name triplet is found.
    ''' </summary>
    Public Sub AFP_GetEPGinfo_Bytes(ByRef fieldData() As Byte, ByVal fieldLength As Integer, ByRef epgName As String)
        Dim tripID As Integer
        Dim TripLen As Integer
        Dim ucIntroLength As Integer
        Dim StrVal1 As String
        Dim fqTypeId As Integer
        Dim I1 As Integer
        'Presentation environment group name
        If fieldData(3) = &HD3 Then
            ucIntroLength = 9 'Extended SF Id
        Else
            ucIntroLength = 8 'Standard SF Id
        End If
        epgName = ArrayB_GetString(fieldData, ucIntroLength, 8)
        StrVal1 = ""
        I1 = ucIntroLength + 8
        'Loop through the triplets and find the Begin Named End triplet
        Do While (I1 < fieldLength)
            AFPfield_ReadTriplet_Bytes(fieldData, I1, tripID, TripLen)
            If TripLen = 0 Then Exit Do 'last triplet has 0 len
            Select Case tripID
                Case &H2
                    AFPtrip_GetFQNinfo_Bytes(fieldData, I1, StrVal1, fqTypeId)
                    Select Case fqTypeId
                        Case &H1
                            epgName = StrVal1
                    End Select
            End Select
            I1 = I1 + TripLen
        Loop
    End Sub
    ''' <summary>
    ''' Like the BDI reader, this keeps type &amp;H1 (brgName) apart from type &amp;H83
    ''' (BeginDocumentName). Every output other than brgName is reset to empty before the scan.
    ''' </summary>
    Public Sub AFP_GetBRGinfo_Bytes(ByRef fieldData() As Byte, ByVal fieldLength As Integer, ByRef brgName As String, ByRef BeginDocumentName As String, ByRef brgComment As String, ByRef brgDateStamp As String, ByRef brgTimeStamp As String)
        Dim tripID As Integer
        Dim TripLen As Integer
        Dim ucIntroLength As Integer
        Dim StrVal1 As String
        Dim StrVal2 As String
        Dim fqTypeId As Integer
        Dim I1 As Integer
        'Object group name
        If fieldData(3) = &HD3 Then
            ucIntroLength = 9 'Extended SF Id
        Else
            ucIntroLength = 8 'Standard SF Id
        End If
        brgName = ArrayB_GetString(fieldData, ucIntroLength, 8)
        BeginDocumentName = ""
        brgComment = ""
        brgDateStamp = ""
        brgTimeStamp = ""
        StrVal1 = ""
        StrVal2 = ""
        I1 = ucIntroLength + 8
        'Loop through the triplets and find the Begin Named End triplet
        Do While (I1 < fieldLength)
            AFPfield_ReadTriplet_Bytes(fieldData, I1, tripID, TripLen)
            If TripLen = 0 Then Exit Do 'last triplet has 0 len
            Select Case tripID
                Case &H2
                    AFPtrip_GetFQNinfo_Bytes(fieldData, I1, StrVal1, fqTypeId)
                    Select Case fqTypeId
                        Case &H1
                            brgName = StrVal1
                        Case &H83
                            BeginDocumentName = StrVal1
                    End Select
                Case MODCA_TRIP_NOP
                    AFPtrip_GetNOPinfo_Bytes(fieldData, I1, StrVal2)
                    brgComment = brgComment & vbNewLine & StrVal2
                Case MODCA_TRIP_ODT
                    AFPtrip_GetODTinfo_Bytes(fieldData, I1, brgDateStamp, brgTimeStamp)
            End Select
            I1 = I1 + TripLen
        Loop
    End Sub
    ''' <summary>
    ''' Name-only end reader. When byte 3 is &amp;HD3, the name comes from offsets 9 to 16 and the
    ''' first triplet is read at 17.
    ''' </summary>
    Public Sub AFP_GetENGinfo_Bytes(ByRef fieldData() As Byte, ByVal fieldLength As Integer, ByRef engName As String)
        Dim tripID As Integer
        Dim TripLen As Integer
        Dim ucIntroLength As Integer
        Dim StrVal1 As String
        Dim fqTypeId As Integer
        Dim I1 As Integer
        'Object group name
        If fieldData(3) = &HD3 Then
            ucIntroLength = 9 'Extended SF Id
        Else
            ucIntroLength = 8 'Standard SF Id
        End If
        engName = ArrayB_GetString(fieldData, ucIntroLength, 8)
        StrVal1 = ""
        I1 = ucIntroLength + 8
        'Loop through the triplets and find the Begin Named End triplet
        Do While (I1 < fieldLength)
            AFPfield_ReadTriplet_Bytes(fieldData, I1, tripID, TripLen)
            If TripLen = 0 Then Exit Do 'last triplet has 0 len
            Select Case tripID
                Case &H2
                    AFPtrip_GetFQNinfo_Bytes(fieldData, I1, StrVal1, fqTypeId)
                    Select Case fqTypeId
                        Case &H1
                            engName = StrVal1
                    End Select
            End Select
            I1 = I1 + TripLen
        Loop
    End Sub
    ''' <summary>
    ''' Same name-only scan. The loop runs only while the offset is below fieldLength, so a field no
    ''' longer than intro plus 8 bytes returns just the fixed name.
    ''' </summary>
    Public Sub AFP_GetEOCinfo_Bytes(ByRef fieldData() As Byte, ByVal fieldLength As Integer, ByRef eocName As String)
        Dim tripID As Integer
        Dim TripLen As Integer
        Dim ucIntroLength As Integer
        Dim StrVal1 As String
        Dim fqTypeId As Integer
        Dim I1 As Integer
        'Object group name
        If fieldData(3) = &HD3 Then
            ucIntroLength = 9 'Extended SF Id
        Else
            ucIntroLength = 8 'Standard SF Id
        End If
        eocName = ArrayB_GetString(fieldData, ucIntroLength, 8)
        StrVal1 = ""
        I1 = ucIntroLength + 8
        'Loop through the triplets and find the Begin Named End triplet
        Do While (I1 < fieldLength)
            AFPfield_ReadTriplet_Bytes(fieldData, I1, tripID, TripLen)
            If TripLen = 0 Then Exit Do 'last triplet has 0 len
            Select Case tripID
                Case &H2
                    AFPtrip_GetFQNinfo_Bytes(fieldData, I1, StrVal1, fqTypeId)
                    Select Case fqTypeId
                        Case &H1
                            eocName = StrVal1
                    End Select
            End Select
            I1 = I1 + TripLen
        Loop
    End Sub
    ''' <summary>
    ''' Same name-only scan. Triplets other than &amp;H2, and &amp;H2 triplets of types other than
    ''' &amp;H1, change nothing.
    ''' </summary>
    Public Sub AFP_GetEGRinfo_Bytes(ByRef fieldData() As Byte, ByVal fieldLength As Integer, ByRef egrName As String)
        Dim tripID As Integer
        Dim TripLen As Integer
        Dim ucIntroLength As Integer
        Dim StrVal1 As String
        Dim fqTypeId As Integer
        Dim I1 As Integer
        'object group name
        If fieldData(3) = &HD3 Then
            ucIntroLength = 9 'Extended SF Id
        Else
            ucIntroLength = 8 'Standard SF Id
        End If
        egrName = ArrayB_GetString(fieldData, ucIntroLength, 8)
        StrVal1 = ""
        I1 = ucIntroLength + 8
        'Loop through the triplets and find the Begin Named End triplet
        Do While (I1 < fieldLength)
            AFPfield_ReadTriplet_Bytes(fieldData, I1, tripID, TripLen)
            If TripLen = 0 Then Exit Do 'last triplet has 0 len
            Select Case tripID
                Case &H2
                    AFPtrip_GetFQNinfo_Bytes(fieldData, I1, StrVal1, fqTypeId)
                    Select Case fqTypeId
                        Case &H1
                            egrName = StrVal1
                    End Select
            End Select
            I1 = I1 + TripLen
        Loop
    End Sub
    ''' <summary>
    ''' Same name-only scan as the other end readers.
    ''' </summary>
    Public Sub AFP_GetEMOinfo_Bytes(ByRef fieldData() As Byte, ByVal fieldLength As Integer, ByRef emoName As String)
        Dim tripID As Integer
        Dim TripLen As Integer
        Dim ucIntroLength As Integer
        Dim StrVal1 As String
        Dim fqTypeId As Integer
        Dim I1 As Integer
        'name
        If fieldData(3) = &HD3 Then
            ucIntroLength = 9 'Extended SF Id
        Else
            ucIntroLength = 8 'Standard SF Id
        End If
        emoName = ArrayB_GetString(fieldData, ucIntroLength, 8)
        StrVal1 = ""
        I1 = ucIntroLength + 8
        'Loop through the triplets and find the Begin Named End triplet
        Do While (I1 < fieldLength)
            AFPfield_ReadTriplet_Bytes(fieldData, I1, tripID, TripLen)
            If TripLen = 0 Then Exit Do 'last triplet has 0 len
            Select Case tripID
                Case &H2
                    AFPtrip_GetFQNinfo_Bytes(fieldData, I1, StrVal1, fqTypeId)
                    Select Case fqTypeId
                        Case &H1
                            emoName = StrVal1
                    End Select
            End Select
            I1 = I1 + TripLen
        Loop
    End Sub
    ''' <summary>
    ''' Same name-only scan. The output is written twice at most: once from the fixed bytes and once
    ''' per matching name triplet.
    ''' </summary>
    Public Sub AFP_GetEDIinfo_Bytes(ByRef fieldData() As Byte, ByVal fieldLength As Integer, ByRef ediName As String)
        Dim tripID As Integer
        Dim TripLen As Integer
        Dim ucIntroLength As Integer
        Dim StrVal1 As String
        Dim fqTypeId As Integer
        Dim I1 As Integer
        'name
        If fieldData(3) = &HD3 Then
            ucIntroLength = 9 'Extended SF Id
        Else
            ucIntroLength = 8 'Standard SF Id
        End If
        ediName = ArrayB_GetString(fieldData, ucIntroLength, 8)
        StrVal1 = ""
        I1 = ucIntroLength + 8
        'Loop through the triplets and find the Begin Named End triplet
        Do While (I1 < fieldLength)
            AFPfield_ReadTriplet_Bytes(fieldData, I1, tripID, TripLen)
            If TripLen = 0 Then Exit Do 'last triplet has 0 len
            Select Case tripID
                Case &H2
                    AFPtrip_GetFQNinfo_Bytes(fieldData, I1, StrVal1, fqTypeId)
                    Select Case fqTypeId
                        Case &H1
                            ediName = StrVal1
                    End Select
            End Select
            I1 = I1 + TripLen
        Loop
    End Sub
    ''' <summary>
    ''' Same name-only scan as the other end readers.
    ''' </summary>
    Public Sub AFP_GetECAinfo_Bytes(ByRef fieldData() As Byte, ByVal fieldLength As Integer, ByRef ecaName As String)
        Dim tripID As Integer
        Dim TripLen As Integer
        Dim ucIntroLength As Integer
        Dim StrVal1 As String
        Dim fqTypeId As Integer
        Dim I1 As Integer
        'name
        If fieldData(3) = &HD3 Then
            ucIntroLength = 9 'Extended SF Id
        Else
            ucIntroLength = 8 'Standard SF Id
        End If
        ecaName = ArrayB_GetString(fieldData, ucIntroLength, 8)
        StrVal1 = ""
        I1 = ucIntroLength + 8
        'Loop through the triplets and find the Begin Named End triplet
        Do While (I1 < fieldLength)
            AFPfield_ReadTriplet_Bytes(fieldData, I1, tripID, TripLen)
            If TripLen = 0 Then Exit Do 'last triplet has 0 len
            Select Case tripID
                Case &H2
                    AFPtrip_GetFQNinfo_Bytes(fieldData, I1, StrVal1, fqTypeId)
                    Select Case fqTypeId
                        Case &H1
                            ecaName = StrVal1
                    End Select
            End Select
            I1 = I1 + TripLen
        Loop
    End Sub
    ''' <summary>
    ''' Same name-only scan as the other end readers.
    ''' </summary>
    Public Sub AFP_GetEBCinfo_Bytes(ByRef fieldData() As Byte, ByVal fieldLength As Integer, ByRef ebcName As String)
        Dim tripID As Integer
        Dim TripLen As Integer
        Dim ucIntroLength As Integer
        Dim StrVal1 As String
        Dim fqTypeId As Integer
        Dim I1 As Integer
        'name
        If fieldData(3) = &HD3 Then
            ucIntroLength = 9 'Extended SF Id
        Else
            ucIntroLength = 8 'Standard SF Id
        End If
        ebcName = ArrayB_GetString(fieldData, ucIntroLength, 8)
        StrVal1 = ""
        I1 = ucIntroLength + 8
        'Loop through the triplets and find the Begin Named End triplet
        Do While (I1 < fieldLength)
            AFPfield_ReadTriplet_Bytes(fieldData, I1, tripID, TripLen)
            If TripLen = 0 Then Exit Do 'last triplet has 0 len
            Select Case tripID
                Case &H2
                    AFPtrip_GetFQNinfo_Bytes(fieldData, I1, StrVal1, fqTypeId)
                    Select Case fqTypeId
                        Case &H1
                            ebcName = StrVal1
                    End Select
            End Select
            I1 = I1 + TripLen
        Loop
    End Sub
    ''' <summary>
    ''' Same name-only scan. Like every reader here, it trusts each triplet length to keep the
    ''' offset inside the array.
    ''' </summary>
    Public Sub AFP_GetEDTinfo_Bytes(ByRef fieldData() As Byte, ByVal fieldLength As Integer, ByRef edtName As String)
        Dim tripID As Integer
        Dim TripLen As Integer
        Dim ucIntroLength As Integer
        Dim StrVal1 As String
        Dim fqTypeId As Integer
        Dim I1 As Integer
        'name
        If fieldData(3) = &HD3 Then
            ucIntroLength = 9 'Extended SF Id
        Else
            ucIntroLength = 8 'Standard SF Id
        End If
        edtName = ArrayB_GetString(fieldData, ucIntroLength, 8)
        StrVal1 = ""
        I1 = ucIntroLength + 8
        'Loop through the triplets and find the Begin Named End triplet
        Do While (I1 < fieldLength)
            AFPfield_ReadTriplet_Bytes(fieldData, I1, tripID, TripLen)
            If TripLen = 0 Then Exit Do 'last triplet has 0 len
            Select Case tripID
                Case &H2
                    AFPtrip_GetFQNinfo_Bytes(fieldData, I1, StrVal1, fqTypeId)
                    Select Case fqTypeId
                        Case &H1
                            edtName = StrVal1
                    End Select
            End Select
            I1 = I1 + TripLen
        Loop
    End Sub
    ''' <summary>
    ''' Unlike the other readers, this one clamps the name to the field length. Like them, it
    ''' stops at a zero-length triplet.
    ''' </summary>
    Public Sub AFP_GetBPGinfo_Bytes(ByRef fieldData() As Byte, ByVal fieldLength As Integer, ByRef bpgName As String, ByRef bpgMediumMapName As String, ByRef bpgMediumMapPageNum As Integer, ByRef bpgPGPrgIndex As Integer)
        Dim tripID As Integer
        Dim TripLen As Integer
        Dim StrVal1 As String
        Dim fqTypeId As Integer
        Dim intLen As Integer
        Dim I2 As Integer
        ' Page group name
        If fieldData(3) = &HD3 Then
            I2 = 9 'Extended SF Id
        Else
            I2 = 8 'Standard SF Id
        End If
        ' The name length is whatever remains after the intro, capped at 8. With fieldLength 14
        ' and a standard intro of 8, only 6 bytes are read; fieldLength 20 gives the full 8.
        intLen = fieldLength - I2
        If intLen > 8 Then intLen = 8
        bpgName = ArrayB_GetString(fieldData, I2, intLen)
        ' The other outputs are reset, so the medium map name is empty and the page number and
        ' index stay 0 when their triplets are absent.
        bpgMediumMapName = ""
        bpgMediumMapPageNum = 0
        bpgPGPrgIndex = 0
        StrVal1 = ""
        ' The scan still starts 8 bytes past the intro even when the name was shorter. With
        ' fieldLength 14 and intro 8, the start is 16, which is not below 14, so the loop is
        ' skipped.
        I2 = I2 + 8
        'Loop through the triplets and find the Begin Named End triplet
        Do While (I2 < fieldLength)
            AFPfield_ReadTriplet_Bytes(fieldData, I2, tripID, TripLen)
            If TripLen = 0 Then Exit Do 'last triplet has 0 len
            Select Case tripID
                Case &H2
                    ' Type &H8D names fill bpgMediumMapName and type &H1 names replace bpgName, as
                    ' in the BNG reader.
                    AFPtrip_GetFQNinfo_Bytes(fieldData, I2, StrVal1, fqTypeId)
                    Select Case fqTypeId
                        Case &H8D
                            bpgMediumMapName = StrVal1
                        Case &H1
                            bpgName = StrVal1
                    End Select
                ' MODCA_TRIP_MMP triplets supply the medium map page number, and id &H81 goes to
                ' AFPtrip_GetPPIinfo_Bytes for the index. Each overwrites any earlier value.
                Case MODCA_TRIP_MMP
                    AFPtrip_GetMMPinfo_Bytes(fieldData, I2, bpgMediumMapPageNum)
                Case &H81
                    AFPtrip_GetPPIinfo_Bytes(fieldData, I2, bpgPGPrgIndex)
            End Select
            If tripID = 2 Then
            End If
            I2 = I2 + TripLen
        Loop
    End Sub
    ''' <summary>
    ''' Reads values at fixed offsets with no length check, so the array must reach index I2+21,
    ''' which is 29 for a standard field or 30 for an extended one.
    ''' </summary>
    Public Sub AFP_GetFNPinfo_Bytes(ByRef fieldData() As Byte, ByRef maxAscender As Integer, ByRef maxDescender As Integer, ByRef ULpos As Integer, ByRef ULwidth As Double)
        Dim I2 As Integer
        Dim I As Integer
        If fieldData(3) = &HD3 Then
            I2 = 9 'Extended SF Id
        Else
            I2 = 8 'Standard SF Id
        End If
        I = 0
        ' Each value is built from two consecutive bytes, passed as the low pair to
        ' AFP_4BytesToLONG with zero high bytes.
        maxAscender = AFP_4BytesToLONG(0, 0, fieldData(I2 + 6), fieldData(I2 + 7))
        maxDescender = AFP_4BytesToLONG(0, 0, fieldData(I2 + 8), fieldData(I2 + 9))
        ' ULwidth has a whole part from bytes I2+17 and I2+18 and a fraction from byte I2+19 in
        ' 1/256 steps. If the whole part is 3 and that byte is 64, ULwidth = 3 + 64/256 = 3.25.
        ULwidth = AFP_4BytesToLONG(0, 0, fieldData(I2 + 17), fieldData(I2 + 18))
        I = fieldData(I2 + 19)
        ULwidth = ULwidth + I / 256
        ULpos = AFP_4BytesToLONG(0, 0, fieldData(I2 + 20), fieldData(I2 + 21))
    End Sub
    ''' <summary>
    ''' Reads fixed-offset values up to index I2+25, then uses the flag byte at I2+12 to decide
    ''' which uniform values are returned. When a flag bit is clear, the matching output is 0
    ''' instead of the stored value.
    ''' </summary>
    Public Sub AFP_GetFNOinfo_Bytes(ByRef fieldData() As Byte, ByRef fnoCharRotation As Integer, ByRef fnoSpaceCharInc As Integer, ByRef fnoFNInumber As Integer, ByRef fnoUniformCharInc As Integer, ByRef fnoNominalCharInc_Outline As Integer, ByRef fnoUniformBLoffset As Integer, ByRef uniformAspace As Integer, ByRef emSpInc As Integer, ByRef figSpInc As Integer)
        Dim uniformIncrement As Integer
        Dim uniformOffset As Integer
        Dim uniformAsp As Integer
        Dim bFlags As Integer
        Dim StrVal1 As String
        Dim I2 As Integer
        If fieldData(3) = &HD3 Then
            I2 = 9 'Extended SF Id
        Else
            I2 = 8 'Standard SF Id
        End If
        fnoCharRotation = fieldData(I2 + 2)
        ' The raw byte is doubled, so a stored 45 becomes 90.
        fnoCharRotation = fnoCharRotation * 2
        uniformOffset = AFP_4BytesToLONG(0, 0, fieldData(I2 + 4), fieldData(I2 + 5))
        uniformIncrement = AFP_4BytesToLONG(0, 0, fieldData(I2 + 6), fieldData(I2 + 7))
        fnoSpaceCharInc = AFP_4BytesToLONG(0, 0, fieldData(I2 + 8), fieldData(I2 + 9))
        uniformAsp = AFP_4BytesToLONG(0, 0, fieldData(I2 + 24), fieldData(I2 + 25), 16)
        fnoNominalCharInc_Outline = AFP_4BytesToLONG(0, 0, fieldData(I2 + 20), fieldData(I2 + 21))
        emSpInc = AFP_4BytesToLONG(0, 0, fieldData(I2 + 14), fieldData(I2 + 15))
        figSpInc = AFP_4BytesToLONG(0, 0, fieldData(I2 + 18), fieldData(I2 + 19))
        fnoFNInumber = 0
        bFlags = fieldData(I2 + 12)
        ' AFP_Dec2Bin returns the most significant bit first, padded to a multiple of 8. For a
        ' byte value this is already 8 characters, so the padding step below only matters for a
        ' shorter string.
        StrVal1 = AFP_Dec2Bin(bFlags)
        If Len(StrVal1) < 8 Then
            StrVal1 = StrDup(8 - Len(StrVal1), "0") & StrVal1
        End If
        ' After reversing, character 1 is the bit of value 1, character 2 the bit of value 2 and
        ' character 3 the bit of value 4. For example, bFlags = 5 gives "00000101", reversed to
        ' "10100000". The uniform increment and uniformAsp are kept, and the baseline offset is
        ' returned as 0.
        StrVal1 = StrReverse(StrVal1)
        If Mid(StrVal1, 1, 1) = "1" Then
            fnoUniformCharInc = uniformIncrement
        Else
            fnoUniformCharInc = 0
        End If
        If Mid(StrVal1, 2, 1) = "1" Then
            fnoUniformBLoffset = uniformOffset
        Else
            fnoUniformBLoffset = 0
        End If
        If Mid(StrVal1, 3, 1) = "1" Then
            uniformAspace = uniformAsp
        Else
            uniformAspace = 0
        End If
        If Mid(StrVal1, 4, 1) = "1" Then
        End If
        ' The last three characters of the reversed string are the bits of value 32, 64 and 128,
        ' in that order. AFP_Bin2Dec turns them into fnoFNInumber; with bFlags = 5 it receives
        ' "000".
        StrVal1 = Right(StrVal1, 3)
        fnoFNInumber = AFP_Bin2Dec(StrVal1)
    End Sub
    ''' <summary>
    ''' Builds the binary text of lDec by testing one power of two per pass and clearing that bit
    ''' from lDec, stopping once lDec is 0. The result is padded with zeros to a multiple of 8
    ''' characters. ReverseBits only changes which side new digits and padding are added to.
    ''' </summary>
    Public Function AFP_Dec2Bin(ByVal lDec As Integer, Optional ByVal ReverseBits As Boolean = False) As String
        Dim s As String
        Dim bIndex As Byte
        Dim lpow As Integer
        Dim leftover As Integer
        s = ""
        bIndex = 0
        If ReverseBits = False Then
            ' Do ... Loop Until always runs at least once, so lDec = 0 still yields one digit,
            ' which padding turns into "00000000".
            Do
                ' Math.Pow returns a Double, which Option Strict Off converts implicitly to
                ' Integer.
                lpow = System.Math.Pow(2, bIndex)
                If (lDec And lpow) = lpow Then
                    lDec = lDec - lpow
                    s = "1" & s
                Else
                    s = "0" & s
                End If
                bIndex = bIndex + 1
            Loop Until lDec = 0
            ' Example: lDec = 5 produces the digits 1, 0, 1 and leaves bIndex at 3. Since 3 Mod 8
            ' is 3, s = "101" gets five leading zeros and becomes "00000101".
            leftover = bIndex Mod 8
            If leftover <> 0 Then
                s = StrDup(8 - leftover, "0") & s
            End If
        Else
            ' Reversed mode appends each digit, so the least significant bit comes first. lDec = 5
            ' produces "101", and the trailing zeros make it "10100000".
            Do
                lpow = System.Math.Pow(2, bIndex)
                If (lDec And lpow) = lpow Then
                    lDec = lDec - lpow
                    s = s & "1"
                Else
                    s = s & "0"
                End If
                bIndex = bIndex + 1
            Loop Until lDec = 0
            leftover = bIndex Mod 8
            If leftover <> 0 Then
                s = s & StrDup(8 - leftover, "0")
            End If
        End If
        AFP_Dec2Bin = s
    End Function
End Class
