' Converts colors between RGB and CMYK using WPF imaging, optionally through CMYK and RGB color
' profiles. DoSetup builds a lookup table by converting one 4096x4096 RGB image, in which every
' possible RGB triple appears once, into Cmyk32; RGB_GetCMYK then reads CMYK values straight from
' that table. The other direction converts one pixel at a time and keeps the results in a
' dictionary. Every profile setter and constructor runs DoSetup again, which rebuilds the whole
' table and clears the dictionary. Changing a profile is therefore costly, and cached reverse
' results never outlive the profiles they came from.
Imports System.Windows

Public Class ColorConverter_RGBxCMYK
    Implements IDisposable

    ''' <summary>
    ''' Holds the CMYK table as Cmyk32 pixels, 4 bytes per RGB index. It starts as a single byte and
    ''' is replaced by DoSetup.
    ''' </summary>
    Private prvPixelBytes_RGBtoCMYK(0) As Byte
    ''' <summary>
    ''' Caches CMYK to RGB results. The key is the four CMYK bytes packed into one Integer by
    ''' BitConverter, and the value is the R, G, B bytes.
    ''' </summary>
    Private prvKnownCMYKtoRGB As New Dictionary(Of Integer, Byte())

    Protected Friend prvColorContext_CMYK As Media.ColorContext = Nothing
    ''' <summary>
    ''' Dispose passes this name and the RGB one to modFileAPI.File_Delete. Every setter in this
    ''' class resets both names to an empty string.
    ''' </summary>
    Private prvColorContext_CMYK_FNtoDelete As String = ""
    Protected Friend prvColorContext_RGB As Media.ColorContext = Nothing
    Private prvColorContext_RGB_FNtoDelete As String = ""


    ''' <summary>
    ''' Builds the table with plain format conversion, because no CMYK context is set.
    ''' </summary>
    Sub New()
        DoSetup(Nothing, Nothing)
    End Sub
    ''' <summary>
    ''' An empty name clears the CMYK profile. Any other name is turned into a Uri and loaded as a
    ''' ColorContext.
    ''' </summary>
    Sub SetProfile_CMYK(iccProfileFN_CMYK As String)
        '
        Dim cc_CMYK As Media.ColorContext
        cc_CMYK = Nothing
        If iccProfileFN_CMYK <> "" Then
            cc_CMYK = New Media.ColorContext(New Uri(iccProfileFN_CMYK))
        End If
        ' The current RGB context is passed back in so that only the CMYK side changes, but the
        ' whole table is still rebuilt.
        DoSetup(cc_CMYK, prvColorContext_RGB)
        prvColorContext_CMYK_FNtoDelete = ""
    End Sub
    Protected Friend Sub SetProfile_CMYK(iccProfile_CMYK As Media.ColorContext)
        '
        Dim cc_CMYK As Media.ColorContext
        cc_CMYK = iccProfile_CMYK
        DoSetup(cc_CMYK, prvColorContext_RGB)
        prvColorContext_CMYK_FNtoDelete = ""
    End Sub
    ''' <summary>
    ''' Copies the other converter's CMYK context, not its table, so the table is computed again
    ''' here.
    ''' </summary>
    Sub SetProfile_CMYK(inpClrConverter As ColorConverter_RGBxCMYK)
        '
        DoSetup(inpClrConverter.prvColorContext_CMYK, prvColorContext_RGB)
        prvColorContext_CMYK_FNtoDelete = ""
    End Sub
    Sub SetProfile_RGB(iccProfileFN_RGB As String)
        '
        Dim cc_RGB As Media.ColorContext
        cc_RGB = Nothing
        If iccProfileFN_RGB <> "" Then
            cc_RGB = New Media.ColorContext(New Uri(iccProfileFN_RGB))
        End If
        DoSetup(prvColorContext_CMYK, cc_RGB)
        prvColorContext_RGB_FNtoDelete = ""
    End Sub
    Protected Friend Sub SetProfile_RGB(iccProfile_RGB As Media.ColorContext)
        '
        Dim cc_RGB As Media.ColorContext
        cc_RGB = iccProfile_RGB
        DoSetup(prvColorContext_CMYK, cc_RGB)
        prvColorContext_RGB_FNtoDelete = ""
    End Sub
    Sub SetProfile_RGB(inpClrConverter As ColorConverter_RGBxCMYK)
        '
        DoSetup(prvColorContext_CMYK, inpClrConverter.prvColorContext_RGB)
        prvColorContext_RGB_FNtoDelete = ""
    End Sub
    ''' <summary>
    ''' Unlike the single setters, neither name is checked for empty before the Uri is built, so
    ''' both must be real profile paths.
    ''' </summary>
    Sub SetProfiles(iccProfileFN_CMYK As String, iccProfileFN_RGB As String)
        Dim cc_CMYK As Media.ColorContext
        Dim cc_RGB As Media.ColorContext
        cc_CMYK = New Media.ColorContext(New Uri(iccProfileFN_CMYK))
        cc_RGB = New Media.ColorContext(New Uri(iccProfileFN_RGB))
        DoSetup(cc_CMYK, cc_RGB)
        prvColorContext_RGB_FNtoDelete = ""
    End Sub
    ''' <summary>
    ''' The RGB context is optional. It only matters when a CMYK context is given, because DoSetup
    ''' picks the profile path based on the CMYK context alone.
    ''' </summary>
    Protected Friend Sub New(iccProfileFN_CMYK As Media.ColorContext, Optional iccProfileFN_RGB As Media.ColorContext = Nothing)
        DoSetup(iccProfileFN_CMYK, iccProfileFN_RGB)
    End Sub
    Private Sub DoSetup(inpColorContextCMYK As Media.ColorContext, inpColorcontextRGB As Media.ColorContext)
        '
        prvColorContext_CMYK = inpColorContextCMYK
        prvColorContext_CMYK_FNtoDelete = ""
        prvColorContext_RGB = inpColorcontextRGB
        prvColorContext_RGB_FNtoDelete = ""
        '
        '
        Dim red = 256 * 256 * 256
        ' The 16,777,216 pixels at 3 bytes each give a 50,331,648-byte Rgb24 buffer, which fills
        ' exactly 4096 x 4096 pixels.
        Dim vecCount As Integer = red * 3
        Dim vecBytes(vecCount - 1) As Byte
        '
        Dim redIDX As Integer
        Dim bytes4(0) As Byte
        '
        For redIDX = 0 To red - 1
            ' The first three bytes of the index become R, G and B. RGB_GetCMYK packs R, G, B and
            ' 0 with the same BitConverter call, so pixel N is always the color whose packed value
            ' is N.
            bytes4 = BitConverter.GetBytes(redIDX)
            Array.Copy(bytes4, 0, vecBytes, redIDX * 3, 3)
        Next
        '
        Dim bmpVec = modWPFimaging.BitmapImage_FromPixelBytes(vecBytes, 4096, 4096, Media.PixelFormats.Rgb24, 96, 96, True)
        Dim bmpVecCMYK As Global.System.Windows.Media.Imaging.BitmapSource

        bmpVecCMYK = Nothing
        ' Without a CMYK profile the conversion is plain format conversion, even if an RGB context
        ' is set. With one, the stored RGB context, which may be Nothing, is the source.
        If IsNothing(prvColorContext_CMYK) Then
            bmpVecCMYK = modWPFimaging.BitmapImage2BitmapImage_ChangeFormat(bmpVec, Media.PixelFormats.Cmyk32)
        Else
            bmpVecCMYK = modWPFimaging.BitmapImage2BitmapImage_ChangeColorContext(bmpVec, Media.PixelFormats.Cmyk32, prvColorContext_RGB, prvColorContext_CMYK)
        End If

        Dim retActBytesPerRow As Integer
        retActBytesPerRow = 0
        ' The lookup code assumes this buffer has 4 bytes per pixel with rows packed back to back,
        ' so pixel N starts at byte N*4.
        modWPFimaging.BitmapImage2PixelBytes(bmpVecCMYK, prvPixelBytes_RGBtoCMYK, retActBytesPerRow)
        vecBytes = Nothing
        '
        prvKnownCMYKtoRGB.Clear()
    End Sub

    ''' <summary>
    ''' Each Double percentage is converted to an Integer on assignment, rounding to the nearest
    ''' whole number. For example, 128 gives 50.196, which becomes 50.
    ''' </summary>
    Sub RGB_GetCMYK_Percent(inpR As Integer, inpG As Integer, inpB As Integer, ByRef retC As Integer, ByRef retM As Integer, ByRef retY As Integer, ByRef retK As Integer)
        Dim c As Double
        Dim m As Double
        Dim y As Double
        Dim k As Double
        RGB_GetCMYK_Percent(inpR, inpG, inpB, c, m, y, k)
        retC = c
        retM = m
        retY = y
        retK = k
    End Sub
    Sub RGB_GetCMYK_Percent(inpR As Integer, inpG As Integer, inpB As Integer, ByRef retC As Double, ByRef retM As Double, ByRef retY As Double, ByRef retK As Double)
        Dim c As Integer
        Dim m As Integer
        Dim y As Integer
        Dim k As Integer
        '
        Dim saveFactor = 1 / 255 * 100
        RGB_GetCMYK(inpR, inpG, inpB, c, m, y, k)
        ' The factor is 100/255, so a channel of 255 gives 100 and 128 gives about 50.196.
        retC = c * saveFactor
        retM = m * saveFactor
        retY = y * saveFactor
        retK = k * saveFactor
    End Sub
    ''' <summary>
    ''' Inputs must be between 0 and 255 when they differ. Outside that range, assigning them to
    ''' Byte raises an overflow. Equal inputs skip the table entirely.
    ''' </summary>
    Sub RGB_GetCMYK(inpR As Integer, inpG As Integer, inpB As Integer, ByRef retC As Integer, ByRef retM As Integer, ByRef retY As Integer, ByRef retK As Integer)
        '
        If inpR = inpG AndAlso inpG = inpB Then
            '   grayscale means no color only black
            retC = 0.0
            retM = 0.0
            retY = 0.0
            ' For example, gray 200,200,200 gives C=M=Y=0 and K=55, whatever profile is loaded.
            retK = 255 - inpR
        Else
            Dim bytes4(3) As Byte
            bytes4(0) = inpR
            bytes4(1) = inpG
            bytes4(2) = inpB
            bytes4(3) = 0
            '
            Dim ndx0 As Integer = BitConverter.ToInt32(bytes4, 0)
            Dim ndx As Integer = ndx0

            ' For example, R=1, G=2, B=3 packs to 1 + 2*256 + 3*65536 = 197121, so C, M, Y and K
            ' are read from bytes 788484 to 788487.
            ndx *= 4
            retC = prvPixelBytes_RGBtoCMYK(ndx + 0)
            retM = prvPixelBytes_RGBtoCMYK(ndx + 1)
            retY = prvPixelBytes_RGBtoCMYK(ndx + 2)
            retK = prvPixelBytes_RGBtoCMYK(ndx + 3)
        End If
    End Sub
    '
    Function RGB_ScreenColor_To_PrintColor(inpColor As Global.System.Drawing.Color) As Global.System.Drawing.Color

        ' Round-trips the color through CMYK and back to show how it would look printed. The input
        ' alpha is dropped, so the result is always opaque.
        Dim red As Integer = inpColor.R
        Dim green As Integer = inpColor.G
        Dim blue As Integer = inpColor.B
        Dim c0, m0, y0, k0 As Integer
        Dim r2, g2, b2 As Integer
        '
        RGB_GetCMYK(red, green, blue, c0, m0, y0, k0)
        CMYK_GetRGB(c0, m0, y0, k0, r2, g2, b2)
        Dim retClr = Global.System.Drawing.Color.FromArgb(r2, g2, b2)
        Return retClr
        '
    End Function
    '
    '
    Shared Sub CMYK_Darken(inpC As Double, inpM As Double, inpY As Double, inpK As Double, addBlack As Double, ByRef retC As Double, ByRef retM As Double, ByRef retY As Double, ByRef retK As Double)
        ' Only K changes, clamped at 255. For example, K=200 plus 80 gives 255. A negative
        ' addBlack is not clamped at 0.
        retC = inpC
        retM = inpM
        retY = inpY
        retK = inpK + addBlack
        If retK > 255 Then
            retK = 255
        End If
        '
    End Sub
    '
    Shared Sub RGB_Darken(inpR As Integer, inpG As Integer, inpB As Integer, addBlack As Integer, ByRef retR As Integer, ByRef retG As Integer, ByRef retB As Integer)
        ' addBlack 0 = nothing more dark
        ' addBlack = maximum = fully  black
        Dim factor As Double
        ' Each channel is scaled by (1 - addBlack/255). For example, R=200 with addBlack=51 gives
        ' a factor of 0.2 and a result of 160. The clamps below cover addBlack values outside 0 to
        ' 255.
        factor = addBlack / 255
        retR = inpR * (1 - factor)
        retG = inpG * (1 - factor)
        retB = inpB * (1 - factor)
        If retR < 0 Then
            retR = 0
        End If
        If retG < 0 Then
            retG = 0
        End If
        If retB < 0 Then
            retB = 0
        End If
        If retR > 255 Then
            retR = 255
        End If
        If retG > 255 Then
            retG = 255
        End If
        If retB > 255 Then
            retB = 255
        End If
        '
    End Sub
    '
    Shared Sub RGB_Darken(inpColor As Global.System.Drawing.Color, addBlack As Integer, ByRef retColor As Global.System.Drawing.Color)
        ' addBlack 0 = nothing more dark
        ' addBlack = maximum = fully  black
        '
        '
        Dim red As Integer = inpColor.R
        ' The alpha of inpColor is not carried into retColor.
        Dim green As Integer = inpColor.G
        Dim blue As Integer = inpColor.B
        Dim r2, g2, b2 As Integer
        '
        RGB_Darken(red, green, blue, addBlack, r2, g2, b2)
        retColor = Drawing.Color.FromArgb(r2, g2, b2)
        '
    End Sub
    '
    Sub CMYK_GetRGB(inpC As Integer, inpM As Integer, inpY As Integer, inpK As Integer, ByRef retR As Integer, ByRef retG As Integer, ByRef retB As Integer)
        '
        If inpC = inpM AndAlso inpM = inpY AndAlso inpC = 0 Then
            '   grayscale means no color only black
            retR = 255 - inpK
            ' This shortcut applies only when C, M and Y are all 0. For example, K=55 gives
            ' 200,200,200.
            retG = 255 - inpK
            retB = 255 - inpK
        Else
            ' Values here must fit in a Byte, or the assignments below overflow.
            Dim bytes4(3) As Byte
            bytes4(0) = inpC
            bytes4(1) = inpM
            bytes4(2) = inpY
            bytes4(3) = inpK

            Dim bytes3(2) As Byte
            Dim ndx As Integer = BitConverter.ToInt32(bytes4, 0)
            Dim ndx0 As Integer = 0

            ' A packed key that has already been converted returns the stored bytes without any
            ' imaging work.
            If prvKnownCMYKtoRGB.ContainsKey(ndx) Then
                bytes3 = prvKnownCMYKtoRGB.Item(ndx)
                Dim clr = Drawing.Color.FromArgb(ndx0)
                retR = bytes3(0)
                retG = bytes3(1)
                retB = bytes3(2)
                '
            Else
                '
                Dim bmpCMYK = modWPFimaging.BitmapImage_FromPixelBytes(bytes4, 1, 1, Media.PixelFormats.Cmyk32, 96, 96, True)
                Dim bmp3 As Global.System.Windows.Media.Imaging.BitmapSource
                bmp3 = Nothing
                If IsNothing(prvColorContext_CMYK) Then
                    bmp3 = modWPFimaging.BitmapImage2BitmapImage_ChangeFormat(bmpCMYK, Media.PixelFormats.Rgb24)
                Else
                    bmp3 = modWPFimaging.BitmapImage2BitmapImage_ChangeColorContext(bmpCMYK, Media.PixelFormats.Rgb24, prvColorContext_CMYK, prvColorContext_RGB)
                End If

                Dim retActBytesPerRow As Integer
                retActBytesPerRow = 0
                modWPFimaging.BitmapImage2PixelBytes(bmp3, bytes3, retActBytesPerRow)

                retR = bytes3(0)
                retG = bytes3(1)
                retB = bytes3(2)
                ' Each key is added only after the ContainsKey check has failed, so the dictionary
                ' never receives a duplicate. DoSetup clears it whenever a profile changes.
                prvKnownCMYKtoRGB.Add(ndx, bytes3)
                '
            End If
        End If
    End Sub
    ''' <summary>
    ''' Converts one pixel per call by plain format change. It ignores both profiles and the table.
    ''' </summary>
    Sub RGB_GetCMYK_OLD(inpR As Integer, inpG As Integer, inpB As Integer, ByRef retC As Integer, ByRef retM As Integer, ByRef retY As Integer, ByRef retK As Integer)
        Dim bytes3(2) As Byte
        bytes3(0) = inpR
        bytes3(1) = inpG
        bytes3(2) = inpB
        Dim bmp3 = modWPFimaging.BitmapImage_FromPixelBytes(bytes3, 1, 1, Media.PixelFormats.Rgb24, 96, 96, True)
        Dim bmp4 = modWPFimaging.BitmapImage2BitmapImage_ChangeFormat(bmp3, Media.PixelFormats.Cmyk32)
        Dim bytes4(3) As Byte
        Dim retActBytesPerRow As Integer
        retActBytesPerRow = 0
        modWPFimaging.BitmapImage2PixelBytes(bmp4, bytes4, retActBytesPerRow)
        retC = bytes4(0)
        retM = bytes4(1)
        retY = bytes4(2)
        retK = bytes4(3)
    End Sub
    '
    ' =========================================================================================
    Private disposedValue As Boolean

    ''' <summary>
    ''' The disposedValue flag makes repeated calls do nothing. The file deletions run only when
    ''' disposing is True.
    ''' </summary>
    Protected Overridable Sub Dispose(disposing As Boolean)
        If Not Me.disposedValue Then
            If disposing Then
                '   delete the tempFiles
                modFileAPI.File_Delete(prvColorContext_CMYK_FNtoDelete)
                modFileAPI.File_Delete(prvColorContext_RGB_FNtoDelete)
            End If

            Me.disposedValue = True
        End If
    End Sub
    ''' <summary>
    ''' Only the managed path with disposing set to True is ever taken, because there is no
    ''' finalizer in this class.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Do not change this code.  Put cleanup code in 'Dispose(disposing As Boolean)' method
        Me.Dispose(disposing:=True)
        GC.SuppressFinalize(Me)
    End Sub


End Class
