' Parses the parameter text of GL2 fill commands into typed values for the caller. Each sub passes
' the raw text to GL2_GetCmdParams, reads each position through GL2_GetOptionalParam with a
' fallback string, and converts it with Val.
Imports System.Drawing.Drawing2D
Imports System.Drawing.Text
Imports AFPviewer.modCCITT
Imports System.Math

Partial Module modPCL

    ''' <summary>
    ''' Only the fill type gets a non-empty fallback ("1"), while the two options stay as raw
    ''' strings for the caller to interpret.
    ''' </summary>
    Public Sub GL2_GetCmdInfo_FillType(inpStr As String, ByRef retFillType As Integer, ByRef retFillOption1 As String, ByRef retFillOption2 As String)
        '[FILLTYPE]param1[,param2[,param3]]
        Dim Params(0) As String
        Dim PCount As Integer = 0

        Call GL2_GetCmdParams(inpStr, Params, PCount)

        Dim strV As String = ""
        Call GL2_GetOptionalParam(Params, 0, strV, "1")
        ' Val returns a Double, and CInt rounds it to even, so "2.5" becomes 2; a value outside
        ' Integer range throws.
        retFillType = CInt(Val(strV))
        Call GL2_GetOptionalParam(Params, 1, strV, "")
        retFillOption1 = strV
        Call GL2_GetOptionalParam(Params, 2, strV, "")
        retFillOption2 = strV

    End Sub

    Public Sub GL2_GetCmdInfo_FillWedge(inpStr As String, ByRef retRadius As Double, ByRef retStartAngle As Double, ByRef retSweepAngle As Double, ByRef retChordAngle As Double)
        '[FILLWEDGE]radius,startangle,sweepangle[,chordangle]
        Dim Params(0) As String
        Dim PCount As Integer = 0

        Call GL2_GetCmdParams(inpStr, Params, PCount)

        Dim strV As String = ""
        Call GL2_GetOptionalParam(Params, 0, strV, "")
        ' Val of an empty string is 0, so a missing radius or angle comes back as 0 rather than
        ' failing.
        retRadius = Val(strV)
        Call GL2_GetOptionalParam(Params, 1, strV, "")
        retStartAngle = Val(strV)
        Call GL2_GetOptionalParam(Params, 2, strV, "")
        retSweepAngle = Val(strV)
        ' The chord angle falls back to "5" when the fourth parameter is absent.
        Call GL2_GetOptionalParam(Params, 3, strV, "5")
        retChordAngle = Val(strV)

    End Sub

    Public Sub GL2_GetCmdInfo_FillRectAbs(inpStr As String, ByRef retX As Double, ByRef retY As Double)
        '[FILLRECTABS]x,y
        Dim Params(0) As String
        Dim PCount As Integer = 0

        Call GL2_GetCmdParams(inpStr, Params, PCount)

        Dim strV As String = ""
        Call GL2_GetOptionalParam(Params, 0, strV, "")
        retX = Val(strV)
        Call GL2_GetOptionalParam(Params, 1, strV, "")
        retY = Val(strV)

    End Sub

    ''' <summary>
    ''' Parsing matches the absolute variant; treating x,y as offsets is left to the caller.
    ''' </summary>
    Public Sub GL2_GetCmdInfo_FillRectRel(inpStr As String, ByRef retX As Double, ByRef retY As Double)
        '[FILLRECTREL]x,y
        Dim Params(0) As String
        Dim PCount As Integer = 0

        Call GL2_GetCmdParams(inpStr, Params, PCount)

        Dim strV As String = ""
        Call GL2_GetOptionalParam(Params, 0, strV, "")
        retX = Val(strV)
        Call GL2_GetOptionalParam(Params, 1, strV, "")
        retY = Val(strV)

    End Sub

End Module
