' Wraps one print file opened through clsXMLprn, holds PCL and AFP conversion objects alongside
' it, and tracks which page is current. The constructor must create the file object before
' SetCurrentPage(0), because the page count comes from it. Pages are produced on demand as Page
' objects that receive this document and an index. CloseDoc or Dispose releases the file and both
' converters.
Imports System.Security.Cryptography

Namespace clsConvert_PrnToObj
Public Class Document
    Implements IDisposable
    Friend objPCLtoDC As clsConvert_PCL2DC = Nothing
    Friend objAFPtoDC As clsConvert_AFP2DC = Nothing

    ''' <summary>
    ''' -1 together with a Nothing page means there is no current page.
    ''' </summary>
    Dim CurrentPageIdx As Integer = -1
    Dim CurrentPageObj As Page = Nothing

    Friend prvPrnObj As clsXMLprn = Nothing
    Public Sub New(ByVal inpPRNfileName As String)
        objPCLtoDC = New clsConvert_PCL2DC()
        objAFPtoDC = New clsConvert_AFP2DC()
        prvPrnObj = New clsXMLprn(inpPRNfileName)
        ' A file with no pages leaves the document with no current page rather than failing.
        SetCurrentPage(0)
    End Sub

    Public Function Resources_GetFonts(ByRef retCodedFontNames() As String,
                                       ByRef retCodedFontOffsets() As Long,
                                       ByRef retCodePageNames() As String,
                                       ByRef retCodePageOffsets() As Long,
                                       ByRef retCharSetNames() As String,
                                       ByRef retCharSetOffsets() As Long,
                                       ByRef retFontCount As Integer) As Boolean

    End Function
    Public Function Resources_GetImages(ByRef retImageNames() As String, ByRef retImageOffsets() As Long, ByRef retImageCount As Integer) As Boolean
        Return prvPrnObj.Resources_GetImages(retImageNames, retImageOffsets, retImageCount)
    End Function
    Public Function SetCurrentPage(ByVal pgIdx As Integer) As Boolean
        ' Any out-of-range index clears the current page and returns False; for a file of 3 pages,
        ' the valid indices are 0 to 2.
        If (pgIdx < 0) OrElse (pgIdx >= NumberOfPages()) Then
            CurrentPageObj = Nothing
            CurrentPageIdx = -1
            Return False
        End If

        ' A new Page is built on every call, even for the index that is already current.
        CurrentPageObj = New Page(Me, pgIdx)
        CurrentPageIdx = pgIdx
        Return True
    End Function
    Public Function CurrentPage() As Page
        Return CurrentPageObj
    End Function
    Public Function NumberOfPages() As Integer
        Return prvPrnObj.PRNobj_FilePageCount
    End Function

    Public Sub CloseDoc()
        prvPrnObj.Dispose()

        objPCLtoDC.Dispose()
        objAFPtoDC.Dispose()
    End Sub

    Private disposedValue As Boolean

    ' This code added by Visual Basic to correctly implement the disposable pattern.
    Protected Overridable Sub Dispose(disposing As Boolean)
        ' The flag makes repeated Dispose calls run CloseDoc at most once; it is set even when
        ' disposing is False.
        If Not Me.disposedValue Then
            If disposing Then
                CloseDoc()
            End If
        End If
        Me.disposedValue = True
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Do not change this code.  Put cleanup code in Dispose(disposing As Boolean) above.
        Dispose(True)
    End Sub
End Class
End Namespace
