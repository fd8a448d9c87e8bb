' Drives the Acrobat COM automation objects to read PDF page counts and page geometry and to
' render one page to a Bitmap. Each public entry point makes up to four attempts; every attempt
' creates a fresh AcroPDDoc by CLSID, opens the file, reads what it needs, then closes and fully
' releases the COM objects. An AcroApp is created, and later exited, only when no running process
' matched the name Acrobat.exe, so an instance already running is left alone. Rendering passes
' through the clipboard, whose previous contents are saved and restored, and byte-array input is
' first written to a temporary file.
Imports Microsoft.Win32
Imports System.Drawing.Imaging

Module modAcroPDF

    ''' <summary>
    ''' These Win32 calls are used only by AcroPDF_GetDisplayInfo to read screen metrics from the
    ''' desktop device context.
    ''' </summary>
    Private Declare Function GetDC Lib "user32" _
    Alias "GetDC" (ByVal hWnd As IntPtr) As IntPtr
    Private Declare Function ReleaseDC Lib "user32" _
    Alias "ReleaseDC" (ByVal hWnd As IntPtr, ByVal hdc As IntPtr) As Integer
    Private Declare Function GetDeviceCaps Lib "gdi32" _
    Alias "GetDeviceCaps" (ByVal hdc As IntPtr, ByVal nIndex As Integer) As Integer

    ''' <summary>
    ''' These are the GetDeviceCaps index values for logical DPI, screen size in pixels, bits per
    ''' pixel and color resolution, as defined for the Windows GDI.
    ''' </summary>
    Private Const LOGPIXELSX As Integer = 88
    Private Const LOGPIXELSY As Integer = 90
    Private Const HORZRES As Integer = 8
    Private Const VERTRES As Integer = 10
    Private Const BITSPIXEL As Integer = 12
    Private Const COLORRES As Integer = 108

    ''' <summary>
    ''' Returns True as soon as one of up to four attempts succeeds. On overall failure the ByRef
    ''' outputs hold zeros, or whatever the last attempt assigned before its failing step. The page
    ''' index is zero-based.
    ''' </summary>
    Public Function AcroPDF_GetPageInfo( _
                                        ByVal pdfFileName As String, _
                                        ByVal pdfPageIdx As Integer, _
                                        ByRef pdfPageW As Integer, _
                                        ByRef pdfPageH As Integer, _
                                        ByRef pdfPageDPIx As Integer, _
                                        ByRef pdfPageDPIy As Integer, _
                                        ByRef pdfPageRotation As Integer _
                                        ) As Boolean

        Dim retVal As Boolean = False

        For i As Integer = 0 To 3
            retVal = AcroPDF_GetPageInfo_PRV(pdfFileName, pdfPageIdx, pdfPageW, pdfPageH, pdfPageDPIx, pdfPageDPIy, pdfPageRotation)
            If retVal Then
                Exit For
            End If
        Next
        Return retVal

    End Function

    Private Function AcroPDF_GetPageInfo_PRV( _
                                ByVal pdfFileName As String, _
                                ByVal pdfPageIdx As Integer, _
                                ByRef pdfPageW As Integer, _
                                ByRef pdfPageH As Integer, _
                                ByRef pdfPageDPIx As Integer, _
                                ByRef pdfPageDPIy As Integer, _
                                ByRef pdfPageRotation As Integer _
                                ) As Boolean


        Dim retVal As Boolean

        ' The outputs are cleared first so a failed attempt never leaves values from an earlier
        ' call.
        pdfPageW = 0
        pdfPageH = 0
        pdfPageDPIx = 0
        pdfPageDPIy = 0
        pdfPageRotation = 0

        Dim AcroApp As Acrobat.AcroApp
        Dim AcroPdDoc As Acrobat.AcroPDDoc = Nothing
        Dim AcrobatPr() As System.Diagnostics.Process = New System.Diagnostics.Process(0) {}
        ' The one-element array is replaced by the lookup result, and its Length decides whether
        ' this attempt owns an AcroApp.
        AcrobatPr = System.Diagnostics.Process.GetProcessesByName("Acrobat.exe")
        Dim nAcrobatInstances As Integer = AcrobatPr.Length

        Try

            AcroApp = Nothing

            ' An AcroApp is created only when no matching process was found. The same
            ' nAcrobatInstances = 0 test later decides whether to exit and release it, so the two
            ' tests must stay in step.
            If nAcrobatInstances = 0 Then
                AcroApp = CType( _
                        System.Activator.CreateInstance(System.Runtime.InteropServices.Marshal.GetTypeFromCLSID( _
                        New System.Guid("85DE1C45-2C66-101B-B02E-04021C009402"))), Acrobat.AcroApp)
            End If

            ' The AcroPDDoc is created through late-bound activation of its CLSID and cast to the
            ' interop type, giving each attempt its own instance.
            AcroPdDoc = CType(System.Activator.CreateInstance( _
                            System.Runtime.InteropServices.Marshal.GetTypeFromCLSID( _
                                    New System.Guid("FF76CB60-2E68-101B-B02E-04021C009402"))), Acrobat.AcroPDDoc)


            AcroPdDoc.Open(pdfFileName)

            Dim pdfPage As Acrobat.AcroPDPage
            Dim pdfPageSize As Acrobat.AcroPoint

            Dim numPagesInThisDoc As Integer
            numPagesInThisDoc = AcroPdDoc.GetNumPages()
            ' Page indexes are zero-based: a 3-page document accepts 0 to 2, and index 3 takes
            ' this branch, so it cleans up and fails the same way on every retry.
            If pdfPageIdx > numPagesInThisDoc - 1 Then
                AcroPDF_CloseAndExit(AcroPdDoc, AcroApp, nAcrobatInstances = 0)
                Return False
            End If
            pdfPage = CType(AcroPdDoc.AcquirePage(pdfPageIdx), Acrobat.AcroPDPage)
            pdfPageSize = CType(pdfPage.GetSize(), Acrobat.AcroPoint)
            pdfPageW = pdfPageSize.x
            pdfPageH = pdfPageSize.y
            ' GetSize reports the page in PDF points, 72 per inch, so both DPI outputs are fixed
            ' at 72 instead of being read from the file.
            pdfPageDPIx = 72
            pdfPageDPIy = 72
            pdfPageRotation = pdfPage.GetRotate()

            ' The document is closed before its wrappers are released. Release errors are
            ' swallowed so they cannot turn a read that already succeeded into a failure.
            AcroPdDoc.Close()
            Try
                System.Runtime.InteropServices.Marshal.FinalReleaseComObject(AcroPdDoc)
                System.Runtime.InteropServices.Marshal.FinalReleaseComObject(pdfPage)
                System.Runtime.InteropServices.Marshal.FinalReleaseComObject(pdfPageSize)
            Catch ex As Exception
                ex = Nothing
            End Try

            If nAcrobatInstances = 0 Then
                AcroApp.Exit()
                System.Runtime.InteropServices.Marshal.FinalReleaseComObject(AcroApp)
            End If
            ' Forces a collection so that COM wrappers not released explicitly can be finalized
            ' before the next attempt or call.
            System.GC.Collect()

        Catch ex As Exception
            ' Any COM error cleans up through AcroPDF_CloseAndExit with the same ownership test
            ' and reports False, so the public wrapper tries again.
            AcroPDF_CloseAndExit(AcroPdDoc, AcroApp, nAcrobatInstances = 0)
            retVal = False
            Return retVal
        End Try
        retVal = True


        Return retVal

    End Function

    ''' <summary>
    ''' This check, like the two after it, returns True unless declaring and clearing a local of the
    ''' named interop type throws.
    ''' </summary>
    Public Function AcroPDF_IsAppObjAvailable() As Boolean
        Dim retVal As Boolean
        Try
            Dim AcroApp As Acrobat.AcroApp
            AcroApp = Nothing
            retVal = True
        Catch ex As Exception
            retVal = False
        End Try
        Return retVal
    End Function

    Public Function AcroPDF_IsPDdocObjAvailable() As Boolean
        Dim retVal As Boolean
        Try
            Dim AcroPdDoc As Acrobat.AcroPDDoc
            AcroPdDoc = Nothing
            retVal = True
        Catch ex As Exception
            retVal = False
        End Try
        Return retVal
    End Function

    Public Function AcroPDF_IsAVdocObjAvailable() As Boolean
        Dim retVal As Boolean
        Try
            Dim AcroAvDoc As Acrobat.AcroAVDoc
            AcroAvDoc = Nothing
            retVal = True
        Catch ex As Exception
            retVal = False
        End Try
        Return retVal
    End Function

    ''' <summary>
    ''' Renders one zero-based page to a Bitmap at displayAtDPI, which is 150 unless given, and
    ''' stops at the first attempt that yields an image. Nothing comes back if all four attempts
    ''' fail.
    ''' </summary>
    Public Function AcroPDF_ConvertFileToImage( _
                                    ByVal pdfFileName As String, _
                                    ByVal pdfPageIdx As Integer, _
                                    Optional ByVal displayAtDPI As Integer = 150 _
                                    ) As System.Drawing.Bitmap

        Dim img As System.Drawing.Bitmap = Nothing

        'Try again if failure
        For idx As Integer = 0 To 3

            Dim processList() As System.Diagnostics.Process = New System.Diagnostics.Process(0) {}
            ' The process count is taken again on each attempt, so ownership of the AcroApp is
            ' decided afresh every time.
            processList = System.Diagnostics.Process.GetProcessesByName("Acrobat.exe")
            Dim nInstances As Integer = processList.Length

            Dim displayDPI As Integer = 96
            Dim dispW As Integer = 0
            Dim dispH As Integer = 0
            Dim dpiX As Integer = 0
            Dim dispBitDepth As Integer = 0

            AcroPDF_GetDisplayInfo(dispW, dispH, displayDPI, dpiX, dispBitDepth)
            displayDPI = displayAtDPI
            ' scale is a percentage of the page's 72-point size: at 150 DPI, 150 / 72 * 100 =
            ' 208.33 is stored as 208, so a 612-point-wide page gets a right edge near 1273
            ' pixels. From 23,593 DPI up the value no longer fits a Short, and the conversion
            ' throws outside the Try.
            Dim scale As Short = displayDPI / 72 * 100
            Dim AcroApp As Acrobat.AcroApp = Nothing
            Dim AcroPdDoc As Acrobat.AcroPDDoc = Nothing
            Try

                AcroApp = Nothing

                If nInstances = 0 Then
                    AcroApp = CType( _
                            System.Activator.CreateInstance(System.Runtime.InteropServices.Marshal.GetTypeFromCLSID( _
                            New System.Guid("85DE1C45-2C66-101B-B02E-04021C009402"))), Acrobat.AcroApp)
                End If

                AcroPdDoc = CType(System.Activator.CreateInstance( _
                                System.Runtime.InteropServices.Marshal.GetTypeFromCLSID( _
                                        New System.Guid("FF76CB60-2E68-101B-B02E-04021C009402"))), Acrobat.AcroPDDoc)

                AcroPdDoc.Open(pdfFileName)

                Dim numPagesInThisDoc As Integer
                numPagesInThisDoc = AcroPdDoc.GetNumPages()
                If pdfPageIdx < numPagesInThisDoc Then
                    'pdf page exists in file
                End If

                Dim AcroPdPage As Acrobat.AcroPDPage = Nothing
                AcroPdPage = CType(AcroPdDoc.AcquirePage(pdfPageIdx), Acrobat.AcroPDPage)

                Dim AcroPdPageSize As Acrobat.AcroPoint = CType(AcroPdPage.GetSize(), Acrobat.AcroPoint)

                ' The rectangle covers the whole page scaled to pixels, anchored at the top-left
                ' corner.
                Dim AcroRc As New Acrobat.AcroRect
                AcroRc.Left = 0
                AcroRc.Top = 0
                AcroRc.right = AcroPdPageSize.x * (scale / 100)
                AcroRc.bottom = AcroPdPageSize.y * (scale / 100)
                ' The clipboard's current contents are captured so they can be put back after the
                ' page image passes through it. If reading them fails, DataObject stays Nothing
                ' and nothing is restored. The Windows Forms Clipboard calls need an STA thread.
                Dim DataObject As System.Windows.Forms.IDataObject = Nothing
                Try
                    DataObject = System.Windows.Forms.Clipboard.GetDataObject()
                Catch ex As Exception

                End Try


                ' CopyToClipboard places the page, rendered at the given percentage, on the
                ' clipboard. The Bitmap is read back before the saved contents replace it, and a
                ' failed copy leaves img as Nothing so the loop retries.
                Dim copyOK As Boolean = AcroPdPage.CopyToClipboard(AcroRc, 0, 0, CType(scale, Short))
                If copyOK Then
                    img = CType(System.Windows.Forms.Clipboard.GetImage(), System.Drawing.Bitmap)
                    If Not IsNothing(DataObject) Then
                        Try
                            System.Windows.Forms.Clipboard.SetDataObject(DataObject)
                        Catch ex2 As Exception
                            ex2 = Nothing
                        End Try

                    End If
                End If

                ' Cleanup mirrors the page-info worker: close the document, release every wrapper
                ' while ignoring release errors, then exit the AcroApp only if this attempt
                ' created it.
                AcroPdDoc.Close()
                Try
                    System.Runtime.InteropServices.Marshal.FinalReleaseComObject(AcroPdDoc)
                    System.Runtime.InteropServices.Marshal.FinalReleaseComObject(AcroPdPage)
                    System.Runtime.InteropServices.Marshal.FinalReleaseComObject(AcroPdPageSize)
                    System.Runtime.InteropServices.Marshal.FinalReleaseComObject(AcroRc)
                Catch ex As Exception
                    ex = Nothing
                End Try

                If nInstances = 0 Then
                    AcroApp.Exit()
                    System.Runtime.InteropServices.Marshal.FinalReleaseComObject(AcroApp)
                End If
                System.GC.Collect()

            Catch ex As Exception
                ' If the error comes after the image was read, img is kept and the loop still
                ' stops.
                AcroPDF_CloseAndExit(AcroPdDoc, AcroApp, nInstances = 0)
            End Try

            If Not IsNothing(img) Then
                Exit For
            End If
        Next

        Return img

    End Function

    ''' <summary>
    ''' Writes the bytes to a new temporary file so the file-based renderer can open them, renders
    ''' the zero-based page at 150 DPI, then deletes the file and ignores a failed delete.
    ''' </summary>
    Public Function AcroPDF_ConvertBytesToImage_ByPageNum( _
                                ByRef pdfBytes() As Byte, _
                                ByVal pdfPageIdx As Integer _
                                ) As System.Drawing.Bitmap

        Dim filepath As String
        ' GetTempFileName creates an empty file, which WriteAllBytes then overwrites.
        filepath = System.IO.Path.GetTempFileName
        System.IO.File.WriteAllBytes(filepath, pdfBytes)
        Dim img As System.Drawing.Bitmap = AcroPDF_ConvertFileToImage(filepath, pdfPageIdx, 150)
        Try
            System.IO.File.Delete(filepath)
        Catch ex As Exception

        End Try
        Return img
    End Function

    ''' <summary>
    ''' Takes the same temporary-file path as the page-number variant but always renders page index
    ''' 0 at 150 DPI.
    ''' </summary>
    Public Function AcroPDF_ConvertBytesToImage_ByOffset( _
                                ByRef pdfBytes() As Byte, _
                                ByVal pdfPageOffset As Long _
                                ) As System.Drawing.Bitmap

        Dim filepath As String
        filepath = System.IO.Path.GetTempFileName
        System.IO.File.WriteAllBytes(filepath, pdfBytes)
        Dim pdfPageIdx As Integer = 0
        Dim img As System.Drawing.Bitmap = AcroPDF_ConvertFileToImage(filepath, pdfPageIdx, 150)
        Try
            System.IO.File.Delete(filepath)
        Catch ex As Exception

        End Try
        Return img
    End Function

    ''' <summary>
    ''' Retries until a count above zero is read, so a document that reports 0 pages, like four
    ''' failed attempts, ends with 0.
    ''' </summary>
    Public Function AcroPDF_GetNumPages(ByVal pdfFileName As String) As Integer
        Dim pageCount As Integer = 0
        For i As Integer = 0 To 3
            pageCount = AcroPDF_GetNumPages_PRV(pdfFileName)
            If pageCount > 0 Then
                Exit For
            End If
        Next
        Return pageCount
    End Function

    Private Function AcroPDF_GetNumPages_PRV(ByVal pdfFileName As String) As Integer

        Dim AcroApp As Acrobat.AcroApp = Nothing
        Dim AcroPdDoc As Acrobat.AcroPDDoc = Nothing
        Dim AcrobatPr() As System.Diagnostics.Process = New System.Diagnostics.Process(0) {}
        AcrobatPr = System.Diagnostics.Process.GetProcessesByName("Acrobat.exe")
        Dim nAcrobatInstances As Integer = AcrobatPr.Length

        Dim pdfThumb As System.Drawing.Image = Nothing
        Dim pageCount As Integer = 0

        Try

            AcroApp = Nothing

            If nAcrobatInstances = 0 Then
                AcroApp = CType( _
                        System.Activator.CreateInstance(System.Runtime.InteropServices.Marshal.GetTypeFromCLSID( _
                        New System.Guid("85DE1C45-2C66-101B-B02E-04021C009402"))), Acrobat.AcroApp)
            End If

            AcroPdDoc = CType(System.Activator.CreateInstance( _
                            System.Runtime.InteropServices.Marshal.GetTypeFromCLSID( _
                                    New System.Guid("FF76CB60-2E68-101B-B02E-04021C009402"))), Acrobat.AcroPDDoc)


            AcroPdDoc.Open(pdfFileName)

            ' The count is read straight after opening; no page is acquired, so only the document
            ' needs releasing.
            pageCount = AcroPdDoc.GetNumPages()

            AcroPdDoc.Close()
            Try
                System.Runtime.InteropServices.Marshal.FinalReleaseComObject(AcroPdDoc)
            Catch ex As Exception
                ex = Nothing
            End Try

            If nAcrobatInstances = 0 Then
                AcroApp.Exit()
                System.Runtime.InteropServices.Marshal.FinalReleaseComObject(AcroApp)
            End If
            System.GC.Collect()

        Catch ex As Exception
            ' On error pageCount keeps its value: 0 if the failure came before GetNumPages,
            ' otherwise the count already read.
            AcroPDF_CloseAndExit(AcroPdDoc, AcroApp, nAcrobatInstances = 0)
        End Try
        Return pageCount

    End Function

    ''' <summary>
    ''' Each cleanup step sits in its own Try so that one failing step does not skip the rest.
    ''' Nothing arguments are passed over, and the AcroApp is exited only when exitApp says the
    ''' caller created it.
    ''' </summary>
    Private Sub AcroPDF_CloseAndExit(ByVal AcroPdDoc As Acrobat.AcroPDDoc, ByVal AcroApp As Acrobat.AcroApp, ByVal exitApp As Boolean)
        Try
            If Not IsNothing(AcroPdDoc) Then AcroPdDoc.Close()
        Catch ex As Exception
            ex = Nothing
        End Try
        Try
            If Not IsNothing(AcroPdDoc) Then System.Runtime.InteropServices.Marshal.FinalReleaseComObject(AcroPdDoc)
        Catch ex As Exception
            ex = Nothing
        End Try
        Try
            If exitApp AndAlso Not IsNothing(AcroApp) Then
                AcroApp.Exit()
                System.Runtime.InteropServices.Marshal.FinalReleaseComObject(AcroApp)
            End If
        Catch ex As Exception
            ex = Nothing
        End Try
    End Sub

    ''' <summary>
    ''' Reads the desktop's logical DPI, size in pixels and bits per pixel from the screen device
    ''' context.
    ''' </summary>
    Private Sub AcroPDF_GetDisplayInfo( _
                                    ByRef dispW As Integer, _
                                    ByRef dispH As Integer, _
                                    ByRef dpiX As Integer, _
                                    ByRef dpiY As Integer, _
                                    ByRef dispBitDepth As Integer _
                                    )
        Dim pCon As IntPtr
        ' Passing IntPtr.Zero to GetDC returns the device context for the whole screen.
        Dim hdc As IntPtr = GetDC(System.IntPtr.Zero)

        'Get the screen's logical pixels per inch
        dpiY = GetDeviceCaps(hdc, LOGPIXELSY)
        dpiX = GetDeviceCaps(hdc, LOGPIXELSX)

        'Get the screen's resolution in pixels
        dispW = GetDeviceCaps(hdc, HORZRES)
        dispH = GetDeviceCaps(hdc, VERTRES)

        'Get the screen's bit depth in bits per pixel
        dispBitDepth = GetDeviceCaps(hdc, BITSPIXEL)

        Dim depth As Integer = GetDeviceCaps(hdc, COLORRES)

        ' pCon is never assigned, so it holds IntPtr.Zero, the same window handle that was passed
        ' to GetDC, and ReleaseDC needs the two to match.
        ReleaseDC(pCon, hdc)

    End Sub

End Module
