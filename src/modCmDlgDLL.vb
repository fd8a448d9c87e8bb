Option Strict On
Option Explicit On
Imports System.IO
Imports System.Reflection
Imports System.Windows.Forms
Imports System.Drawing.Color
Imports System.Security.Principal
Imports System.Runtime.InteropServices

''' <summary>
''' Each routine creates, shows and disposes its own dialog, so no state is kept between calls. Any
''' result other than Cancel counts as acceptance, so an owner-less or unusual DialogResult is still
''' treated as OK.
''' </summary>
Module modCmDlgDLL


    ' Description
    '    Displays the standard "Color" dialog
    ' Input parameters
	'   ownerForm		: Parent window of the dialog, tipically "Me"
    '   just256         : True (display just solid colors)
    '   defaultColorSection : ARGB value of the default color
    ' Output parameters
    '   retColor	 	: Color of the selection
    ' Return value
    '   True if OK, False if Cancel
    '-------------------------------------------------------------------
    Public Function CmDlgDLL_ShowColor(ByVal ownerForm As Form, ByRef retColor As Color, Optional ByVal Just256 As Boolean = False, Optional ByVal defaultColorSection As Integer = -1) As Boolean
        Dim functionReturnValue As Boolean
        Dim myColorDialog As New ColorDialog
        Dim returnResult As DialogResult
        Dim success As Boolean

        success = False

        myColorDialog.SolidColorOnly = Just256
        ' The default of -1 has every bit set, which as ARGB is opaque white (alpha 255, red 255,
        ' green 255, blue 255).
        myColorDialog.Color = FromArgb(defaultColorSection)

        returnResult = myColorDialog.ShowDialog(ownerForm)

        ' Every result except Cancel is taken as a confirmed choice.
        If returnResult <> DialogResult.Cancel Then
            retColor = myColorDialog.Color
            success = True
        Else
            ' On Cancel the caller still receives a defined colour, the same default the dialog
            ' opened with, rather than an untouched value.
            retColor = FromArgb(defaultColorSection)
        End If

        ' The chosen colour has already been copied into retColor, so disposing here loses
        ' nothing.
        myColorDialog.Dispose()


        functionReturnValue = success
        Return functionReturnValue

    End Function

    ' Description
    '	Displays the standard "Font" dialog
    ' Input parameters
    ' 	ownerForm		: Parent window of the dialog, tipically "Me"
    ' Output parameters
    '	retFontName 	: Font name
    '   retFontSize		: Font size
    '	retBold			: Bold?
    '   retItalic		: Italic?
    '   retUnderline	: Underline?
    '   retStrike		: StrikeThrough?
    '   retColor		: ARGB color of the selection
    ' Return value
    '	True if OK, False if Cancel
    '------------------------------------------------------------------
    Public Function CmDlgDLL_ShowFont(ByVal ownerForm As Form, ByRef retFontName As String, ByRef retFontSize As Double, ByRef retBold As Boolean, ByRef retItalic As Boolean, ByRef retUnderLine As Boolean, ByRef retStrike As Boolean, ByRef retColor As Integer, Optional ByVal disableStyleSelection As Boolean = False) As Boolean
        Dim functionReturnValue As Boolean
        Dim myFontDialog As New FontDialog
        Dim returnResult As DialogResult
        Dim success As Boolean

        myFontDialog.FontMustExist = True
        ' With effects hidden the user cannot set underline or strikeout, so those outputs then
        ' reflect only the dialog's default font.
        myFontDialog.ShowEffects = Not disableStyleSelection
        myFontDialog.ShowColor = True

        success = False

        returnResult = myFontDialog.ShowDialog(ownerForm)

        ' On Cancel all ByRef outputs keep whatever the caller passed in.
        If returnResult <> DialogResult.Cancel Then
            retFontName = myFontDialog.Font.Name
            ' Size is returned in the selected Font's own Unit, not converted here.
            retFontSize = myFontDialog.Font.Size
            retBold = myFontDialog.Font.Bold
            retItalic = myFontDialog.Font.Italic
            retUnderLine = myFontDialog.Font.Underline
            retStrike = myFontDialog.Font.Strikeout
            retColor = myFontDialog.Color.ToArgb
            success = True
        End If

        myFontDialog.Dispose()

        functionReturnValue = success
        Return functionReturnValue

    End Function

    ' Description
    '	Displays the standard "Open" dialog
    ' Input parameters
    '	sFileType		: Description of filters list, i.e.: "Text Files"
    '   sFilePattern	: List of filters, i.e.: "*.txt"
    ' 	ownerForm		: Parent window of the dialog, tipically "Me"
    '   sDefaultPath	: Default path
    ' Output parameters
    '	None
    ' Return value
    '	Path if OK, "" string if Cancel
    '------------------------------------------------------------------------
    Public Function CmDlgDLL_ShowOpen_SingleFile(ByVal sFileType As String, ByVal sFilePattern As String, ByVal ownerForm As Form, ByVal sDefaultPath As String) As String
        Dim functionReturnValue As String
        Dim myOpenFileDialog As New OpenFileDialog
        Dim returnResult As DialogResult


        Dim sFilters As String
        Dim success As String

        ' The filter is one description/pattern pair, e.g. "Text Files" and "*.txt" give "Text
        ' Files|*.txt".
        If Microsoft.VisualBasic.Right(sFilePattern, 1) = "|" Then sFilePattern = Microsoft.VisualBasic.Left(sFilePattern, Len(sFilePattern) - 1)
        sFilters = sFileType & "|" & sFilePattern

        myOpenFileDialog.AddExtension = True
        ' With both checks on, a returned name referred to an existing file when the dialog
        ' closed.
        myOpenFileDialog.CheckFileExists = True
        myOpenFileDialog.CheckPathExists = True
        myOpenFileDialog.FilterIndex = 0
        myOpenFileDialog.Filter = sFilters
        myOpenFileDialog.InitialDirectory = sDefaultPath
        myOpenFileDialog.Multiselect = False
        myOpenFileDialog.ShowReadOnly = False

        returnResult = myOpenFileDialog.ShowDialog(ownerForm)

        success = ""
        If returnResult <> DialogResult.Cancel Then
            ' FileName is the full path, not just the name.
            success = myOpenFileDialog.FileName
        End If

        myOpenFileDialog.Dispose()

        functionReturnValue = success
        Return functionReturnValue

    End Function

    ' Description
    '	Displays the standard "Open" dialog
    ' Input parameters
    '	sFileType		: Description of filters list, i.e.: "Text Files"
    '   sFilePattern	: List of filters, i.e.: "*.txt"
    ' 	ownerForm		: Parent window of the dialog, tipically "Me"
    '   sDefaultPath	: Default path
    '   MultiSelect	    : True if multiple file select is requested
    ' Output parameters
    '	retSelPath		: Selected path
    '   retSelFileNames	: Names of the selected files, sorted
    '   retSelFileCount	: Number of files selected
    ' Return value
    '	True if OK, False if Cancel
    '----------------------------------------------------------------------


    Public Function CmDlgDLL_ShowOpen(ByVal sFileType As String, ByVal sFilePattern As String, ByVal ownerForm As Form, ByRef retSelPath As String, ByRef retSelFileNames() As String, ByRef retSelFileCount As Integer, ByVal MultiSelect As Boolean, ByVal sDefaultPath As String) As Boolean
        Dim functionReturnValue As Boolean
        Dim myOpenFileDialog As New OpenFileDialog
        Dim returnResult As DialogResult

        Dim sFilters As String
        Dim pos As Integer
        Dim success As Boolean

        ' Outputs are reset first, so on Cancel the caller gets a one-element array and a count of
        ' 0, while retSelPath keeps its previous value.
        ReDim retSelFileNames(0)
        retSelFileCount = 0

        If Microsoft.VisualBasic.Right(sFilePattern, 1) = "|" Then sFilePattern = Microsoft.VisualBasic.Left(sFilePattern, Len(sFilePattern) - 1)
        sFilters = sFileType & "|" & sFilePattern

        myOpenFileDialog.AddExtension = True
        myOpenFileDialog.CheckFileExists = True
        myOpenFileDialog.CheckPathExists = True
        myOpenFileDialog.FilterIndex = 0
        myOpenFileDialog.Filter = sFilters
        myOpenFileDialog.InitialDirectory = sDefaultPath
        myOpenFileDialog.Multiselect = MultiSelect
        myOpenFileDialog.ShowReadOnly = False

        returnResult = myOpenFileDialog.ShowDialog(ownerForm)

        success = False

        If returnResult <> DialogResult.Cancel Then

            ' The folder is everything before the last backslash, e.g. "C:\docs\a.txt" gives pos 8
            ' and "C:\docs".
            pos = InStrRev(myOpenFileDialog.FileName, "\")
            retSelPath = Microsoft.VisualBasic.Left(myOpenFileDialog.FileName, pos - 1)
            ' on XP, if pointed to drive root the path must keep its "\" extension
            If Microsoft.VisualBasic.Right(retSelPath, 1) = ":" Then retSelPath &= "\"

            ' SafeFileNames holds names without folders; all selected files share retSelPath.
            retSelFileNames = myOpenFileDialog.SafeFileNames
            retSelFileCount = myOpenFileDialog.SafeFileNames.Length

            ' The sort happens in place after the count is taken, so the count is unaffected.
            System.Array.Sort(retSelFileNames)

            success = True

        End If

        myOpenFileDialog.Dispose()

        functionReturnValue = success
        Return functionReturnValue
    End Function


    ' Description
    '	Displays the standard "Open" dialog
    ' Input parameters
    '	sFileTypeArray		: Descriptions of the filters
    '   sFilePatternArray	: Filters in the form "*.txt"
    ' 	ownerForm		: Parent window of the dialog, tipically "Me"
    '   sDefaultPath	: Default path
    ' Output parameters
    '	None
    ' Return value
    '	Path if OK, "" string if Cancel
    '---------------------------------------------------------------------------
    Public Function CmDlgDLL_ShowOpenEx_SingleFile(ByRef sFileTypeArray As String(), ByRef sFilePatternArray As String(), ByVal ownerForm As Form, ByVal sDefaultPath As String) As String
        Dim functionReturnValue As String
        Dim myOpenFileDialog As New OpenFileDialog
        Dim returnResult As DialogResult

        Dim sFilters As String

        Dim pathValue As String
        Dim pos As Integer
        Dim i As Integer

        sFilters = ""

        ' The description entries are rewritten in the caller's array. Text from the first "(" is
        ' dropped before the pattern is appended, so "Text Files (*.old)" with "*.txt" becomes
        ' "Text Files (*.txt)", and repeated calls do not stack patterns.
        For i = 0 To sFileTypeArray.Length - 1

            ' An empty description skips its pattern too. sFilePatternArray must be at least as
            ' long as sFileTypeArray, or indexing it fails.
            If sFileTypeArray(i) <> "" Then
                pos = InStr(sFileTypeArray(i), "(")
                If pos > 0 Then sFileTypeArray(i) = Microsoft.VisualBasic.Left(sFileTypeArray(i), pos - 1)
                sFileTypeArray(i) = Trim(sFileTypeArray(i))
                sFileTypeArray(i) = sFileTypeArray(i) & " (" & sFilePatternArray(i) & ")"
                ' Each pair ends in "|", e.g. "Text Files (*.txt)|*.txt|Images (*.png)|*.png|"
                ' before trimming.
                sFilters &= sFileTypeArray(i) & "|" & sFilePatternArray(i) & "|"
            End If

        Next i

        ' The final separator is removed because Filter requires complete description|pattern
        ' pairs. If every description was empty, the filter stays "" and no filter list is shown.
        If Microsoft.VisualBasic.Right(sFilters, 1) = "|" Then sFilters = Microsoft.VisualBasic.Left(sFilters, Len(sFilters) - 1)

        myOpenFileDialog.AddExtension = True
        myOpenFileDialog.CheckFileExists = True
        myOpenFileDialog.CheckPathExists = True
        myOpenFileDialog.FilterIndex = 0
        myOpenFileDialog.Filter = sFilters
        myOpenFileDialog.InitialDirectory = sDefaultPath
        myOpenFileDialog.Multiselect = False
        myOpenFileDialog.ShowReadOnly = False

        returnResult = myOpenFileDialog.ShowDialog(ownerForm)

        pathValue = ""

        If returnResult <> DialogResult.Cancel Then
            pathValue = myOpenFileDialog.FileName
        End If

        myOpenFileDialog.Dispose()

        functionReturnValue = pathValue
        Return functionReturnValue
    End Function


    ' Description
    '	Displays the standard "Open" dialog
    ' Input parameters
    '	sFileTypeArray		: Descriptions of the filters
    '   sFilePatternArray	: Filters in the form "*.txt"
    ' 	ownerForm		: Parent window of the dialog, tipically "Me"
    '   sDefaultPath	: Default path
    '   MultiSelect	    : True if multiple file select is requested
    ' Output parameters
    '	retSelPath		: Selected path
    '   retSelFileNames	: Names of the selected files, sorted
    '   retSelFileCount	: Number of files selected
    ' Return value
    '	True if OK, False if Cancel
    '-----------------------------------------------------------------------

    Public Function CmDlgDLL_ShowOpenEx(ByRef sFileTypeArray As String(), ByRef sFilePatternArray As String(), ByVal ownerForm As Form, ByRef retSelPath As String, ByRef retSelFileNames() As String, ByRef retSelFileCount As Integer, ByVal MultiSelect As Boolean, ByVal sDefaultPath As String) As Boolean

        Dim functionReturnValue As Boolean
        Dim myOpenFileDialog As New OpenFileDialog
        Dim returnResult As DialogResult

        Dim sFilters As String
        Dim pos As Integer
        Dim i As Integer

        Dim success As Boolean

        ReDim retSelFileNames(0)
        retSelFileCount = 0

        sFilters = ""

        ' Same filter building as CmDlgDLL_ShowOpenEx_SingleFile, including the changes to the
        ' caller's description array.
        For i = 0 To sFileTypeArray.Length - 1

            If sFileTypeArray(i) <> "" Then
                pos = InStr(sFileTypeArray(i), "(")
                If pos > 0 Then sFileTypeArray(i) = Microsoft.VisualBasic.Left(sFileTypeArray(i), pos - 1)
                sFileTypeArray(i) = Trim(sFileTypeArray(i))
                sFileTypeArray(i) = sFileTypeArray(i) & " (" & sFilePatternArray(i) & ")"
                sFilters &= sFileTypeArray(i) & "|" & sFilePatternArray(i) & "|"
            End If

        Next i

        If Microsoft.VisualBasic.Right(sFilters, 1) = "|" Then sFilters = Microsoft.VisualBasic.Left(sFilters, Len(sFilters) - 1)

        myOpenFileDialog.AddExtension = True
        myOpenFileDialog.CheckFileExists = True
        myOpenFileDialog.CheckPathExists = True
        myOpenFileDialog.FilterIndex = 0
        myOpenFileDialog.Filter = sFilters
        myOpenFileDialog.InitialDirectory = sDefaultPath
        myOpenFileDialog.Multiselect = MultiSelect
        myOpenFileDialog.ShowReadOnly = False

        returnResult = myOpenFileDialog.ShowDialog(ownerForm)

        success = False

        If returnResult <> DialogResult.Cancel Then

            ' The same folder split as in CmDlgDLL_ShowOpen, with the drive-root case handled
            ' below.
            pos = InStrRev(myOpenFileDialog.FileName, "\")
            retSelPath = Microsoft.VisualBasic.Left(myOpenFileDialog.FileName, pos - 1)
            ' on XP, if pointed to drive root the path must keep its "\" extension
            If Microsoft.VisualBasic.Right(retSelPath, 1) = ":" Then retSelPath &= "\"

            retSelFileNames = myOpenFileDialog.SafeFileNames
            retSelFileCount = myOpenFileDialog.SafeFileNames.Length

            System.Array.Sort(retSelFileNames)

            success = True

        End If

        myOpenFileDialog.Dispose()

        functionReturnValue = success
        Return functionReturnValue
    End Function


    ' Description
    '	Displays the standard "FolderBrowse" dialog
    ' Input parameters
    '	ownerForm		: Parent window of the dialog, tipically "Me"
    '   titleText		: Title of the dialog
    ' Output parameters
    '	None
    ' Return value
    '	path selection if Ok, "" if canceled
    '-------------------------------------------------------------------
    Public Function CmDlgDLL_ShowOpenFolder(ByVal ownerForm As Form, ByVal titleText As String) As String
        Dim functionReturnValue As String
        Dim myFolderBrowser As New FolderBrowserDialog
        Dim returnResult As DialogResult
        Dim pathValue As String

        ' The user can create a folder here, so the returned path may not have existed before the
        ' dialog opened.
        myFolderBrowser.ShowNewFolderButton = True
        myFolderBrowser.Description = titleText

        returnResult = myFolderBrowser.ShowDialog(ownerForm)

        pathValue = ""
        ' SelectedPath is returned as the dialog reports it. Cancel always yields "".
        If returnResult <> DialogResult.Cancel Then
            pathValue = myFolderBrowser.SelectedPath
        End If

        myFolderBrowser.Dispose()

        functionReturnValue = pathValue
        Return functionReturnValue

    End Function

    ' Description
    '	Displays the standard "Save" dialog
    ' Input parameters
    '	sFileType		: Description of the filter
    '   sFilePattern	: Filter in the form "*.txt"
    ' 	ownerForm		: Parent window of the dialog, tipically "Me"
    '   sDefaultPath	: Default path
    '   sDefaultFileName: Default filename
    '   showOverwritePrompt: True if Windows must show a warning message if file exists
    ' Output parameters
    '	None
    ' Return value
    '	Path if OK, "" string if Cancel
    ' ----------------------------------------------------------------------------
    Public Function CmDlgDLL_ShowSave(ByVal sFileType As String, ByVal sFilePattern As String, ByVal ownerForm As Form, ByVal sDefaultPath As String, ByVal sDefaultFileName As String, ByVal showOverwritePrompt As Boolean) As String
        Dim functionReturnValue As String
        Dim mySaveFileDialog As New SaveFileDialog
        Dim returnResult As DialogResult

        Dim sFilters As String
        Dim success As String

        If Microsoft.VisualBasic.Right(sFilePattern, 1) = "|" Then sFilePattern = Microsoft.VisualBasic.Left(sFilePattern, Len(sFilePattern) - 1)
        sFilters = sFileType & "|" & sFilePattern

        mySaveFileDialog.AddExtension = True
        mySaveFileDialog.CheckPathExists = True
        mySaveFileDialog.FilterIndex = 0
        ' When false, an existing file can be chosen without any warning, and the caller must
        ' handle overwriting.
        mySaveFileDialog.OverwritePrompt = showOverwritePrompt
        ' The default name is set before the filter and folder; AddExtension appends the filter's
        ' extension when the user types a name without one.
        mySaveFileDialog.FileName = sDefaultFileName
        mySaveFileDialog.Filter = sFilters
        mySaveFileDialog.InitialDirectory = sDefaultPath

        returnResult = mySaveFileDialog.ShowDialog(ownerForm)

        success = ""

        ' The returned path may name a file that does not exist yet, since only the folder is
        ' checked.
        If returnResult <> DialogResult.Cancel Then
            success = mySaveFileDialog.FileName
        End If


        mySaveFileDialog.Dispose()

        functionReturnValue = success
        Return functionReturnValue

    End Function


End Module
