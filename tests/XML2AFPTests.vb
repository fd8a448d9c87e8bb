Imports System.Reflection
Imports System.Threading.Tasks

' clsConvert_XML2AFP's expression reducer, presentation code and bang codes, reached by reflection,
' and the bounds of an XMLprnObjectTreeNode's sub-objects.
Public Class XML2AFPTests

    ''' <summary>
    ''' Looks up only non-public instance methods of clsConvert_XML2AFP by name, so the tests can
    ''' call its private steps directly.
    ''' </summary>
    Private Shared Function CallPrivate(conv As clsConvert_XML2AFP, name As String, ParamArray args As Object()) As Object
        Return GetType(clsConvert_XML2AFP).GetMethod(name, BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(conv, args)
    End Function

    ''' <summary>
    ''' Reads a non-public instance field, so a test can check the state a private call left behind
    ''' on the same converter.
    ''' </summary>
    Private Shared Function FieldOf(conv As clsConvert_XML2AFP, name As String) As Object
        Return GetType(clsConvert_XML2AFP).GetField(name, BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(conv)
    End Function

    ''' <summary>
    ''' Each row pairs an expression with the exact string the reducer must return: subtraction
    ''' giving a negative result, a comparison on such a result, MOD and integer division.
    ''' </summary>
    <Theory>
    <InlineData("1 - 3", "-2")>
    <InlineData("2 - 5 + 1", "-2")>
    <InlineData("1 - 3 < 0", "TRUE")>
    <InlineData("7 MOD 2", "1")>
    <InlineData("9 \ 3", "3")>
    Public Sub ReduceExpression_NegativeResultsAndModulo(expr As String, expected As String)
        Dim conv As New clsConvert_XML2AFP()
        ' The reduction runs on a pool task, so a reducer that never ends fails after five seconds
        ' instead of hanging the whole test run.
        Dim job = Task.Run(Function() CStr(CallPrivate(conv, "VELVODOR_StringMath_ReduceExpression", expr)))
        Assert.True(job.Wait(5000), "reduction did not end")
        Assert.Equal(expected, job.Result)
    End Sub

    <Fact>
    Public Sub PresCode_LengthAndRedeclaredLowercaseName()
        Dim conv As New clsConvert_XML2AFP()
        Dim page As New clsConvert_XML2AFP.VELVODOR_Page()
        ' a1 is declared twice, with different spacing around L. The count of 2 shows that the
        ' second declaration reuses slot 0 rather than adding a third variable, so a1 ends with
        ' "y" and a maximum length of 20.
        Dim code As New clsConvert_XML2AFP.VELVODOR_PresCodeBlock With {
            .codeString = "ALPHA a1 L = 10 = ""x""" & vbCrLf & "NUMERIC n1 L=5 = 3" & vbCrLf & "ALPHA a1 L=20 = ""y"""}
        CallPrivate(conv, "JDXobj_ToAFPstream_AddPage_PresCode", page, code, True)
        Dim vars = CType(FieldOf(conv, "XMLtoAFP_FilePresVars"), clsConvert_XML2AFP.VELVODOR_PresVariable())
        Assert.Equal(2, CInt(FieldOf(conv, "XMLtoAFP_FilePresVarCount")))
        Assert.Equal("""y""", vars(0).varValue)
        Assert.Equal(20, vars(0).varMaxLen)
        Assert.Equal("3", vars(1).varValue)
    End Sub

    <Fact>
    Public Sub BangCode_UnderlineOnSetsNewState()
        Dim conv As New clsConvert_XML2AFP()
        ' The arguments sit in an array because Invoke writes ByRef results back into it, so
        ' args(5) can be read after the call.
        Dim args As Object() = {"!U=ON!", New clsConvert_XML2AFP.VELVODOR_Page(), "", 0, "", False}
        Assert.NotEqual("", CStr(CallPrivate(conv, "VELVODOR_String_IsBangCode", args)))
        Assert.True(CBool(args(5)))
    End Sub

    <Fact>
    Public Sub DrawBox_RepeatAlongXAdvancesX()
        Dim conv As New clsConvert_XML2AFP()
        CallPrivate(conv, "JDXobj_ToAFPstream_AddPage_PresCode_DRAWBOX", "DRAWBOX 1 2 0 0 3 0.5",
                    New clsConvert_XML2AFP.VELVODOR_PresCodeBlock(), New clsConvert_XML2AFP.VELVODOR_Page(), True)
        Assert.Equal(7.5, CDbl(FieldOf(conv, "XMLtoAFP_CurrX_Inches")))
        Assert.Equal(0.0, CDbl(FieldOf(conv, "XMLtoAFP_CurrY_Inches")))
        ' a negative count stacks the boxes down, so Y moves down past them
        CallPrivate(conv, "JDXobj_ToAFPstream_AddPage_PresCode_DRAWBOX", "DRAWBOX 1 2 0 0 -3 0.5",
                    New clsConvert_XML2AFP.VELVODOR_PresCodeBlock(), New clsConvert_XML2AFP.VELVODOR_Page(), True)
        ' The second call uses the same converter as the first, so this Y value builds on the
        ' position the first call left.
        Assert.Equal(4.5, CDbl(FieldOf(conv, "XMLtoAFP_CurrY_Inches")))
    End Sub

    <Fact>
    Public Sub SubObjectsBounds_AwayFromOriginDoNotReachZero()
        ' The child lies at 100,200 inside a parent at the origin. The absolute bounds must start
        ' at the child's corner, so any union seeded at 0,0 would fail these checks.
        Dim parent As New XMLprnObjectTreeNode With {.objRect_Pixels = New RectangleF(0, 0, 1000, 1000), .dpiX = 300, .dpiY = 300}
        parent.subObjects.Add(New XMLprnObjectTreeNode With {.objParent = parent, .objRect_Pixels = New RectangleF(100, 200, 50, 60), .dpiX = 300, .dpiY = 300})
        Dim boundsAbs, boundsRel As RectangleF
        parent.GetSubObjectsBounds(boundsAbs, boundsRel)
        Assert.Equal(100.0F, boundsAbs.Left)
        Assert.Equal(200.0F, boundsAbs.Top)
    End Sub

End Class
