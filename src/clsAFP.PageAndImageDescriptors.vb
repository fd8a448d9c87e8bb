' Decodes page and image descriptor structured fields held in byte arrays into resolution, size,
' fill and colour values, and returns them through ByRef parameters. Each parser first picks a
' data offset and then reads fixed positions from it, combining two or three bytes through
' AFP_4BytesToLONG. Resolutions marked as per-10-centimetre are scaled by 2.54, and every
' resolution is divided by 10. The image data descriptor parser also walks the self-defining
' fields that follow its fixed part. A last helper asks AFPfile_ReadField whether a file can be
' read as an AFP dataset.
Option Strict Off
Option Explicit On

Partial Friend Class clsAFP

    Public Const MODCA_TRIP_TOR As Integer = &H1D               '29 decimal

    Sub AFP_GetPGDinfo_Bytes(ByRef fieldData() As Byte, ByRef pgdWidth As Integer, ByRef pgdHeight As Integer, ByRef pgdDPIx As Integer, ByRef pgdDPIy As Integer)
        Dim val As Double
        Dim fo As Integer
        ' The data offset is 9 when byte 3 holds 211 and 8 otherwise. Every later index in the
        ' method is relative to it, so a wrong offset shifts every field read.
        If fieldData(3) = 211 Then
            fo = 9
        Else
            fo = 8
        End If
        ' X and Y have separate unit bytes here, at fo and fo+1.
        Dim u1 As Integer = fieldData(0 + fo)
        Dim u2 As Integer = fieldData(1 + fo)
        val = AFP_4BytesToLONG(0, 0, fieldData(2 + fo), fieldData(3 + fo), 0, False)
        ' A unit byte of 1 means per 10 centimetres: times 2.54 gives per 10 inches before the
        ' division by 10.
        If u1 = 1 Then
            val = val * 2.54
        End If
        ' For example, a raw 2400 with unit 0 gives 240. With unit 1 it gives 2400*2.54/10 =
        ' 609.6, which becomes 610 when assigned to the Integer.
        val = val / 10
        pgdDPIx = val

        val = AFP_4BytesToLONG(0, 0, fieldData(4 + fo), fieldData(5 + fo), 0, False)
        If u2 = 1 Then
            val = val * 2.54
        End If
        val = val / 10
        pgdDPIy = val

        ' Width and height take three bytes each, while the resolutions take two.
        pgdWidth = AFP_4BytesToLONG(0, fieldData(6 + fo), fieldData(7 + fo), fieldData(8 + fo), 0, False)
        pgdHeight = AFP_4BytesToLONG(0, fieldData(9 + fo), fieldData(10 + fo), fieldData(11 + fo), 0, False)
    End Sub

    Sub AFP_GetICPinfo_Bytes(ByRef fieldData() As Byte, ByVal fieldLength As Integer, ByRef icpX As Integer, ByRef icpY As Integer, ByRef icpWidth As Integer, ByRef icpHeight As Integer, ByRef icpFillWidth As Integer, ByRef icpFillHeight As Integer)
        Dim fo As Integer
        If fieldData(3) = 211 Then
            fo = 9
        Else
            fo = 8
        End If

        icpX = AFP_4BytesToLONG(0, 0, fieldData(0 + fo), fieldData(1 + fo), 0, False)
        icpY = AFP_4BytesToLONG(0, 0, fieldData(2 + fo), fieldData(3 + fo), 0, False)
        icpWidth = AFP_4BytesToLONG(0, 0, fieldData(4 + fo), fieldData(5 + fo), 0, False)
        icpHeight = AFP_4BytesToLONG(0, 0, fieldData(6 + fo), fieldData(7 + fo), 0, False)

        ' The fill size is read only when both the declared length and the array reach index
        ' fo+11. Otherwise the fill size defaults to the area size, so callers always get a value.
        If fieldLength > fo + 11 AndAlso fieldData.Length > fo + 11 Then
            icpFillWidth = AFP_4BytesToLONG(0, 0, fieldData(8 + fo), fieldData(9 + fo), 0, False)
            icpFillHeight = AFP_4BytesToLONG(0, 0, fieldData(10 + fo), fieldData(11 + fo), 0, False)
        Else
            icpFillWidth = icpWidth
            icpFillHeight = icpHeight
        End If
    End Sub

    Sub AFP_GetIDDinfo_Bytes(ByRef fieldData() As Byte, ByVal fieldLength As Integer, ByRef iddWidth As Integer, ByRef iddHeight As Integer, ByRef iddDPIx As Integer, ByRef iddDPIy As Integer, ByRef iddFunctionSet As Integer, ByRef iddBilevelColorCode As Integer)
        Dim fo As Integer
        If fieldData(3) = 211 Then
            fo = 9
        Else
            fo = 8
        End If

        ' A single unit byte covers both axes here, unlike the page descriptor.
        Dim u As Byte = fieldData(0 + fo)

        Dim x As Double = AFP_4BytesToLONG(0, 0, fieldData(1 + fo), fieldData(2 + fo), 0, False)
        If u = 1 Then
            x = x * 2.54
        End If
        x = x / 10
        iddDPIx = x

        x = AFP_4BytesToLONG(0, 0, fieldData(3 + fo), fieldData(4 + fo), 0, False)
        If u = 1 Then
            x = x * 2.54
        End If
        x = x / 10
        iddDPIy = x

        iddWidth = AFP_4BytesToLONG(0, 0, fieldData(5 + fo), fieldData(6 + fo), 0, False)
        iddHeight = AFP_4BytesToLONG(0, 0, fieldData(7 + fo), fieldData(8 + fo), 0, False)

        ' This skips the nine fixed bytes: one unit byte and four two-byte values. The rest is
        ' parsed as a run of self-defining fields.
        fo += 9
        Dim offset, cid As Integer
        While fo < fieldLength AndAlso fo < fieldData.Length
            ' The call returns the field id and its length in offset. A length of zero or less
            ' ends the loop, since fo would never advance.
            AFPfield_ReadIOCAcommand_Bytes(fieldData, fo, cid, offset)
            If offset <= 0 Then
                Exit While
            End If
            ' Outputs keep their incoming values when no matching field is found. If a field
            ' repeats, the last one wins.
            If cid = IOCA_FIELD_SFS Then
                IOCA_GetFUNCTIONSETIDinfo_Bytes(fieldData, fo, iddFunctionSet)
            End If
            If cid = 246 Then 'Set Bilevel Image Color
                IOCA_GetSETBILEVELIMAGECOLORinfo_Bytes(fieldData, fo, iddBilevelColorCode, "")
            End If
            fo += offset
        End While
    End Sub

    Sub AFP_GetIIDinfo_Bytes(ByRef fieldData() As Byte, ByRef iidWidth As Integer, ByRef iidHeight As Integer, ByRef iidDPIx As Integer, ByRef iidDPIy As Integer, ByRef iidDefaultCellWidth As Integer, ByRef iidDefaultCellHeight As Integer, ByRef iidAFPColorCode As Integer)
        Dim fo As Integer
        If fieldData(3) = 211 Then
            fo = 9
        Else
            fo = 8
        End If

        iidAFPColorCode = 0

        ' The unit bytes (12 for X, 13 for Y) give units per 10 inches (0) or per 10 centimetres
        ' (1); times 2.54 turns the latter into units per 10 inches before the division by 10.
        Dim ux As Double = 1, uy As Double = 1
        If fieldData(12 + fo) = 1 Then ux = 2.54
        If fieldData(13 + fo) = 1 Then uy = 2.54
        ' For example, unit byte 1 and raw 3000 give 3000*2.54/10 = 762.
        iidDPIx = AFP_4BytesToLONG(0, 0, fieldData(14 + fo), fieldData(15 + fo), 0, False) * ux / 10
        iidDPIy = AFP_4BytesToLONG(0, 0, fieldData(16 + fo), fieldData(17 + fo), 0, False) * uy / 10

        iidWidth = AFP_4BytesToLONG(0, 0, fieldData(18 + fo), fieldData(19 + fo), 0, False)
        iidHeight = AFP_4BytesToLONG(0, 0, fieldData(20 + fo), fieldData(21 + fo), 0, False)

        ' Bytes fo+22 to fo+27, and fo+32 to fo+33, are not read.
        iidDefaultCellWidth = AFP_4BytesToLONG(0, 0, fieldData(28 + fo), fieldData(29 + fo), 0, False)
        iidDefaultCellHeight = AFP_4BytesToLONG(0, 0, fieldData(30 + fo), fieldData(31 + fo), 0, False)

        iidAFPColorCode = AFP_4BytesToLONG(0, 0, fieldData(34 + fo), fieldData(35 + fo), 0, False)
    End Sub

    'utility: check if file is an AFP dataset file
    Function AFPfile_IsAFPDS(ByVal aFileName As String) As Boolean
        ' The result of AFPfile_ReadField is returned directly as the Boolean answer.
        Return AFPfile_ReadField(aFileName, 1, 0, 0, -1)
    End Function

End Class
