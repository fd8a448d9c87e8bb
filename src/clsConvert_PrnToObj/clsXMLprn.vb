Namespace clsConvert_PrnToObj
''' <summary>
''' Opens the print file once at construction and keeps per-page arrays indexed by 0-based page
''' index. Dispose or Close must be called to release the file handle.
''' </summary>
Friend Class clsXMLprn
    ' print file object.
    ' given a path to a printfile (AFP/PCL/etc..), will process the file and prepare it
    ' for the cls_XMLprn object. This class has a similar interface as clsAFP, and a completely
    ' different interface than clsAFP_toXML.
    ' Basically, we will be using AFPtoXML and PCLtoXML functions to translate files.

    Implements IDisposable

    Dim disposedValue As Boolean

    Dim objAFP As New clsAFP
    Dim objAFPtoXML As New clsConvert_AFP2XML
    Dim objPCLtoXML As New clsConvert_PCL2DC


    'file stuff
    Dim PRNobj_FileResArray(0 To 0) As String
    Dim PRNobj_FileResCount As Integer
    ''' <summary>
    ''' The (0 To 0) arrays are replaced through ByRef by the fill calls in the constructor. Loops
    ''' should be bounded by PRNobj_FilePageCount rather than by array length.
    ''' </summary>
    Protected Friend PRNobj_FilePageOffsets(0 To 0) As Long
    Protected Friend PRNobj_FilePageCount As Integer
    Dim PRNobj_FileBNGoffsets(0 To 0) As Long
    Dim PRNobj_FileBNGcount As Integer
    ''' <summary>
    ''' For PCL files the constructor does not fill MMapName, Jog or PRNobj_PageNames, so those stay
    ''' at a single element.
    ''' </summary>
    Protected Friend PRNobj_FilePageInfos_IsBack(0 To 0) As Boolean
    Protected Friend PRNobj_FilePageInfos_TrayNum(0 To 0) As Integer
    Protected Friend PRNobj_FilePageInfos_MMapName(0 To 0) As String
    Protected Friend PRNobj_FilePageInfos_DuplexType(0 To 0) As Integer
    Protected Friend PRNobj_FilePageInfos_Jog(0 To 0) As Boolean

    'page stuff
    Protected Friend PRNobj_PCL_PageWidthsInches(0 To 0) As Double
    Protected Friend PRNobj_PCL_PageHeightsInches(0 To 0) As Double
    Protected Friend PRNobj_PCL_PageDPIsX(0 To 0) As Integer
    Protected Friend PRNobj_PCL_PageDPIsY(0 To 0) As Integer

    Protected Friend PRNobj_PageNames(0 To 0) As String
    ''' <summary>
    ''' FileNum 0 and FileSize -1 mark a closed file, and both Close and Dispose reset to these
    ''' values.
    ''' </summary>
    Protected Friend PRNobj_FileNum As Long = 0
    Protected Friend PRNobj_FileSize As Long = -1
    Protected Friend PRNobj_FileName As String = ""   'this is the name of our file.
    ''' <summary>
    ''' Compared exactly against "AFP" and "PCL" elsewhere, so case matters.
    ''' </summary>
    Protected Friend PRNobj_FileType As String = ""   ' this could the string: "AFP" or "PCL" and is autodetected

    ''' <summary>
    ''' The file is closed whether or not disposing is True. The disposedValue guard makes repeated
    ''' calls do nothing.
    ''' </summary>
    Protected Overridable Sub Dispose(disposing As Boolean)
        If Not disposedValue Then
            If disposing Then
                ' dispose managed state (managed objects)
            End If

            ' free unmanaged resources (unmanaged objects)
            modFileAPI.FileNum_Close(PRNobj_FileNum)
            PRNobj_FileNum = 0
            PRNobj_FileSize = -1
        End If
        disposedValue = True
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Dispose(True)
    End Sub

    ''' <summary>
    ''' Returns False and leaves every ByRef output untouched when pgIdx is outside 0 to
    ''' PRNobj_FilePageCount - 1.
    ''' </summary>
    Public Function GetPageInfo(pgIdx As Integer, ByRef retPgIsBack As Boolean,
                          ByRef retPgTrayNum As Integer, ByRef retPgMediaName As String,
                          ByRef retPgDuplexType As Integer, ByRef retPgJog As Boolean) As Boolean

        'check for errors
        If (pgIdx < 0 Or pgIdx >= PRNobj_FilePageCount) Then Return False

        'return info
        retPgIsBack = PRNobj_FilePageInfos_IsBack(pgIdx)
        retPgTrayNum = PRNobj_FilePageInfos_TrayNum(pgIdx)
        retPgMediaName = If(pgIdx < PRNobj_FilePageInfos_MMapName.Length, PRNobj_FilePageInfos_MMapName(pgIdx), "")
        retPgDuplexType = PRNobj_FilePageInfos_DuplexType(pgIdx)
        retPgJog = If(pgIdx < PRNobj_FilePageInfos_Jog.Length, PRNobj_FilePageInfos_Jog(pgIdx), False)

        Return True

    End Function

    Public Sub New(inpPrnFileName As String) 'constructor

        PRNobj_FileType = PrintFile_GetType(inpPrnFileName)
        PRNobj_FileName = inpPrnFileName

        FileNum_OpenBINARY_ReadOnly(PRNobj_FileName, PRNobj_FileNum, 100000000)
        PRNobj_FileSize = FileNum_GetFileSize(PRNobj_FileNum)

        Dim Success As Boolean = True
        If (PRNobj_FileType = "AFP") Then   'get page offset info for AFP

            ' Page offsets and the count must be found first, because the front/back call reads
            ' both.
            Success = objAFP.AFPfile_GetPageOffsetsAndBNGs(PRNobj_FileName, PRNobj_FilePageOffsets, PRNobj_PageNames, PRNobj_FilePageCount, PRNobj_FileBNGoffsets, PRNobj_FileBNGcount, 0, 1)
            If Success Then Success = objAFP.AFPfile_GetPageFrontBackArray(PRNobj_FileName, PRNobj_FilePageOffsets, PRNobj_FilePageCount, PRNobj_FilePageInfos_MMapName, PRNobj_FilePageInfos_TrayNum, PRNobj_FilePageInfos_IsBack, PRNobj_FilePageInfos_DuplexType, PRNobj_FilePageInfos_Jog, PRNobj_FileNum)
            If Not Success Then
                Close()
                Throw New System.IO.InvalidDataException("Cannot read pages of file: " + PRNobj_FileName)
            End If

        ElseIf (PRNobj_FileType = "PCL") Then  'get page offsets for PCL

            Success = PCLfile_GetPageOffsetArray(PRNobj_FileName, PRNobj_FilePageOffsets, PRNobj_PCL_PageWidthsInches, PRNobj_PCL_PageHeightsInches, PRNobj_PCL_PageDPIsX, PRNobj_FilePageInfos_TrayNum, PRNobj_FilePageInfos_IsBack, PRNobj_FilePageInfos_DuplexType, PRNobj_FilePageCount, 0, PRNobj_FileNum)
            ' PCL supplies one DPI per page, so the Y array is a copy of X and later code can read
            ' both directions.
            ReDim PRNobj_PCL_PageDPIsY(0 To PRNobj_PCL_PageDPIsX.Length - 1)
            Array.Copy(PRNobj_PCL_PageDPIsX, 0, PRNobj_PCL_PageDPIsY, 0, PRNobj_FilePageCount)

        Else
            Close()
            Throw New System.NotSupportedException("Unknown file type: " + PRNobj_FileType)
        End If

    End Sub
    ''' <summary>
    ''' Does the same cleanup as Dispose but does not set disposedValue.
    ''' </summary>
    Public Sub Close()
        FileNum_Close(PRNobj_FileNum)
        PRNobj_FileNum = 0
        PRNobj_FileSize = -1
    End Sub

    Public Function GetPage_Structured(pgIdx As Integer, ByRef retStructuredPage As XMLprnObjectTreeNode) As Boolean

        ' The temporary XML is an in-memory file named after the page index, so each page gets its
        ' own name.
        Dim tempXmlFileName As String = TempFile_GetMemFileName(pgIdx.ToString) 'get the filename of the temporary XML file (we will work with it instead of a real file on the disk)
        Dim tempXmlFileNum As Long = FileMem_OpenFile(tempXmlFileName, 1000000)

        Dim Success As Boolean = True
        FileNum_SetCurrentOffset(tempXmlFileNum, 1)     'reset the current pos of the file, so we can read from it from the beginning.

        'PROCESS FILE AND CONVERT TO XML

        If (PRNobj_FileType = "AFP") Then   'if the file is AFP, use AFPtoXML.

            Success = objAFPtoXML.Convert_AFPtoXML_NEW(PRNobj_FileName, PRNobj_FilePageOffsets(pgIdx), 1, "", tempXmlFileName, tempXmlFileNum, PRNobj_FileNum)

        ElseIf (PRNobj_FileType = "PCL") Then 'if the file is PCL, use PCLtoXML . . 

            ' PCL pixel size is inches times the X DPI, for example 8.5 in at 300 DPI gives 2550
            ' px. CInt rounds to the nearest integer, and the height also uses the X DPI.
            Dim pgDPI As Integer = PRNobj_PCL_PageDPIsX(pgIdx)
            Dim pgW As Integer = CInt(PRNobj_PCL_PageWidthsInches(pgIdx) * pgDPI)
            Dim pgH As Integer = CInt(PRNobj_PCL_PageHeightsInches(pgIdx) * pgDPI)

            Success = objPCLtoXML.ConvertPCL_ToXML(PRNobj_FileName, tempXmlFileName, PRNobj_FilePageOffsets, pgIdx, 1, pgW, pgH, pgDPI, Nothing,
                                                    PRNobj_FileNum, True, True, tempXmlFileNum)

        Else 'if the file is another type, then forget it.
            Success = False
        End If

        If Not Success Then
            FileNum_Close(tempXmlFileNum)
            Return False
        End If

        ' The tree is read from the same handle the converter wrote to, starting at position 1.
        ' The handle is closed right after, so the tree is the only result kept. Only a successful
        ' conversion reaches this read.
        XMLprn_GetPageContentTree(tempXmlFileName, tempXmlFileNum, 1, retStructuredPage)
        FileNum_Close(tempXmlFileNum) 'destroy the temporary file .. 

        Return True

    End Function

    ''' <summary>
    ''' Always creates a new list, so any list the caller passed in is replaced, not appended to.
    ''' </summary>
    Public Function GetPageSubObjects_Resolved(pgIdx As Integer, inpStructuredPage As XMLprnObjectTreeNode, ByRef retObjList As List(Of XMLprnObj)) As Boolean

        retObjList = New List(Of XMLprnObj)
        XMLprn_FlattenTree(inpStructuredPage, retObjList)

        Return True
    End Function

    ''' <summary>
    ''' Uses the topmost container's DPI for every coordinate, for example 600 px at 300 DPI gives 2
    ''' in.
    ''' </summary>
    Public Function GetObjectRect_Inches(inpObject As XMLprnObjectTreeNode, ByRef retRect_Inches As RectangleF) As Boolean

        Dim containerObj As XMLprnObj = inpObject.GetTopmostContainer
        Dim absObj As XMLprnObj = inpObject.ToAbsoluteObject

        Dim rectW As Single = absObj.objRect_Pixels.Width / containerObj.dpiX
        Dim rectH As Single = absObj.objRect_Pixels.Height / containerObj.dpiY
        Dim rectX As Single = absObj.objRect_Pixels.X / containerObj.dpiX
        Dim rectY As Single = absObj.objRect_Pixels.Y / containerObj.dpiY

        retRect_Inches = New RectangleF(rectX, rectY, rectW, rectH)

        Return True

    End Function

    ''' <summary>
    ''' For file types other than AFP and PCL, the ByRef outputs are left unchanged.
    ''' </summary>
    Public Function Resources_GetCodedFonts(ByRef retCodedFontNames As String(), ByRef retCodedFontOffsets As Long(), ByRef retCodedFontCount As Integer) As Boolean

        Dim Success As Boolean
        If (PRNobj_FileType = "AFP") Then   'get resource offset info for AFP

            objAFP.AFPread_GetFileResourceArray(PRNobj_FileName, retCodedFontNames, retCodedFontOffsets, retCodedFontCount, 66)
            Success = True

        ElseIf (PRNobj_FileType = "PCL") Then   'get resource offset info for PCL

            Dim PCL_FileResOffsets(0 To 0) As Long
            Dim PCL_FileResNames(0 To 0) As String
            Dim PCL_FileResCount As Integer = 0
            Dim PCL_FileBmpOffsets(0 To 0) As Long
            Dim PCL_FileBmpNames(0 To 0) As String
            Dim PCL_FileBmpCount As Integer = 0
            Dim PCL_FileVctrOffsets(0 To 0) As Long
            Dim PCL_FileVctrNames(0 To 0) As String
            Dim PCL_FileVctrCount As Integer = 0
            PCLfile_GetAllResourceOffsetArrays(PRNobj_FileName, PCL_FileResOffsets, PCL_FileResNames, PCL_FileResCount,
                                               PCL_FileBmpOffsets, PCL_FileBmpNames, PCL_FileBmpCount,
                                               PCL_FileVctrOffsets, PCL_FileVctrNames, PCL_FileVctrCount, -1,
                                               PRNobj_FileNum, 1)
            retCodedFontNames = PCL_FileResNames
            retCodedFontOffsets = PCL_FileResOffsets
            retCodedFontCount = PCL_FileResCount
            Success = True

        Else


        End If

        Return Success

    End Function

    ''' <summary>
    ''' For file types other than AFP and PCL, the ByRef outputs are left unchanged.
    ''' </summary>
    Public Function Resources_GetImages(ByRef retImageNames As String(), ByRef retImageOffsets As Long(), ByRef retImageCount As Integer) As Boolean

        Dim Success As Boolean
        If (PRNobj_FileType = "AFP") Then   'get resource offset info for AFP

            objAFP.AFPread_GetFileResourceArray(PRNobj_FileName, retImageNames, retImageOffsets, retImageCount, 6)
            Success = True

        ElseIf (PRNobj_FileType = "PCL") Then   'get resource offset info for PCL

            Dim PCL_FileResOffsets(0 To 0) As Long
            Dim PCL_FileResNames(0 To 0) As String
            Dim PCL_FileResCount As Integer = 0
            Dim PCL_FileBmpOffsets(0 To 0) As Long
            Dim PCL_FileBmpNames(0 To 0) As String
            Dim PCL_FileBmpCount As Integer = 0
            Dim PCL_FileVctrOffsets(0 To 0) As Long
            Dim PCL_FileVctrNames(0 To 0) As String
            Dim PCL_FileVctrCount As Integer = 0
            PCLfile_GetAllResourceOffsetArrays(PRNobj_FileName, PCL_FileResOffsets, PCL_FileResNames, PCL_FileResCount,
                                               PCL_FileBmpOffsets, PCL_FileBmpNames, PCL_FileBmpCount,
                                               PCL_FileVctrOffsets, PCL_FileVctrNames, PCL_FileVctrCount, -1,
                                               PRNobj_FileNum, 1)
            retImageNames = PCL_FileResNames
            retImageOffsets = PCL_FileResOffsets
            retImageCount = PCL_FileResCount
            Success = True

        Else


        End If

        Return Success

    End Function

End Class
End Namespace
