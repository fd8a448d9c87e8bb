' Converts colors between RGB and CMYK using WPF's own pixel-format conversion, so results match
' what WPF produces for Cmyk32 images. The constructor converts a 4096 by 4096 image that holds
' every 24-bit RGB value once, and keeps the CMYK bytes as a lookup table that RGB_GetCMYK indexes
' directly. CMYK_GetRGB converts one pixel at a time and stores each result in a dictionary keyed
' by the packed CMYK bytes. RGB_ScreenColor_To_PrintColor chains the two to show how a screen
' color looks after passing through CMYK.
Imports System.Drawing.Color
Imports System.IO
Imports System.Reflection.Emit
Imports System.Windows.Interop
Imports System.Windows.Media.Imaging

Namespace clsConvert_PrnToObj
Public Class ColorConverter_RGBxCMYK
    ''' <summary>
    ''' Holds four CMYK bytes for each RGB code and is filled once by the constructor; the entry for
    ''' pixel n starts at offset n*4.
    ''' </summary>
    Private prvPixelBytes_RGBtoCMYK(0) As Byte
    ''' <summary>
    ''' Cache for CMYK_GetRGB, keyed by C, M, Y and K packed little-endian into an Integer; each
    ''' value is the three R, G, B bytes.
    ''' </summary>
    Private prvKnownCMYKtoRGB As New Dictionary(Of Integer, Byte())


    Public Sub New()
        ' 256 ^ 3 is a Double in Visual Basic and is converted to Integer here; a 4096 by 4096
        ' image has exactly this many pixels.
        Const cnColorCodeCount As Integer = 256 ^ 3 '16777216 (tri-Byte colors)
        Dim colorBytes(0 To ((cnColorCodeCount * 3) - 1)) As Byte
        Dim colorCodeIDX As Integer

        Dim colorCodeBytes(0) As Byte

        ' BitConverter writes little-endian, so the first three bytes of index n are its low,
        ' middle and high bytes, giving R = n And 255, G = (n >> 8) And 255 and B = n >> 16; for
        ' example, n = 513 yields R 1, G 2, B 0.
        For colorCodeIDX = 0 To cnColorCodeCount - 1
            colorCodeBytes = BitConverter.GetBytes(colorCodeIDX)
            Array.Copy(colorCodeBytes, 0, colorBytes, colorCodeIDX * 3, 3)
        Next
        ' A 4096-pixel Rgb24 row is 12288 bytes, a multiple of 4, so pixel n starts at n*3 in
        ' colorBytes.
        Dim colorImage As BitmapSource = modWPFimaging.BitmapImage_FromPixelBytes(colorBytes, 4096, 4096, System.Windows.Media.PixelFormats.Rgb24, 96, 96, True)
#If DUMP_RGB_TO_CMYK_JPEG Then
        Dim sFileName As String = "c:\temp\testRGBtoCMYK1.jpg"

        Dim strm As MemoryStream = modWPFimaging.BitmapImage2JPEGbytes(colorImage, 100, 0)
        Dim fs As New FileStream(sFileName, FileMode.Create, FileAccess.ReadWrite)
        strm.Position = 0
        strm.CopyTo(fs)
        strm.Close()
        strm.Dispose()
        fs.Close()
        fs.Dispose()
#End If

        Dim imgCMYK As BitmapSource = modWPFimaging.BitmapImage2BitmapImage_ChangeFormat(colorImage, System.Windows.Media.PixelFormats.Cmyk32)
        Dim retSize As Integer = 0
        modWPFimaging.BitmapImage2PixelBytes(imgCMYK, prvPixelBytes_RGBtoCMYK, retSize)

        ' Drops the reference to the roughly 48 MB source buffer, so only the CMYK table is kept.
        colorBytes = Nothing
    End Sub
    Public Sub RGB_GetCMYK(inpR As Integer, inpG As Integer, inpB As Integer,
                           ByRef retC As Integer, ByRef retM As Integer, ByRef retY As Integer, ByRef retK As Integer)
        ' Each input must fit in 0 to 255, or the assignment to Byte raises an overflow.
        Dim asInt(3) As Byte
        asInt(0) = inpR
        asInt(1) = inpG
        asInt(2) = inpB
        asInt(3) = 0

        Dim i32covert As Integer
        i32covert = BitConverter.ToInt32(asInt, 0)

        Dim colorCode As Integer = i32covert
        ' Multiplying by 3, then by 4 and dividing by 3 equals colorCode * 4, the Cmyk32 offset;
        ' for R 1, G 2, B 0 the code is 513 and the offset is 2052. The largest intermediate,
        ' 201326580, fits in an Integer.
        colorCode = colorCode * 3 'RGB is 3-bytes
        colorCode = (colorCode * 4) \ 3 'same ratio of CMYK-bytes is 4-bytes

        retC = prvPixelBytes_RGBtoCMYK(colorCode + 0)
        retM = prvPixelBytes_RGBtoCMYK(colorCode + 1)
        retY = prvPixelBytes_RGBtoCMYK(colorCode + 2)
        retK = prvPixelBytes_RGBtoCMYK(colorCode + 3)
    End Sub
    Public Function RGB_ScreenColor_To_PrintColor(ByVal inpColor As System.Drawing.Color) As System.Drawing.Color
        Dim inpR As Integer = inpColor.R
        Dim inpG As Integer = inpColor.G
        Dim inpB As Integer = inpColor.B

        Dim retC, retM, retY, retK As Integer

        RGB_GetCMYK(inpR, inpG, inpB, retC, retM, retY, retK)

        Dim rgbR, rgbG, rgbB As Integer
        CMYK_GetRGB(retC, retM, retY, retK, rgbR, rgbG, rgbB)

        ' The three-argument FromArgb sets alpha to 255, so the input alpha is not carried over.
        Dim rv As Color = System.Drawing.Color.FromArgb(rgbR, rgbG, rgbB)

        Return rv
    End Function
    Public Sub CMYK_GetRGB(inpC As Integer, inpM As Integer, inpY As Integer, inpK As Integer,
                           ByRef retR As Integer, ByRef retG As Integer, ByRef retB As Integer)
        Dim asInt(3) As Byte
        asInt(0) = inpC
        asInt(1) = inpM
        asInt(2) = inpY
        asInt(3) = inpK

        Dim rgbBytes(2) As Byte

        Dim i32covert As Integer
        i32covert = BitConverter.ToInt32(asInt, 0)

        Dim rgbVal As Integer = 0
        ' A cache hit returns the stored bytes without building an image.
        If prvKnownCMYKtoRGB.ContainsKey(i32covert) Then
            rgbBytes = prvKnownCMYKtoRGB(i32covert)
            Dim rgbClr As Color = System.Drawing.Color.FromArgb(rgbVal)

            retR = rgbBytes(0)
            retG = rgbBytes(1)
            retB = rgbBytes(2)

            Return
        End If


        ' Only a cache miss pays for creating and converting a 1 by 1 image.
        Dim cImage As BitmapSource = modWPFimaging.BitmapImage_FromPixelBytes(asInt, 1, 1, System.Windows.Media.PixelFormats.Cmyk32, 96, 96, True)
        Dim rImage As BitmapSource = modWPFimaging.BitmapImage2BitmapImage_ChangeFormat(cImage, System.Windows.Media.PixelFormats.Rgb24)
        Dim retSize As Integer = 0
        modWPFimaging.BitmapImage2PixelBytes(rImage, rgbBytes, retSize)

        retR = rgbBytes(0)
        retG = rgbBytes(1)
        retB = rgbBytes(2)
        ' The key was checked as absent above, so Add does not meet a duplicate.
        prvKnownCMYKtoRGB.Add(i32covert, rgbBytes)
    End Sub


    Public Sub RGB_GetCMYK_OLD(inpR As Integer, inpG As Integer, inpB As Integer,
                           ByRef retC As Integer, ByRef retM As Integer, ByRef retY As Integer, ByRef retK As Integer)
        ' Converts a single pixel through WPF on every call instead of reading the precomputed
        ' table.
        Dim rgbBytes(2) As Byte
        rgbBytes(0) = inpR
        rgbBytes(1) = inpG
        rgbBytes(2) = inpB

        Dim srcImage As BitmapSource = modWPFimaging.BitmapImage_FromPixelBytes(rgbBytes, 1, 1, System.Windows.Media.PixelFormats.Rgb24, 96, 96, True)
        Dim imgCMYK As BitmapSource = modWPFimaging.BitmapImage2BitmapImage_ChangeFormat(srcImage, System.Windows.Media.PixelFormats.Cmyk32)
        Dim cmykBytes(3) As Byte
        Dim retSize As Integer = 0
        modWPFimaging.BitmapImage2PixelBytes(imgCMYK, cmykBytes, retSize)

        retC = cmykBytes(0)
        retM = cmykBytes(1)
        retY = cmykBytes(2)
        retK = cmykBytes(3)
    End Sub

End Class
End Namespace
