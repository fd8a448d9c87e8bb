Imports System.IO

''' <summary>
''' Reads the facts of a JPEG (JFIF) image from its markers: frame header (SOFn) and the JFIF APP0
''' density.
''' </summary>
Module modJPG

    ''' <summary>
    ''' Reads the JPEG that starts at stream position startOffset: size, resolution in DPI (96
    ''' where the JFIF header gives none), bits per pixel (sample precision times components: 8
    ''' grey, 24 colour, 32 CMYK), its length to the stream's end and whether it is progressive.
    ''' False where no JPEG frame header is found.
    ''' </summary>
    Public Function JPGstream_GetImageInfo(ByVal jpgStream As Stream, ByRef retWidth As Integer, ByRef retHeight As Integer, ByRef retDPIx As Integer, ByRef retDPIy As Integer, ByRef retBitsPerPixel As Integer, ByRef retImageLength As Integer, ByRef retIsProgressive As Boolean, ByVal startOffset As Long) As Boolean
        Dim oldPos As Long = jpgStream.Position
        Dim segBytes() As Byte
        Dim markerByte As Integer
        Dim segLen As Integer
        Dim densityUnits As Integer = 0
        Dim densityX As Integer = 0
        Dim densityY As Integer = 0
        Dim gotFrame As Boolean = False

        retImageLength = CInt(jpgStream.Length - startOffset)
        jpgStream.Position = startOffset
        If Not (jpgStream.ReadByte = &HFF And jpgStream.ReadByte = &HD8) Then
            jpgStream.Position = oldPos
            Return False
        End If

        Do
            'a marker: FF (any number of fill FFs) and its code
            If Not jpgStream.ReadByte = &HFF Then Exit Do
            Do
                markerByte = jpgStream.ReadByte
            Loop While markerByte = &HFF
            If markerByte < 0 Or markerByte = &HD9 Or markerByte = &HDA Then Exit Do
            If markerByte = 1 Or (markerByte >= &HD0 And markerByte <= &HD7) Then Continue Do

            segLen = jpgStream.ReadByte * 256 + jpgStream.ReadByte - 2
            If segLen < 0 Then Exit Do
            segBytes = New Byte(segLen) {}
            If jpgStream.Read(segBytes, 0, segLen) < segLen Then Exit Do

            Select Case markerByte
                Case &HE0
                    If segLen >= 12 AndAlso System.Text.Encoding.ASCII.GetString(segBytes, 0, 4) = "JFIF" Then
                        densityUnits = segBytes(7)
                        densityX = segBytes(8) * 256 + segBytes(9)
                        densityY = segBytes(10) * 256 + segBytes(11)
                    End If
                Case &HC0 To &HC3, &HC5 To &HC7, &HC9 To &HCB, &HCD To &HCF
                    If segLen >= 6 Then
                        retBitsPerPixel = segBytes(0) * segBytes(5)
                        retHeight = segBytes(1) * 256 + segBytes(2)
                        retWidth = segBytes(3) * 256 + segBytes(4)
                        retIsProgressive = (markerByte = &HC2 Or markerByte = &HC6 Or markerByte = &HCA Or markerByte = &HCE)
                        gotFrame = True
                    End If
            End Select
        Loop

        'density units: 1 dots per inch, 2 dots per cm
        retDPIx = 96
        retDPIy = 96
        If densityX > 0 And densityY > 0 Then
            If densityUnits = 1 Then retDPIx = densityX : retDPIy = densityY
            If densityUnits = 2 Then retDPIx = CInt(densityX * 2.54) : retDPIy = CInt(densityY * 2.54)
        End If

        jpgStream.Position = oldPos
        Return gotFrame
    End Function

    ''' <summary>
    ''' File form of JPGstream_GetImageInfo; startOffset counts from 1 (1 = the file's first byte).
    ''' </summary>
    Public Function JPGread_GetImageInfo(ByVal jpgFileName As String, ByRef retWidth As Integer, ByRef retHeight As Integer, ByRef retDPIx As Integer, ByRef retDPIy As Integer, ByRef retBitsPerPixel As Integer, ByRef retImageLength As Integer, ByRef retIsProgressive As Boolean, ByVal startOffset As Long) As Boolean
        Using jpgFile As New FileStream(jpgFileName, FileMode.Open, FileAccess.Read, FileShare.ReadWrite)
            Return JPGstream_GetImageInfo(jpgFile, retWidth, retHeight, retDPIx, retDPIy, retBitsPerPixel, retImageLength, retIsProgressive, startOffset - 1)
        End Using
    End Function

End Module
