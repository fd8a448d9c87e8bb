''' <summary>
''' Converts images among WPF bitmap sources, GDI and GDI+ bitmaps, encoded JPEG, PNG, TIFF and BMP
''' bytes, and packed pixel byte arrays, and splits or merges color bands of CMYK,
''' five-byte-per-pixel CMYK and BGRA images. Two routines act as hubs: BitmapImage2PixelBytes reads
''' a source row by row into a packed array, and BitmapImage_FromPixelBytes writes such an array
''' into a WriteableBitmap and turns it into a BitmapImage through an in-memory TIFF round trip.
''' Every function here that returns a BitmapImage caches pixels on load, clears StreamSource and
''' freezes it, so input streams can be closed at once. A smaller group maps System.Drawing fonts to
''' WPF font types.
''' </summary>
Module modWPFimaging
    ''' <summary>
    ''' GDI object-type code that makes GetCurrentObject return the bitmap selected into a device
    ''' context.
    ''' </summary>
    Private Const OBJ_BITMAP As Integer = 7

    ''' <summary>
    ''' Releases a GDI object; BitmapImage_FromBitmap calls it on each branch to free the HBITMAP
    ''' that Bitmap.GetHbitmap created.
    ''' </summary>
    Private Declare Function DeleteObject Lib "gdi32" (ByVal hObject As IntPtr) As Integer

    ''' <summary>
    ''' Returns the object of the requested type currently selected into the device context; the DC
    ''' keeps owning it.
    ''' </summary>
    Private Declare Function GetCurrentObject Lib "gdi32" (ByVal hdc As IntPtr, ByVal uObjectType As Integer) As IntPtr

    ''' <summary>
    ''' Looks up the bitmap selected into the device context. The handle still belongs to the DC, so
    ''' BitmapImage_FromHDC only reads it through Image.FromHbitmap and never passes it to
    ''' DeleteObject.
    ''' </summary>
    Private Function hDC_GetHBitMap(hDC As IntPtr) As IntPtr
        Return GetCurrentObject(hDC, OBJ_BITMAP)
    End Function


    ''' <summary>
    ''' Copies the whole source with a single CopyPixels call into an array of height × stride bytes
    ''' and returns both. The stride is bytes per pixel × width for 40, 32, 24 and 8 bits per pixel,
    ''' and width rounded up to whole bytes for 1 bit per pixel; other depths keep the value from
    ''' the general formula. BitmapImage_CMYKA40_GetCMYKandBW_2 uses this reader instead of the
    ''' row-by-row one.
    ''' </summary>
    Public Sub BitmapImage2RawPaddedBytes(bmpI As System.Windows.Media.Imaging.BitmapSource, ByRef retBytes() As Byte, ByRef retStride As Integer)
        Dim bmpWidth As Integer = bmpI.PixelWidth
        Dim bmpHeight As Integer = bmpI.PixelHeight
        ' General formula, kept only for depths the Select Case below does not list; it divides in
        ' floating point and CInt rounds the result.
        Dim PxByteStride As Integer = CInt(bmpWidth * (bmpI.Format.BitsPerPixel + 7) / 8)
        Select Case bmpI.Format.BitsPerPixel
            Case 40
                PxByteStride = bmpWidth * 5
            Case 32
                PxByteStride = bmpWidth * 4
            Case 24
                PxByteStride = bmpWidth * 3
            Case 8
                PxByteStride = bmpWidth * 1
            Case 1
                ' One-bit rows hold eight pixels per byte, rounded up: width 10 gives 10 / 8 =
                ' 1.25, which is above 10 \ 8 = 1, so the stride becomes 2; width 16 gives exactly
                ' 2.
                Dim checkV As Double = bmpWidth / 8
                Dim checkI As Integer = bmpWidth \ 8
                If checkV > checkI Then checkI += 1
                PxByteStride = checkI
        End Select
        ' CopyPixels with Int32Rect.Empty copies the full image and needs the buffer to hold
        ' stride × height bytes, which this size matches exactly.
        Dim outArr(bmpHeight * PxByteStride - 1) As Byte
        bmpI.CopyPixels(System.Windows.Int32Rect.Empty, outArr, PxByteStride, 0)
        For idx As Integer = 0 To outArr.Length - 1
            If outArr(idx) <> 0 Then
                outArr(idx) = outArr(idx)
            End If
        Next

        retBytes = outArr
        retStride = PxByteStride
    End Sub

    ''' <summary>
    ''' Reads a source into a packed array using the same stride rules as
    ''' BitmapImage2RawPaddedBytes, but copies one row per CopyPixels call into offset j × stride.
    ''' Most routines in this module start from this array, and BitmapImage_FromPixelBytes expects
    ''' the same layout, so the two round-trip. Example: a 3 × 2 Bgr24 image gives stride 9 and 18
    ''' bytes, with row 1 starting at offset 9.
    ''' </summary>
    Public Sub BitmapImage2PixelBytes(bmpI As System.Windows.Media.Imaging.BitmapSource, ByRef retBytes() As Byte, ByRef retStride As Integer)
        Dim bmpWidth As Integer = bmpI.PixelWidth
        Dim bmpHeight As Integer = bmpI.PixelHeight
        ' Integer formula for unlisted depths: total row bits rounded up to whole bytes, e.g. 16
        ' bits per pixel at width 3 gives (48 + 7) \ 8 = 6.
        Dim PxByteStride As Integer = (bmpWidth * bmpI.Format.BitsPerPixel + 7) \ 8
        Select Case bmpI.Format.BitsPerPixel
            Case 40
                PxByteStride = bmpWidth * 5
            Case 32
                PxByteStride = bmpWidth * 4
            Case 24
                PxByteStride = bmpWidth * 3
            Case 8
                PxByteStride = bmpWidth * 1
            Case 1
                Dim checkV As Double = bmpWidth / 8
                Dim checkI As Integer = bmpWidth \ 8
                If checkV > checkI Then checkI += 1
                PxByteStride = checkI
        End Select
        Dim outArr(bmpHeight * PxByteStride - 1) As Byte
        Dim sourceRect As System.Windows.Int32Rect
        Dim outStart As Integer = 0
        For j As Integer = 0 To bmpHeight - 1
            ' A one-pixel-high rectangle for row j; CopyPixels writes its bytes at outStart, which
            ' advances by one stride per row.
            sourceRect = New System.Windows.Int32Rect(0, j, bmpWidth, 1)
            bmpI.CopyPixels(sourceRect, outArr, PxByteStride, outStart)
            outStart += PxByteStride
        Next
        If bmpI.Format.BitsPerPixel = 1 Then
            For idx As Integer = 0 To outArr.Length - 1
                If outArr(idx) <> 0 Then
                    outArr(idx) = outArr(idx)
                End If
            Next
        End If
        retBytes = outArr
        retStride = PxByteStride
    End Sub

    ''' <summary>
    ''' Builds an image from a packed pixel buffer. It derives the row stride from the format,
    ''' returns Nothing unless the buffer holds exactly stride × height bytes, writes the bytes into
    ''' a WriteableBitmap, then hands it to BitmapImage_FromWriteableBitmap. Example: Gray8 at 10 ×
    ''' 4 needs exactly 40 bytes; 39 or 41 yields Nothing. The ByRef array is only read.
    ''' </summary>
    Public Function BitmapImage_FromPixelBytes(ByRef inpBytes() As Byte, imgWidth As Integer, imgHeight As Integer, bytesPxFormat As System.Windows.Media.PixelFormat, dpiX As Double, dpiY As Double, Optional preservePixelFormat As Boolean = True) As System.Windows.Media.Imaging.BitmapImage
        Dim bytesPxStride As Integer = 0

        ' Default for formats not listed below: whole bytes per pixel times width, so Bgr32 or
        ' Pbgra32 get width × 4, while depths under 8 bits other than BlackWhite truncate to 0.
        bytesPxStride = imgWidth * (bytesPxFormat.BitsPerPixel \ 8)
        Select Case bytesPxFormat
            ' BlackWhite packs eight pixels per byte with each row rounded up: width 10 gives 2
            ' bytes per row.
            Case System.Windows.Media.PixelFormats.BlackWhite
                Dim checkV As Double = imgWidth / 8
                bytesPxStride = imgWidth \ 8
                If checkV > bytesPxStride Then bytesPxStride += 1
            Case System.Windows.Media.PixelFormats.Gray8
                bytesPxStride = imgWidth * 1
            Case System.Windows.Media.PixelFormats.Bgr24
                bytesPxStride = imgWidth * 3
            Case System.Windows.Media.PixelFormats.Rgb24
                bytesPxStride = imgWidth * 3
            Case System.Windows.Media.PixelFormats.Bgra32
                bytesPxStride = imgWidth * 4
            Case System.Windows.Media.PixelFormats.Cmyk32
                bytesPxStride = imgWidth * 4
            Case System.Windows.Media.PixelFormats.Indexed8
                bytesPxStride = imgWidth * 1
            Case Else
        End Select

        ' The length check guards WritePixels; callers such as BitmapImage_FromBitmap and
        ' BitmapImage_InvertColorChannels pass this Nothing straight back to their own callers.
        If inpBytes.Length <> bytesPxStride * imgHeight Then Return Nothing

        Dim outWrBMI As New System.Windows.Media.Imaging.WriteableBitmap(imgWidth, imgHeight, dpiX, dpiY, bytesPxFormat, Nothing)
        outWrBMI.WritePixels(New System.Windows.Int32Rect(0, 0, imgWidth, imgHeight), inpBytes, bytesPxStride, 0)
        ' Going through BitmapImage_FromWriteableBitmap gives the caller a frozen BitmapImage
        ' decoded from its own encoded copy; preservePixelFormat decides whether the decoder keeps
        ' the pixel format.
        Dim outBMI As System.Windows.Media.Imaging.BitmapImage = BitmapImage_FromWriteableBitmap(outWrBMI, preservePixelFormat)
        Return outBMI
    End Function

    ''' <summary>
    ''' Decodes an encoded image held in memory. A page index below 1 loads it through the
    ''' two-argument BitmapImage_FromStream; 1 or more treats the bytes as TIFF, takes that
    ''' zero-based frame, copies it into a WriteableBitmap and re-encodes it into a BitmapImage. The
    ''' stream is closed before returning, which works because both paths read all pixels on load.
    ''' </summary>
    Public Function BitmapImage_FromBytes(ByRef inpBytes() As Byte, Optional ByVal pgIdx As Integer = 0, Optional ByVal useColorProfile As Boolean = False) As System.Windows.Media.Imaging.BitmapImage
        'http://msdn.microsoft.com/en-us/library/ms404640%28v=vs.100%29.aspx

        Dim ms As System.IO.MemoryStream = Nothing
        ms = New System.IO.MemoryStream(inpBytes)
        ms.Position = 0
        ' The If operator evaluates only the chosen branch, so a page index of 0 or any negative
        ' value decodes with BitmapImage and never creates a TIFF decoder.
        Dim outBMI As System.Windows.Media.Imaging.BitmapImage = If(pgIdx < 1, BitmapImage_FromStream(ms, useColorProfile), BitmapImage_FromWriteableBitmap(New System.Windows.Media.Imaging.WriteableBitmap(BitmapImage_FromStream(ms, pgIdx, useColorProfile))))
        ms.Close()
        ms.Dispose()

        Return outBMI
    End Function

    ''' <summary>
    ''' Rewinds the stream, so it must be seekable and any earlier position is ignored. OnLoad
    ''' caching reads every pixel during EndInit; clearing StreamSource and freezing then leave an
    ''' image that holds no stream reference and can be shared across threads. PreservePixelFormat
    ''' keeps the file's format; the embedded color profile is ignored unless useColorProfile is
    ''' True.
    ''' </summary>
    Public Function BitmapImage_FromStream(imageStream As System.IO.Stream, useColorProfile As Boolean) As System.Windows.Media.Imaging.BitmapImage
        imageStream.Position = 0
        Dim bi As System.Windows.Media.Imaging.BitmapImage = New System.Windows.Media.Imaging.BitmapImage()
        bi.BeginInit()
        bi.CacheOption = System.Windows.Media.Imaging.BitmapCacheOption.OnLoad
        bi.CreateOptions = System.Windows.Media.Imaging.BitmapCreateOptions.PreservePixelFormat
        If Not useColorProfile Then bi.CreateOptions = bi.CreateOptions Or System.Windows.Media.Imaging.BitmapCreateOptions.IgnoreColorProfile

        bi.StreamSource = imageStream
        bi.EndInit()
        ' Must happen before Freeze, because a frozen image can no longer be changed.
        bi.StreamSource = Nothing
        bi.Freeze()
        Return bi
    End Function

    ''' <summary>
    ''' Page-aware overload. Indexes below 1 go to the single-image overload; any other index
    ''' decodes the stream as TIFF whatever its actual format and returns Frames(pgIdx), so 1 is the
    ''' second page and an index past the last page throws. This branch does not rewind the stream,
    ''' so callers position it first, as BitmapImage_FromBytes does.
    ''' </summary>
    Public Function BitmapImage_FromStream(imageStream As System.IO.Stream, pgIdx As Integer, useColorProfile As Boolean) As System.Windows.Media.Imaging.BitmapSource
        If pgIdx < 1 Then
            Return BitmapImage_FromStream(imageStream, useColorProfile)
        End If

        Dim decOpts As System.Windows.Media.Imaging.BitmapCreateOptions = Nothing
        decOpts = System.Windows.Media.Imaging.BitmapCreateOptions.PreservePixelFormat
        If Not useColorProfile Then decOpts = decOpts Or System.Windows.Media.Imaging.BitmapCreateOptions.IgnoreColorProfile
        Dim tifDecoder As System.Windows.Media.Imaging.TiffBitmapDecoder = Nothing
        ' OnLoad lets the caller close the stream once the frame has been taken.
        tifDecoder = New System.Windows.Media.Imaging.TiffBitmapDecoder(imageStream, decOpts, System.Windows.Media.Imaging.BitmapCacheOption.OnLoad)
        Dim bFrame As System.Windows.Media.Imaging.BitmapFrame = tifDecoder.Frames(pgIdx)
        Return bFrame
    End Function

    ''' <summary>
    ''' Encodes the source as one JPEG frame into a new MemoryStream. With targetMaxOutputSize of 0
    ''' or less it encodes once. Otherwise, while the output is at least that size and the quality
    ''' is 50 or more, it lowers quality by 7 and encodes again; the last attempt is returned even
    ''' if still too large. Example starting at 90: 90, 83, 76, 69, 62, 55, 48, then stop. The
    ''' stream is left positioned at its end.
    ''' </summary>
    Public Function BitmapImage2JPEGbytes(bitmapImage As System.Windows.Media.Imaging.BitmapSource,
                                          jpgQualityPct As Integer, Optional targetMaxOutputSize As Integer = 0) As IO.MemoryStream

        Dim outMS As New IO.MemoryStream

        Dim jpegBitmapEncoder As New System.Windows.Media.Imaging.JpegBitmapEncoder

        Do
            ' Empties the stream so only the latest attempt remains in it.
            outMS.SetLength(0)
            outMS.Position = 0

            ' A fresh encoder each pass, because a WPF BitmapEncoder can be saved only once.
            jpegBitmapEncoder = New System.Windows.Media.Imaging.JpegBitmapEncoder
            jpegBitmapEncoder.Frames.Clear()
            jpegBitmapEncoder.QualityLevel = jpgQualityPct
            jpegBitmapEncoder.Frames.Add(System.Windows.Media.Imaging.BitmapFrame.Create(bitmapImage))

            jpegBitmapEncoder.Save(outMS)

            ' Output exactly equal to the limit also counts as too large and triggers another
            ' pass.
            If outMS.Length >= targetMaxOutputSize AndAlso targetMaxOutputSize >= 1 Then
                If jpgQualityPct >= 50 Then
                    jpgQualityPct -= 7
                Else
                    Exit Do
                End If
            Else
                Exit Do
            End If
        Loop

        Return outMS
    End Function

    ''' <summary>
    ''' Wraps the source in a FormatConvertedBitmap; WPF performs the conversion when pixels are
    ''' requested, and the result keeps referencing the source and is not frozen.
    ''' </summary>
    Public Function BitmapImage2BitmapImage_ChangeFormat(bitmapImage As System.Windows.Media.Imaging.BitmapSource, destFormat As System.Windows.Media.PixelFormat) As System.Windows.Media.Imaging.BitmapSource
        Dim fc As New System.Windows.Media.Imaging.FormatConvertedBitmap
        fc.BeginInit()
        fc.Source = bitmapImage
        fc.DestinationFormat = destFormat
        fc.EndInit()
        Return fc
    End Function

    ''' <summary>
    ''' Converts between color profiles with a ColorConvertedBitmap, falling back to a plain format
    ''' change when neither context is given. A missing source context is filled first from a
    ''' context built from the source's pixel format, then from the first embedded context of a
    ''' frame made from the source; a missing destination context from one built from destFormat.
    ''' Each attempt sits in its own Try so a failure just moves on to the next fallback, and a side
    ''' still empty afterwards copies the other side.
    ''' </summary>
    Public Function BitmapImage2BitmapImage_ChangeColorContext(bitmapImage As System.Windows.Media.Imaging.BitmapSource, destFormat As System.Windows.Media.PixelFormat, srcICCfn As System.Windows.Media.ColorContext, destICCfn As System.Windows.Media.ColorContext) As System.Windows.Media.Imaging.BitmapSource
        If IsNothing(srcICCfn) AndAlso IsNothing(destICCfn) Then Return BitmapImage2BitmapImage_ChangeFormat(bitmapImage, destFormat)

        Dim cc As New System.Windows.Media.Imaging.ColorConvertedBitmap
        cc.BeginInit()

        cc.Source = bitmapImage
        cc.SourceColorContext = srcICCfn
        cc.DestinationColorContext = destICCfn
        cc.DestinationFormat = destFormat

        If IsNothing(cc.SourceColorContext) Then
            Try
                cc.SourceColorContext = New System.Windows.Media.ColorContext(bitmapImage.Format)
            Catch ex As Exception

            End Try
        End If
        If IsNothing(cc.SourceColorContext) Then
            Try
                ' When the frame carries no embedded profile this indexing throws; the exception
                ' is caught and the context stays Nothing for the steps below.
                cc.SourceColorContext = System.Windows.Media.Imaging.BitmapFrame.Create(bitmapImage).ColorContexts(0)
            Catch ex As Exception

            End Try
        End If
        If IsNothing(cc.DestinationColorContext) Then
            Try
                cc.DestinationColorContext = New System.Windows.Media.ColorContext(destFormat)
            Catch ex As Exception

            End Try
        End If
        ' Copying the known context to the empty side makes sure both contexts are set before
        ' EndInit.
        If IsNothing(cc.DestinationColorContext) Then
            cc.DestinationColorContext = cc.SourceColorContext
        End If
        If IsNothing(cc.SourceColorContext) Then
            cc.SourceColorContext = cc.DestinationColorContext
        End If

        cc.EndInit()
        Return cc
    End Function

    ''' <summary>
    ''' Copies the bitmap currently selected into a device context. Image.FromHbitmap makes a GDI+
    ''' copy, so the DC's bitmap is left in place and not deleted; the temporary GDI+ bitmap is
    ''' disposed after BitmapImage_FromBitmap has copied its pixels.
    ''' </summary>
    Public Function BitmapImage_FromHDC(ByVal inpHDC As IntPtr) As System.Windows.Media.Imaging.BitmapImage

        Dim hBitMap As IntPtr = hDC_GetHBitMap(inpHDC)

        Dim inpBitmap As System.Drawing.Bitmap = System.Drawing.Image.FromHbitmap(hBitMap)

        Dim outImg As System.Windows.Media.Imaging.BitmapImage = BitmapImage_FromBitmap(inpBitmap)

        inpBitmap.Dispose()

        Return outImg

    End Function

    ''' <summary>
    ''' Accepts any Image, but CType requires it to actually be a Bitmap; other Image types raise
    ''' InvalidCastException.
    ''' </summary>
    Public Function BitmapImage_FromBitmap(ByVal inpImage As System.Drawing.Image) As System.Windows.Media.Imaging.BitmapImage
        Dim inpBitmap As System.Drawing.Bitmap = CType(inpImage, System.Drawing.Bitmap)
        Return BitmapImage_FromBitmap(inpBitmap)
    End Function

    ''' <summary>
    ''' Two paths. Format32bppArgb bitmaps are read as raw bytes and rebuilt as Bgra32 through
    ''' BitmapImage_FromPixelBytes, keeping the alpha bytes and the GDI+ resolution. All other
    ''' formats go from the GDI HBITMAP to a BitmapSource, are encoded as BMP in memory and decoded
    ''' into a BitmapImage cached on load and frozen. The ARGB path returns Nothing if the byte
    ''' count check in BitmapImage_FromPixelBytes fails.
    ''' </summary>
    Public Function BitmapImage_FromBitmap(ByVal inpBitmap As System.Drawing.Bitmap) As System.Windows.Media.Imaging.BitmapImage

        ' GetHbitmap creates a new GDI object on every call; each branch below releases it with
        ' DeleteObject before returning.
        Dim bmph As IntPtr = inpBitmap.GetHbitmap()

        If inpBitmap.PixelFormat = System.Drawing.Imaging.PixelFormat.Format32bppArgb Then
            Dim outBytes(0) As Byte
            Dim outStride As Integer
            ' Image_GetBytes fills the array and stride; BitmapImage_FromPixelBytes then requires
            ' exactly width × 4 × height bytes for Bgra32.
            Image_GetBytes(inpBitmap, outBytes, inpBitmap.PixelFormat, outStride)
            Dim pxByteStride As Integer = Math.Abs(outStride)
            DeleteObject(bmph)
            Return BitmapImage_FromPixelBytes(outBytes, inpBitmap.Width, inpBitmap.Height, System.Windows.Media.PixelFormats.Bgra32, inpBitmap.HorizontalResolution, inpBitmap.VerticalResolution)

        Else
            ' The BMP round trip below yields a BitmapImage decoded from its own in-memory copy of
            ' the pixels, after which the HBITMAP is deleted.
            Dim bfi As System.Windows.Media.Imaging.BitmapSource = _
                System.Windows.Interop.Imaging.CreateBitmapSourceFromHBitmap( _
                    bmph, _
                    IntPtr.Zero, _
                    System.Windows.Int32Rect.Empty, _
                    System.Windows.Media.Imaging.BitmapSizeOptions.FromEmptyOptions _
                )
            If inpBitmap.PixelFormat = System.Drawing.Imaging.PixelFormat.Format32bppArgb Then
                bfi = BitmapImage2BitmapImage_ChangeFormat(bfi, System.Windows.Media.PixelFormats.Bgra32)
            End If

            Dim encoder As System.Windows.Media.Imaging.BmpBitmapEncoder = New System.Windows.Media.Imaging.BmpBitmapEncoder()

            Dim memStrI As New System.IO.MemoryStream

            encoder.Frames.Add(System.Windows.Media.Imaging.BitmapFrame.Create(bfi))
            encoder.Save(memStrI)

            ' A second stream over a copy of the encoded bytes; the BitmapImage reads from this
            ' one.
            Dim memStrO As New System.IO.MemoryStream(memStrI.ToArray)

            Dim bi As System.Windows.Media.Imaging.BitmapImage = New System.Windows.Media.Imaging.BitmapImage()
            bi.BeginInit()
            bi.CacheOption = System.Windows.Media.Imaging.BitmapCacheOption.OnLoad
            bi.StreamSource = memStrO
            ' OnLoad caching decodes everything here, which lets both streams be closed and
            ' StreamSource be cleared before Freeze.
            bi.EndInit()

            memStrI.Close()
            memStrI.Dispose()

            bi.StreamSource = Nothing
            memStrO.Close()
            memStrO.Dispose()
            bi.Freeze()

            DeleteObject(bmph)

            Return bi
        End If

    End Function

    ''' <summary>
    ''' Converts to a GDI+ Bitmap through an in-memory BMP. A GDI+ Bitmap loaded from a stream needs
    ''' that stream for its lifetime, so it is copied into a second Bitmap and the first is
    ''' disposed; the Using block then disposes the stream even on the Return path. The copy is
    ''' given the source's DPI, and the caller owns and disposes the result.
    ''' </summary>
    Public Function BitmapImage2Bitmap(bitmapImage As System.Windows.Media.Imaging.BitmapSource) As System.Drawing.Bitmap

        Using outMS As New IO.MemoryStream()
            Dim outBE As System.Windows.Media.Imaging.BitmapEncoder = New System.Windows.Media.Imaging.BmpBitmapEncoder()

            outBE.Frames.Add(System.Windows.Media.Imaging.BitmapFrame.Create(bitmapImage))
            outBE.Save(outMS)
            outMS.Position = 0

            Dim inpBMP1 As New System.Drawing.Bitmap(outMS)

            Dim inpBMP2 As New System.Drawing.Bitmap(inpBMP1)

            inpBMP1.Dispose()

            inpBMP2.SetResolution(CSng(bitmapImage.DpiX), CSng(bitmapImage.DpiY))

            Return inpBMP2

        End Using
    End Function

    ''' <summary>
    ''' Scales with a TransformedBitmap whose factors are target over source size, e.g. 400 × 300 to
    ''' 200 × 200 gives 0.5 and about 0.667, so aspect ratio is not kept. The result is computed
    ''' lazily, references the source and is not frozen.
    ''' </summary>
    Public Function BitmapImage2BitmapImage_ReSample(bitmapImage As System.Windows.Media.Imaging.BitmapSource, outWidth As Integer, outHeight As Integer) As System.Windows.Media.Imaging.BitmapSource
        Dim scaleX As Double = outWidth / bitmapImage.PixelWidth
        Dim scaleY As Double = outHeight / bitmapImage.PixelHeight
        Dim resized As New System.Windows.Media.Imaging.TransformedBitmap()
        resized.BeginInit()
        resized.Source = bitmapImage
        resized.Transform = New System.Windows.Media.ScaleTransform(scaleX, scaleY)
        resized.EndInit()
        Return resized
    End Function

    ''' <summary>
    ''' Decodes the first image of encoded file bytes, ignoring its color profile, and returns its
    ''' packed pixels with size, format and stride as read by BitmapImage2PixelBytes.
    ''' </summary>
    Public Sub ArrayB_FileBytesToImageBytes(ByRef inpFileBytes() As Byte, ByRef retImageBytes() As Byte, ByRef retImageWidth As Integer, ByRef retImageHeight As Integer, ByRef retImageDataFormat As System.Windows.Media.PixelFormat, ByRef retImageDataStride As Integer)
        Dim bmpI As System.Windows.Media.Imaging.BitmapImage = BitmapImage_FromBytes(inpFileBytes, 0, False)


        retImageWidth = bmpI.PixelWidth
        retImageHeight = bmpI.PixelHeight
        retImageDataFormat = bmpI.Format

        BitmapImage2PixelBytes(bmpI, retImageBytes, retImageDataStride)

        Return

    End Sub

    Public Sub TIF_Resample()

    End Sub

    ''' <summary>
    ''' Creates a TIFF encoder for multi-page output: pages are added with TIFencoder_AddPage and
    ''' Save is called once at the end.
    ''' </summary>
    Public Function TIF_GetEncoder(tifCompression As System.Windows.Media.Imaging.TiffCompressOption) As System.Windows.Media.Imaging.TiffBitmapEncoder

        Dim outENC As New System.Windows.Media.Imaging.TiffBitmapEncoder

        outENC.Compression = tifCompression

        Return outENC

    End Function

    ''' <summary>
    ''' Compression is a single setting on the encoder, so each call replaces it and the value from
    ''' the last call applies to every page when Save runs.
    ''' </summary>
    Public Sub TIFencoder_AddPage(tifEnc As System.Windows.Media.Imaging.TiffBitmapEncoder, inpBitmapSrc As System.Windows.Media.Imaging.BitmapSource, tifCompression As System.Windows.Media.Imaging.TiffCompressOption)

        tifEnc.Compression = tifCompression
        tifEnc.Frames.Add(System.Windows.Media.Imaging.BitmapFrame.Create(inpBitmapSrc))

    End Sub

    ''' <summary>
    ''' Splits a five-byte-per-pixel source. It reads packed bytes, passes them through
    ''' ArrayB_RemoveImageRowPadding and ArrayB_CMYKA_GetA, and builds a Gray8 image from the
    ''' resulting one-byte-per-pixel array. The CMYK result is WPF's format conversion of the input
    ''' to Cmyk32.
    ''' </summary>
    Public Sub BitmapImage_CMYKA40_GetCMYKandA(inpBMPI As System.Windows.Media.Imaging.BitmapSource, ByRef retCMYKbmi As System.Windows.Media.Imaging.BitmapSource, ByRef retAbmi As System.Windows.Media.Imaging.BitmapSource)

        Dim bytes8bit(0) As Byte
        Dim bytesStride As Integer
        ' For 40 bits per pixel the stride comes back as width × 5.
        BitmapImage2PixelBytes(inpBMPI, bytes8bit, bytesStride)
        Dim bytesStride2 As Integer = Math.Abs(bytesStride)

        Dim padStride As Integer = inpBMPI.PixelWidth * 4
        'is not really padded to long boundary, since the stride is already 64bit aligned when 40bit format (5 bytes per pixel) is used
        If padStride Mod 4 <> 0 Then padStride += 4 - padStride Mod 4
        ArrayB_RemoveImageRowPadding(bytes8bit, inpBMPI.Format.BitsPerPixel, inpBMPI.PixelWidth, bytesStride2)

        Dim bytes8bitA(0) As Byte
        ArrayB_CMYKA_GetA(bytes8bit, bytes8bitA)

        For idx As Integer = 0 To bytes8bitA.Length - 1
            If bytes8bitA(idx) <> 0 Then
                bytes8bitA(idx) = bytes8bitA(idx)
            End If
        Next

        ' Gray8 needs exactly width × height bytes; any other length leaves retAbmi Nothing.
        retAbmi = BitmapImage_FromPixelBytes(bytes8bitA, inpBMPI.PixelWidth, inpBMPI.PixelHeight, System.Windows.Media.PixelFormats.Gray8, inpBMPI.DpiX, inpBMPI.DpiY)
        ArrayB_CMYKAtoCMYK(bytes8bit)
        retCMYKbmi = BitmapImage2BitmapImage_ChangeFormat(inpBMPI, System.Windows.Media.PixelFormats.Cmyk32)

    End Sub

    ''' <summary>
    ''' Like BitmapImage_CMYKA40_GetCMYKandA, except the extracted channel is thresholded to one bit
    ''' per pixel and returned as a BlackWhite image.
    ''' </summary>
    Public Sub BitmapImage_CMYKA40_GetCMYKandBW(inpBMPI As System.Windows.Media.Imaging.BitmapSource, ByRef retCMYKbmi As System.Windows.Media.Imaging.BitmapSource, ByRef retBWbmi As System.Windows.Media.Imaging.BitmapSource)

        Dim bytes8bit(0) As Byte
        Dim bytesStride As Integer
        BitmapImage2PixelBytes(inpBMPI, bytes8bit, bytesStride)
        Dim bytesStride2 As Integer = Math.Abs(bytesStride)

        Dim padStride As Integer = inpBMPI.PixelWidth * 4
        'is not really padded to long boundary, since the stride is already 64bit aligned when 40bit format (5 bytes per pixel) is used
        If padStride Mod 4 <> 0 Then padStride += 4 - padStride Mod 4
        ArrayB_RemoveImageRowPadding(bytes8bit, inpBMPI.Format.BitsPerPixel, inpBMPI.PixelWidth, bytesStride2)

        Dim bytes8bitA(0) As Byte
        ArrayB_CMYKA_GetA(bytes8bit, bytes8bitA)

        For idx As Integer = 0 To bytes8bitA.Length - 1
            If bytes8bitA(idx) <> 0 Then
                bytes8bitA(idx) = bytes8bitA(idx)
            End If
        Next

        ' Turns the 8-bit channel into packed 1-bit rows with the arguments shown; BlackWhite then
        ' needs ceil(width / 8) × height bytes, e.g. 6 bytes for 10 × 3.
        ArrayB_8bitTo1bit(bytes8bitA, inpBMPI.PixelWidth, inpBMPI.PixelHeight, 127, True)
        retBWbmi = BitmapImage_FromPixelBytes(bytes8bitA, inpBMPI.PixelWidth, inpBMPI.PixelHeight, System.Windows.Media.PixelFormats.BlackWhite, inpBMPI.DpiX, inpBMPI.DpiY)

        ArrayB_CMYKAtoCMYK(bytes8bit)
        retCMYKbmi = BitmapImage2BitmapImage_ChangeFormat(inpBMPI, System.Windows.Media.PixelFormats.Cmyk32)

    End Sub


    ''' <summary>
    ''' Variant that reads the source with BitmapImage2RawPaddedBytes and a fixed 40-bit layout.
    ''' retBWbmi is assigned twice: first from the extracted channel, then from
    ''' BitmapImage_BGRA32_GetBGRandBW on a Bgra32 conversion of the input, so the second mask is
    ''' the one returned.
    ''' </summary>
    Public Sub BitmapImage_CMYKA40_GetCMYKandBW_2(inpBMPI As System.Windows.Media.Imaging.BitmapSource, ByRef retCMYKbmi As System.Windows.Media.Imaging.BitmapSource, ByRef retBWbmi As System.Windows.Media.Imaging.BitmapSource)

        retCMYKbmi = BitmapImage2BitmapImage_ChangeFormat(inpBMPI, System.Windows.Media.PixelFormats.Cmyk32)

        Dim bytes8bit(0) As Byte
        Dim bytesStride As Integer
        BitmapImage2RawPaddedBytes(inpBMPI, bytes8bit, bytesStride)
        Dim bytesStride2 As Integer = Math.Abs(bytesStride)

        ArrayB_RemoveImageRowPadding(bytes8bit, 40, inpBMPI.PixelWidth, bytesStride2)

        Dim bytes8bitA(0) As Byte
        ArrayB_CMYKA_GetA(bytes8bit, bytes8bitA)

        For idx As Integer = 0 To bytes8bitA.Length - 1
            If bytes8bitA(idx) <> 0 Then
                bytes8bitA(idx) = bytes8bitA(idx)
            End If
        Next

        ArrayB_8bitTo1bit(bytes8bitA, inpBMPI.PixelWidth, inpBMPI.PixelHeight, 127, True)
        retBWbmi = BitmapImage_FromPixelBytes(bytes8bitA, inpBMPI.PixelWidth, inpBMPI.PixelHeight, System.Windows.Media.PixelFormats.BlackWhite, inpBMPI.DpiX, inpBMPI.DpiY)

        Dim bgrbmi As System.Windows.Media.Imaging.BitmapSource = BitmapImage2BitmapImage_ChangeFormat(inpBMPI, System.Windows.Media.PixelFormats.Bgra32)
        ' A Nothing literal passed ByRef goes into a temporary, so the RGB image built there is
        ' discarded and only retBWbmi is written back.
        BitmapImage_BGRA32_GetBGRandBW(bgrbmi, Nothing, retBWbmi)

    End Sub

    ''' <summary>
    ''' Expects 4 bytes per pixel. Reads packed bytes, extracts the channel given by
    ''' ArrayB_BGRA_GetA and thresholds it into a BlackWhite mask, then drops the fourth byte and
    ''' reorders the rest to build an Rgb24 image. Either output is Nothing if its byte count does
    ''' not match the format.
    ''' </summary>
    Public Sub BitmapImage_BGRA32_GetBGRandBW(inpBMPI As System.Windows.Media.Imaging.BitmapSource, ByRef retBGRbmi As System.Windows.Media.Imaging.BitmapSource, ByRef retBWbmi As System.Windows.Media.Imaging.BitmapSource)

        Dim bytes8bit(0) As Byte
        Dim bytesStride As Integer
        BitmapImage2PixelBytes(inpBMPI, bytes8bit, bytesStride)
        Dim bytesStride2 As Integer = Math.Abs(bytesStride)

        Dim padStride As Integer = inpBMPI.PixelWidth * 3
        If padStride Mod 4 <> 0 Then padStride += 4 - padStride Mod 4
        ArrayB_RemoveImageRowPadding(bytes8bit, inpBMPI.Format.BitsPerPixel, inpBMPI.PixelWidth, bytesStride2)

        Dim bytes8bitA(0) As Byte
        ArrayB_BGRA_GetA(bytes8bit, bytes8bitA)
        ArrayB_8bitTo1bit(bytes8bitA, inpBMPI.PixelWidth, inpBMPI.PixelHeight, 127, True)
        Dim bwBMI As System.Windows.Media.Imaging.BitmapSource = BitmapImage_FromPixelBytes(bytes8bitA, inpBMPI.PixelWidth, inpBMPI.PixelHeight, System.Windows.Media.PixelFormats.BlackWhite, inpBMPI.DpiX, inpBMPI.DpiY)
        retBWbmi = bwBMI

        ' Rgb24 needs width × 3 × height bytes, so the array leaving these two calls must hold
        ' three bytes per pixel; the fourth byte is removed before the reorder runs.
        ArrayB_BGRAtoBGR(bytes8bit)
        ArrayB_BGRtoRGB(bytes8bit)
        Dim bgrBMI As System.Windows.Media.Imaging.BitmapSource = BitmapImage_FromPixelBytes(bytes8bit, inpBMPI.PixelWidth, inpBMPI.PixelHeight, System.Windows.Media.PixelFormats.Rgb24, inpBMPI.DpiX, inpBMPI.DpiY)
        retBGRbmi = bgrBMI

    End Sub

    ''' <summary>
    ''' Encodes one PNG frame; the returned stream is positioned at its end, so callers rewind it or
    ''' use ToArray.
    ''' </summary>
    Public Function BitmapImage2PNGbytes(bitmapImage As System.Windows.Media.Imaging.BitmapSource) As IO.MemoryStream

        Dim outMS As New IO.MemoryStream
        Dim tiffEnc As New System.Windows.Media.Imaging.PngBitmapEncoder

        tiffEnc.Frames.Add(System.Windows.Media.Imaging.BitmapFrame.Create(bitmapImage))
        tiffEnc.Save(outMS)

        Return outMS

    End Function

    ''' <summary>
    ''' Same as the PNG routine but as a single TIFF page with the given compression.
    ''' </summary>
    Public Function BitmapImage2TIFbytes(bitmapImage As System.Windows.Media.Imaging.BitmapSource, tifCompression As System.Windows.Media.Imaging.TiffCompressOption) As IO.MemoryStream

        Dim outMS As New IO.MemoryStream
        Dim tiffEnc As New System.Windows.Media.Imaging.TiffBitmapEncoder

        tiffEnc.Compression = tifCompression

        tiffEnc.Frames.Add(System.Windows.Media.Imaging.BitmapFrame.Create(bitmapImage))
        tiffEnc.Save(outMS)

        Return outMS

    End Function

    ''' <summary>
    ''' Page 0, i.e. the first image.
    ''' </summary>
    Public Function BitmapImage_FromFile(inpFN As String, useColorProfile As Boolean) As System.Windows.Media.Imaging.BitmapImage
        Return BitmapImage_FromFile(inpFN, 0, useColorProfile)
    End Function

    ''' <summary>
    ''' Reads the whole file into memory and decodes it with BitmapImage_FromBytes; a page index of
    ''' 1 or more treats the file as TIFF and picks that zero-based frame.
    ''' </summary>
    Public Function BitmapImage_FromFile(inpFN As String, pgIdx As Integer, useColorProfile As Boolean) As System.Windows.Media.Imaging.BitmapImage

        Dim inpBytes() As Byte = System.IO.File.ReadAllBytes(inpFN)
        Dim retBMi As System.Windows.Media.Imaging.BitmapImage = BitmapImage_FromBytes(inpBytes, pgIdx, useColorProfile)
        Return retBMi

    End Function

    ''' <summary>
    ''' Looks up the WPF family by the GDI+ font's name through FontFamilyConverter; style, size and
    ''' weight are not carried over.
    ''' </summary>
    Public Function MediaFontFamily_FromFont(inpFont As System.Drawing.Font) As System.Windows.Media.FontFamily

        Dim ffC As New System.Windows.Media.FontFamilyConverter
        Dim outFF As System.Windows.Media.FontFamily = CType(ffC.ConvertFromString(inpFont.Name), System.Windows.Media.FontFamily)
        Return outFF

    End Function

    ''' <summary>
    ''' Builds a Typeface from the font's name, mapping the Italic flag to FontStyles.Italic and the
    ''' Bold flag to FontWeights.Bold; other style flags and the stretch are not mapped.
    ''' </summary>
    Public Function MediaTypeFace_FromFont(inpFont As System.Drawing.Font) As System.Windows.Media.Typeface
        Dim mTF As System.Windows.Media.Typeface = Nothing

        Dim ff As New System.Windows.Media.FontFamily(inpFont.Name)

        If IsNothing(mTF) Then
            mTF = New System.Windows.Media.Typeface(ff, If(CBool(inpFont.Style And System.Drawing.FontStyle.Italic), System.Windows.FontStyles.Italic, System.Windows.FontStyles.Normal), If(CBool(inpFont.Style And System.Drawing.FontStyle.Bold), System.Windows.FontWeights.Bold, System.Windows.FontWeights.Normal), System.Windows.FontStretches.Normal)
        End If
        If IsNothing(mTF) Then
            mTF = New System.Windows.Media.Typeface(New System.Windows.Media.FontFamily("Arial"), System.Windows.FontStyles.Italic, System.Windows.FontWeights.Normal, System.Windows.FontStretches.Normal)
        End If

        Return mTF

    End Function

    ''' <summary>
    ''' Walks the family's typefaces and returns the first whose weight is Bold when the font is
    ''' bold or Regular when it is not, and whose style is Italic or Oblique while the font has its
    ''' Italic flag. Nothing is returned when no face passes these tests.
    ''' </summary>
    Public Function MediaFamilyTypeFace_FromFont(inpFont As System.Drawing.Font) As System.Windows.Media.FamilyTypeface
        Dim ff As System.Windows.Media.FontFamily = MediaFontFamily_FromFont(inpFont)
        Dim faceIdx As Integer

        For faceIdx = 0 To ff.FamilyTypefaces.Count - 1
            Dim s As System.Windows.FontStyle = ff.FamilyTypefaces(faceIdx).Style
            Dim w As System.Windows.FontWeight = ff.FamilyTypefaces(faceIdx).Weight
            If ff.FamilyTypefaces(faceIdx).Stretch <> System.Windows.FontStretches.Normal Then
            End If
            If w = System.Windows.FontWeights.Bold AndAlso CBool(inpFont.Style And System.Drawing.FontStyle.Bold) Then
                If s = System.Windows.FontStyles.Italic AndAlso CBool(inpFont.Style And System.Drawing.FontStyle.Italic) Then

                    Return ff.FamilyTypefaces(faceIdx)
                ElseIf s = System.Windows.FontStyles.Oblique AndAlso CBool(inpFont.Style And System.Drawing.FontStyle.Italic) Then

                    Return ff.FamilyTypefaces(faceIdx)
                End If
            ElseIf w = System.Windows.FontWeights.Regular AndAlso Not CBool(inpFont.Style And System.Drawing.FontStyle.Bold) Then
                If s = System.Windows.FontStyles.Italic AndAlso CBool(inpFont.Style And System.Drawing.FontStyle.Italic) Then

                    Return ff.FamilyTypefaces(faceIdx)
                ElseIf s = System.Windows.FontStyles.Oblique AndAlso CBool(inpFont.Style And System.Drawing.FontStyle.Italic) Then

                    Return ff.FamilyTypefaces(faceIdx)
                End If
            End If
        Next


        Return Nothing

    End Function

    ''' <summary>
    ''' Looks for a fuller WPF face name for a GDI+ font. It takes the last localized family name;
    ''' if that equals the GDI+ family name it is returned. Otherwise the text past that name's
    ''' length is a modifier, and candidates "family + adjusted face name" are narrowed by the
    ''' modifier, then by "bold" and "italic" when the font has them and the family name lacks them.
    ''' A single survivor is returned, else the GDI+ name. Example: faces Bold and Bold Italic for a
    ''' bold italic font leave only "Sample Bold Italic".
    ''' </summary>
    Private Function getFontName(ByVal font As System.Drawing.Font) As String
        Dim ff As New System.Windows.Media.FontFamily(font.FontFamily.Name)
        Dim lastName As String = ""
        Dim lastFaceName As String = ""
        ' After the loop lastName holds the final value; with no names it stays empty and the
        ' whole GDI+ name becomes the modifier.
        For Each lastFaceName In ff.FamilyNames.Values
            lastName = lastFaceName
            'Note that this code will return the last font name which might not may be the English name.
        Next
        If lastName = font.FontFamily.Name Then Return font.FontFamily.Name

        ' Substring needs lastName to be no longer than the GDI+ name; a longer one throws
        ' ArgumentOutOfRangeException.
        Dim modifierName As String = font.FontFamily.Name.Substring(lastName.Length).Trim()
        Dim fontList As List(Of String) = New List(Of String)()
        For Each ftypeFace As System.Windows.Media.FamilyTypeface In ff.FamilyTypefaces
            For Each keyValue As KeyValuePair(Of System.Windows.Markup.XmlLanguage, String) In ftypeFace.AdjustedFaceNames
                Dim adjustedFaceName As String = keyValue.Value
                Dim newFontName As String = lastName & " " & adjustedFaceName
                fontList.Add(newFontName)
            Next
        Next
        'limit to those with modifier name
        fontList = limitFontList(fontList, modifierName)

        'limit to those with bold if font is bold
        If Not lastName.ToLower().Contains("bold") AndAlso font.Bold Then fontList = limitFontList(fontList, "bold")
        If Not lastName.ToLower().Contains("italic") AndAlso font.Italic Then fontList = limitFontList(fontList, "italic")

        If fontList.Count = 1 Then Return fontList(0)

        Return font.FontFamily.Name
    End Function

    ''' <summary>
    ''' Keeps names containing the word, ignoring case. If none match, the input list comes back
    ''' unchanged, so a filter never empties the candidates: filtering {"A Bold", "A Italic"} by
    ''' "bold" gives {"A Bold"}, by "narrow" gives both.
    ''' </summary>
    Private Function limitFontList(ByVal fontList As List(Of String), ByVal word As String) As List(Of String)
        Dim newList As List(Of String) = New List(Of String)()
        Dim currentFontName As String = ""

        For Each currentFontName In fontList
            If currentFontName.ToLower().Contains(word.ToLower()) Then newList.Add(currentFontName)
        Next

        Return If(newList.Count > 0, newList, fontList)
    End Function

    ''' <summary>
    ''' Expands one-byte indexes into direct-color pixels. For each input byte, clrTblPxStep bytes
    ''' are copied from clrTblBytes starting at the offset equal to that byte's value, and the
    ''' expanded buffer is written into a WriteableBitmap of the table's format. Example: with a
    ''' Bgr24 table, an index byte of 5 copies table bytes 5, 6 and 7. The output buffer holds
    ''' stride × height bytes, so inpBytes must not hold more than width × height indexes.
    ''' </summary>
    Public Function BitmapImage_FromPixelBytesAndColorTable(ByRef inpBytes() As Byte, imgWidth As Integer, imgHeight As Integer, clrTblPxFormat As System.Windows.Media.PixelFormat, ByRef clrTblBytes() As Byte, dpiX As Integer, dpiY As Integer, Optional preservePixelFormat As Boolean = False) As System.Windows.Media.Imaging.BitmapImage

        Dim bytesPxStride As Integer = 0

        bytesPxStride = imgWidth * (clrTblPxFormat.BitsPerPixel \ 8)
        Select Case clrTblPxFormat
            Case System.Windows.Media.PixelFormats.Gray8
                bytesPxStride = imgWidth * 1
            Case System.Windows.Media.PixelFormats.Bgr24
                bytesPxStride = imgWidth * 3
            Case System.Windows.Media.PixelFormats.Rgb24
                bytesPxStride = imgWidth * 3
            Case System.Windows.Media.PixelFormats.Bgra32
                bytesPxStride = imgWidth * 4
            Case System.Windows.Media.PixelFormats.Cmyk32
                bytesPxStride = imgWidth * 4
            Case Else
        End Select

        ' Bytes per output pixel and per table copy: 1 for Gray8, 3 for Bgr24 or Rgb24, 4 for
        ' Bgra32 or Cmyk32.
        Dim clrTblPxStep As Integer = clrTblPxFormat.BitsPerPixel \ 8

        Dim newBytes((bytesPxStride * imgHeight) - 1) As Byte
        Dim newIdx As Integer = 0
        Dim oldIdx As Integer
        Dim oldVal As Integer

        For oldIdx = 0 To inpBytes.Length - 1
            oldVal = inpBytes(oldIdx)
            Array.Copy(clrTblBytes, oldVal, newBytes, newIdx, clrTblPxStep)
            newIdx += clrTblPxStep
        Next

        Dim outWrBMI As New System.Windows.Media.Imaging.WriteableBitmap(imgWidth, imgHeight, dpiX, dpiY, clrTblPxFormat, Nothing)
        outWrBMI.WritePixels(New System.Windows.Int32Rect(0, 0, imgWidth, imgHeight), newBytes, bytesPxStride, 0)
        ' preservePixelFormat defaults to False here, unlike BitmapImage_FromPixelBytes, so the
        ' decoder may return a pixel format other than clrTblPxFormat.
        Dim outBMI As System.Windows.Media.Imaging.BitmapImage = BitmapImage_FromWriteableBitmap(outWrBMI, preservePixelFormat)
        Return outBMI
    End Function

    ''' <summary>
    ''' Turns a WriteableBitmap into a BitmapImage by encoding it as a single-frame TIFF in memory
    ''' and decoding that with OnLoad caching. The stream is then detached and closed and the image
    ''' frozen, so the result depends on neither the WriteableBitmap nor the stream. Without
    ''' preservePixelFormat the decoder may convert to another format.
    ''' </summary>
    Public Function BitmapImage_FromWriteableBitmap(wbm As System.Windows.Media.Imaging.WriteableBitmap, Optional preservePixelFormat As Boolean = True) As System.Windows.Media.Imaging.BitmapImage
        Dim outBMI As New System.Windows.Media.Imaging.BitmapImage

        Dim ms As New IO.MemoryStream
        Dim tBE As New System.Windows.Media.Imaging.TiffBitmapEncoder
        tBE.Frames.Add(System.Windows.Media.Imaging.BitmapFrame.Create(wbm))

        tBE.Save(ms)
        ms.Position = 0
        outBMI.BeginInit()
        If preservePixelFormat Then outBMI.CreateOptions = System.Windows.Media.Imaging.BitmapCreateOptions.PreservePixelFormat
        outBMI.CacheOption = System.Windows.Media.Imaging.BitmapCacheOption.OnLoad
        outBMI.StreamSource = ms
        outBMI.EndInit()
        ' Cleared before Freeze, because a frozen image cannot be changed.
        outBMI.StreamSource = Nothing
        ms.Close()
        ms.Dispose()
        outBMI.Freeze()
        Return outBMI
    End Function

    ''' <summary>
    ''' Releases a BitmapImage's source stream and forces a garbage collection. Only when
    ''' StreamSource is set does it detach it (unless frozen), close and dispose the stream, freeze
    ''' the image and set the caller's variable to Nothing; each step has its own Try so one failure
    ''' does not stop the rest. Images produced by this module already have StreamSource cleared, so
    ''' for them only the collection runs and the variable is left as is.
    ''' </summary>
    Public Sub BitmapImage_Dispose(ByRef bmpI As System.Windows.Media.Imaging.BitmapImage)
        If IsNothing(bmpI) Then Return
        If Not IsNothing(bmpI.StreamSource) Then
            Dim myStream As IO.Stream = bmpI.StreamSource
            Try
                ' A frozen image cannot have StreamSource changed, so only unfrozen images are
                ' detached.
                If bmpI.IsFrozen = True Then
                Else
                    bmpI.StreamSource = Nothing
                End If
            Catch ex As Exception
            End Try
            Try
                myStream.Close()
            Catch ex As Exception
            End Try
            Try
                myStream.Dispose()
            Catch ex As Exception
            End Try
            Try
                If bmpI.IsFrozen = False Then bmpI.Freeze()
            Catch ex As Exception
            End Try
            Try
                ' bmpI is ByRef, so this clears the caller's reference.
                bmpI = Nothing
            Catch ex As Exception
            End Try
            myStream = Nothing
        End If
        ' Runs pending finalizers first, then collects, so objects released above can be reclaimed
        ' now.
        GC.WaitForPendingFinalizers()
        GC.Collect()
    End Sub

    ''' <summary>
    ''' Inverts chosen byte positions within each pixel as 255 − value, e.g. 200 becomes 55. Channel
    ''' 1 is byte 0 of each pixel, channel 2 byte 1, and so on, stepping by bytes per pixel; which
    ''' color that is depends on the format, e.g. blue for channel 1 in Bgra32. The bytes are
    ''' rebuilt in the source format with DPI rounded to whole numbers; Nothing comes back if the
    ''' byte count check fails.
    ''' </summary>
    Public Function BitmapImage_InvertColorChannels(bitmapImage As System.Windows.Media.Imaging.BitmapSource, Optional invChannel1 As Boolean = False, Optional invChannel2 As Boolean = False, Optional invChannel3 As Boolean = False, Optional invChannel4 As Boolean = False) As System.Windows.Media.Imaging.BitmapSource
        Dim outBytes(0) As Byte
        Dim outStride As Integer = 0
        BitmapImage2PixelBytes(bitmapImage, outBytes, outStride)

        Dim clrStep As Integer = bitmapImage.Format.BitsPerPixel \ 8
        Dim clrIdx As Integer

        If invChannel1 Then
            clrIdx = 0
            For idx As Integer = 0 To outBytes.Length - 1 Step clrStep
                outBytes(idx) = CByte(255 - outBytes(idx))
            Next
        End If
        If invChannel2 Then
            clrIdx = 1
            For idx As Integer = clrIdx To outBytes.Length - 1 Step clrStep
                outBytes(idx) = CByte(255 - outBytes(idx))
            Next
        End If
        If invChannel3 Then
            clrIdx = 2
            For idx As Integer = clrIdx To outBytes.Length - 1 Step clrStep
                outBytes(idx) = CByte(255 - outBytes(idx))
            Next
        End If
        If invChannel4 Then
            clrIdx = 3
            For idx As Integer = clrIdx To outBytes.Length - 1 Step clrStep
                outBytes(idx) = CByte(255 - outBytes(idx))
            Next
        End If

        ' CInt rounds to even at .5, so 72.5 DPI becomes 72 and 96.0 stays 96.
        Dim outBM As System.Windows.Media.Imaging.BitmapSource = BitmapImage_FromPixelBytes(outBytes, bitmapImage.PixelWidth, bitmapImage.PixelHeight, bitmapImage.Format, CInt(bitmapImage.DpiX), CInt(bitmapImage.DpiY))

        Return outBM
    End Function

    ''' <summary>
    ''' Single JPEG encode at a fixed quality with no size limit; the stream is left at its end.
    ''' </summary>
    Public Function BitmapImage2JPEGbytesGS(bitmapImage As System.Windows.Media.Imaging.BitmapSource, outQualityPct As Integer) As IO.MemoryStream

        Dim outMS As New IO.MemoryStream

        Dim jpegBitmapEncoder As New System.Windows.Media.Imaging.JpegBitmapEncoder

        jpegBitmapEncoder.QualityLevel = outQualityPct

        jpegBitmapEncoder.Frames.Add(System.Windows.Media.Imaging.BitmapFrame.Create(bitmapImage))

        jpegBitmapEncoder.Save(outMS)

        Return outMS
    End Function

    ''' <summary>
    ''' Splits pixels into one array per channel by format. All eight outputs start as empty arrays,
    ''' so channels the format lacks come back empty, not Nothing. Listed formats map byte positions
    ''' to channels, and for Bgr32 the fourth byte is not extracted. Any other 40-bit format is read
    ''' as five channels, the fifth going to the alpha output; every remaining format leaves all
    ''' outputs empty.
    ''' </summary>
    Public Sub BitmapImage_SeparateChannels(inpBMPI As System.Windows.Media.Imaging.BitmapSource, ByRef retRedBytes8bit() As Byte, ByRef retGreenBytes8bit() As Byte, ByRef retBlueBytes8bit() As Byte, ByRef retAlphaBytes8bit() As Byte, ByRef retCyanBytes8bit() As Byte, ByRef retMagentaBytes8bit() As Byte, ByRef retYellowBytes8bit() As Byte, ByRef retBlackBytes8bit() As Byte)
        retRedBytes8bit = {}
        retGreenBytes8bit = {}
        retBlueBytes8bit = {}
        retAlphaBytes8bit = {}
        retCyanBytes8bit = {}
        retMagentaBytes8bit = {}
        retYellowBytes8bit = {}
        retBlackBytes8bit = {}

        Dim bytes8bit(0) As Byte
        Dim bytesStride As Integer
        BitmapImage2PixelBytes(inpBMPI, bytes8bit, bytesStride)
        Dim bytesStride2 As Integer = Math.Abs(bytesStride)

        Dim outBytes1(0) As Byte
        Dim outBytes2(0) As Byte
        Dim outBytes3(0) As Byte
        Dim outBytes4(0) As Byte
        Dim outBytes5(0) As Byte
        Dim outBytes6(0) As Byte
        Dim outBytes7(0) As Byte
        Dim outBytes8(0) As Byte
        Select Case inpBMPI.Format
            Case System.Windows.Media.PixelFormats.Bgr24
                ' The arguments are the byte offset within each pixel and the pixel size in bytes,
                ' matching the format's layout: Bgr24 keeps blue at offset 0 and red at offset 2.
                ArrayB_GetColorComponent(bytes8bit, 0, 3, retBlueBytes8bit)
                ArrayB_GetColorComponent(bytes8bit, 1, 3, retGreenBytes8bit)
                ArrayB_GetColorComponent(bytes8bit, 2, 3, retRedBytes8bit)
            Case System.Windows.Media.PixelFormats.Rgb24
                ArrayB_GetColorComponent(bytes8bit, 0, 3, retRedBytes8bit)
                ArrayB_GetColorComponent(bytes8bit, 1, 3, retGreenBytes8bit)
                ArrayB_GetColorComponent(bytes8bit, 2, 3, retBlueBytes8bit)
            Case System.Windows.Media.PixelFormats.Bgra32
                ArrayB_GetColorComponent(bytes8bit, 0, 4, retBlueBytes8bit)
                ArrayB_GetColorComponent(bytes8bit, 1, 4, retGreenBytes8bit)
                ArrayB_GetColorComponent(bytes8bit, 2, 4, retRedBytes8bit)
                ArrayB_GetColorComponent(bytes8bit, 3, 4, retAlphaBytes8bit)
            Case System.Windows.Media.PixelFormats.Bgr32
                ArrayB_GetColorComponent(bytes8bit, 0, 4, retBlueBytes8bit)
                ArrayB_GetColorComponent(bytes8bit, 1, 4, retGreenBytes8bit)
                ArrayB_GetColorComponent(bytes8bit, 2, 4, retRedBytes8bit)
            Case System.Windows.Media.PixelFormats.Cmyk32
                ArrayB_GetColorComponent(bytes8bit, 0, 4, retCyanBytes8bit)
                ArrayB_GetColorComponent(bytes8bit, 1, 4, retMagentaBytes8bit)
                ArrayB_GetColorComponent(bytes8bit, 2, 4, retYellowBytes8bit)
                ArrayB_GetColorComponent(bytes8bit, 3, 4, retBlackBytes8bit)
            Case Else
                If inpBMPI.Format.BitsPerPixel = 40 Then
                    ArrayB_GetColorComponent(bytes8bit, 0, 5, retCyanBytes8bit)
                    ArrayB_GetColorComponent(bytes8bit, 1, 5, retMagentaBytes8bit)
                    ArrayB_GetColorComponent(bytes8bit, 2, 5, retYellowBytes8bit)
                    ArrayB_GetColorComponent(bytes8bit, 3, 5, retBlackBytes8bit)
                    ArrayB_GetColorComponent(bytes8bit, 4, 5, retAlphaBytes8bit)
                End If
        End Select

    End Sub


    ''' <summary>
    ''' Rebuilds a CMYK JPEG from four single-band JPEGs. Each band is decoded and read as packed
    ''' bytes, the four arrays are combined by ArrayB_CMYK_Build into Cmyk32 bytes, and the image is
    ''' built at the C band's size with the given DPI. It is resampled only if the requested size
    ''' differs, then encoded with the quality and size limit rules of BitmapImage2JPEGbytes, and
    ''' the decoded bands are released.
    ''' </summary>
    Public Function BitmapImage_CMYKJPEG_CombineBands(ByRef inpJPGbytes8bitC() As Byte, ByRef inpJPGbytes8bitM() As Byte, ByRef inpJPGbytes8bitY() As Byte, ByRef inpJPGbytes8bitK() As Byte, outWidth As Integer, outHeight As Integer, outDPIx As Integer, outDPIy As Integer, outQualityPct As Integer, targetMaxOutputSize As Integer) As Byte()

        Dim bytes8bitC As System.Windows.Media.Imaging.BitmapImage = BitmapImage_FromBytes(inpJPGbytes8bitC, 0)
        Dim bytes8bitM As System.Windows.Media.Imaging.BitmapImage = BitmapImage_FromBytes(inpJPGbytes8bitM, 0)
        Dim bytes8bitY As System.Windows.Media.Imaging.BitmapImage = BitmapImage_FromBytes(inpJPGbytes8bitY, 0)
        Dim bytes8bitK As System.Windows.Media.Imaging.BitmapImage = BitmapImage_FromBytes(inpJPGbytes8bitK, 0)

        Dim imgWidth As Integer = bytes8bitC.PixelWidth
        Dim imgHeight As Integer = bytes8bitC.PixelHeight
        Dim oldStride As Integer

        Dim Cbytes() As Byte = {}
        Dim Mbytes() As Byte = {}
        Dim Ybytes() As Byte = {}
        Dim Kbytes() As Byte = {}

        ' oldStride is overwritten by each call.
        BitmapImage2PixelBytes(bytes8bitC, Cbytes, oldStride)
        BitmapImage2PixelBytes(bytes8bitM, Mbytes, oldStride)
        BitmapImage2PixelBytes(bytes8bitY, Ybytes, oldStride)
        BitmapImage2PixelBytes(bytes8bitK, Kbytes, oldStride)

        Dim CMYKbytes() As Byte = {}
        ArrayB_CMYK_Build(CMYKbytes, Cbytes, Mbytes, Ybytes, Kbytes)

        ' Built at the C band's size, so the combined array must hold exactly width × height × 4
        ' bytes or this returns Nothing.
        Dim outCMYKbmi As System.Windows.Media.Imaging.BitmapSource = BitmapImage_FromPixelBytes(CMYKbytes, imgWidth, imgHeight, System.Windows.Media.PixelFormats.Cmyk32, outDPIx, outDPIy)
        Dim memStr As IO.MemoryStream = Nothing

        ' Example: bands of 1000 × 800 requested at 500 × 400 are scaled by 0.5 in both directions
        ' before encoding.
        If outWidth <> imgWidth OrElse outHeight <> imgHeight Then
            Dim outReSample As System.Windows.Media.Imaging.BitmapSource = BitmapImage2BitmapImage_ReSample(outCMYKbmi, outWidth, outHeight)
            memStr = BitmapImage2JPEGbytes(outReSample, outQualityPct, targetMaxOutputSize)
        Else
            memStr = BitmapImage2JPEGbytes(outCMYKbmi, outQualityPct, targetMaxOutputSize)
        End If
        Dim retBytes() As Byte = {}
        retBytes = memStr.ToArray
        memStr.Close()
        memStr.Dispose()

        ' These images came from BitmapImage_FromBytes with StreamSource already cleared, so
        ' BitmapImage_DisposeMany mainly triggers one collection here.
        Dim lstBMPs As New List(Of System.Windows.Media.Imaging.BitmapImage)
        lstBMPs.Add(bytes8bitC)
        lstBMPs.Add(bytes8bitM)
        lstBMPs.Add(bytes8bitY)
        lstBMPs.Add(bytes8bitK)
        BitmapImage_DisposeMany(lstBMPs)

        Return retBytes

    End Function

    ''' <summary>
    ''' Applies the release steps of BitmapImage_Dispose to each list entry, with one forced
    ''' collection after the loop. Setting cBMP to Nothing clears only the loop variable; the list
    ''' keeps its references.
    ''' </summary>
    Public Sub BitmapImage_DisposeMany(lstBMPs As List(Of System.Windows.Media.Imaging.BitmapImage))
        For Each cBMP As System.Windows.Media.Imaging.BitmapImage In lstBMPs
            If IsNothing(cBMP) Then Continue For
            If Not IsNothing(cBMP.StreamSource) Then
                Dim myStream As IO.Stream = cBMP.StreamSource
                Try
                    If cBMP.IsFrozen = True Then
                    Else
                        cBMP.StreamSource = Nothing
                    End If
                Catch ex As Exception
                End Try
                Try
                    myStream.Close()
                Catch ex As Exception
                End Try
                Try
                    myStream.Dispose()
                Catch ex As Exception
                End Try
                Try
                    If cBMP.IsFrozen = False Then cBMP.Freeze()
                Catch ex As Exception
                End Try
                Try
                    cBMP = Nothing
                Catch ex As Exception
                End Try
                myStream = Nothing
            End If
        Next
        GC.WaitForPendingFinalizers()
        GC.Collect()
    End Sub

    ''' <summary>
    ''' Reads a Cmyk32 source into packed bytes, then for C, M, Y and K (components 0 to 3) extracts
    ''' one byte per pixel with ArrayB_CMYK_GetComponent and LZW-compresses that plane into the
    ''' matching output with the fixed arguments shown. Each output is reset to an empty array
    ''' before compression writes into it.
    ''' </summary>
    Public Sub BitmapImage_CMYKLZW_SeparateBands(inpBMPI As System.Windows.Media.Imaging.BitmapSource, ByRef retLZWbytes8bitC() As Byte, ByRef retLZWbytes8bitM() As Byte, ByRef retLZWbytes8bitY() As Byte, ByRef retLZWbytes8bitK() As Byte, Optional outQualityPct As Integer = 100)

        Dim bytes8bit(0) As Byte
        Dim bytesStride As Integer
        BitmapImage2PixelBytes(inpBMPI, bytes8bit, bytesStride)
        Dim bytesStride2 As Integer = Math.Abs(bytesStride)
        ' 32 bits per pixel is passed whatever the source format, so the input is expected to be
        ' Cmyk32.
        ArrayB_RemoveImageRowPadding(bytes8bit, 32, inpBMPI.PixelWidth, bytesStride2)

        Dim padStride As Integer = inpBMPI.PixelWidth * 3
        If padStride Mod 4 <> 0 Then padStride += 4 - padStride Mod 4
        Dim outBytesC(0) As Byte
        ArrayB_CMYK_GetComponent(bytes8bit, 0, outBytesC)
        retLZWbytes8bitC = {}
        StreamFilter_LZW_CompressBytes(outBytesC, outBytesC.Length, retLZWbytes8bitC, 0, 12, True)
        Dim outBytesM(0) As Byte
        ArrayB_CMYK_GetComponent(bytes8bit, 1, outBytesM)
        retLZWbytes8bitM = {}
        StreamFilter_LZW_CompressBytes(outBytesM, outBytesM.Length, retLZWbytes8bitM, 0, 12, True)
        Dim outBytesY(0) As Byte
        ArrayB_CMYK_GetComponent(bytes8bit, 2, outBytesY)
        retLZWbytes8bitY = {}
        StreamFilter_LZW_CompressBytes(outBytesY, outBytesY.Length, retLZWbytes8bitY, 0, 12, True)
        Dim outBytesK(0) As Byte
        ArrayB_CMYK_GetComponent(bytes8bit, 3, outBytesK)
        retLZWbytes8bitK = {}
        StreamFilter_LZW_CompressBytes(outBytesK, outBytesK.Length, retLZWbytes8bitK, 0, 12, True)
    End Sub

    ''' <summary>
    ''' Same plane extraction as the LZW variant, but each plane becomes a Gray8 image at the
    ''' source's size and DPI and is encoded as JPEG at outQualityPct with no size limit. Each
    ''' output array is sized to the encoded length and filled from the rewound stream. A plane
    ''' whose length is not width × height makes BitmapImage_FromPixelBytes return Nothing.
    ''' </summary>
    Public Sub BitmapImage_CMYKJPEG_SeparateBands(inpBMPI As System.Windows.Media.Imaging.BitmapSource, ByRef retJPGbytes8bitC() As Byte, ByRef retJPGbytes8bitM() As Byte, ByRef retJPGbytes8bitY() As Byte, ByRef retJPGbytes8bitK() As Byte, Optional outQualityPct As Integer = 100)

        Dim bytes8bit(0) As Byte
        Dim bytesStride As Integer
        BitmapImage2PixelBytes(inpBMPI, bytes8bit, bytesStride)
        Dim bytesStride2 As Integer = Math.Abs(bytesStride)
        ArrayB_RemoveImageRowPadding(bytes8bit, 32, inpBMPI.PixelWidth, bytesStride2)

        Dim padStride As Integer = inpBMPI.PixelWidth * 3
        If padStride Mod 4 <> 0 Then padStride += 4 - padStride Mod 4
        Dim outBytesC(0) As Byte
        ArrayB_CMYK_GetComponent(bytes8bit, 0, outBytesC)
        Dim srcC8bitBMI As System.Windows.Media.Imaging.BitmapImage = BitmapImage_FromPixelBytes(outBytesC, inpBMPI.PixelWidth, inpBMPI.PixelHeight, System.Windows.Media.PixelFormats.Gray8, inpBMPI.DpiX, inpBMPI.DpiY)
        Dim retCMemStr As IO.MemoryStream = BitmapImage2JPEGbytes(srcC8bitBMI, outQualityPct)
        ' ReDim to Length − 1 gives exactly Length bytes; the rewind is needed because the encoder
        ' leaves the stream at its end, and a MemoryStream Read returns all requested bytes when
        ' they are present.
        ReDim retJPGbytes8bitC(CInt(retCMemStr.Length - 1))
        retCMemStr.Position = 0
        retCMemStr.Read(retJPGbytes8bitC, 0, retJPGbytes8bitC.Length)
        retCMemStr.Dispose()
        Dim outBytesM(0) As Byte
        ArrayB_CMYK_GetComponent(bytes8bit, 1, outBytesM)
        Dim srcM8bitBMI As System.Windows.Media.Imaging.BitmapImage = BitmapImage_FromPixelBytes(outBytesM, inpBMPI.PixelWidth, inpBMPI.PixelHeight, System.Windows.Media.PixelFormats.Gray8, inpBMPI.DpiX, inpBMPI.DpiY)
        Dim retMMemStr As IO.MemoryStream = BitmapImage2JPEGbytes(srcM8bitBMI, outQualityPct)
        ReDim retJPGbytes8bitM(CInt(retMMemStr.Length - 1))
        retMMemStr.Position = 0
        retMMemStr.Read(retJPGbytes8bitM, 0, retJPGbytes8bitM.Length)
        retMMemStr.Dispose()
        Dim outBytesY(0) As Byte
        ArrayB_CMYK_GetComponent(bytes8bit, 2, outBytesY)
        Dim srcY8bitBMI As System.Windows.Media.Imaging.BitmapImage = BitmapImage_FromPixelBytes(outBytesY, inpBMPI.PixelWidth, inpBMPI.PixelHeight, System.Windows.Media.PixelFormats.Gray8, inpBMPI.DpiX, inpBMPI.DpiY)
        Dim retYMemStr As IO.MemoryStream = BitmapImage2JPEGbytes(srcY8bitBMI, outQualityPct)
        ReDim retJPGbytes8bitY(CInt(retYMemStr.Length - 1))
        retYMemStr.Position = 0
        retYMemStr.Read(retJPGbytes8bitY, 0, retJPGbytes8bitY.Length)
        retYMemStr.Dispose()
        Dim outBytesK(0) As Byte
        ArrayB_CMYK_GetComponent(bytes8bit, 3, outBytesK)
        Dim srcK8bitBMI As System.Windows.Media.Imaging.BitmapImage = BitmapImage_FromPixelBytes(outBytesK, inpBMPI.PixelWidth, inpBMPI.PixelHeight, System.Windows.Media.PixelFormats.Gray8, inpBMPI.DpiX, inpBMPI.DpiY)
        Dim retKMemStr As IO.MemoryStream = BitmapImage2JPEGbytes(srcK8bitBMI, outQualityPct)
        ReDim retJPGbytes8bitK(CInt(retKMemStr.Length - 1))
        retKMemStr.Position = 0
        retKMemStr.Read(retJPGbytes8bitK, 0, retJPGbytes8bitK.Length)
        retKMemStr.Dispose()
    End Sub


End Module
