' Stand-in for the Visual Basic 6 compatibility library (Microsoft.VisualBasic.Compatibility.VB6),
' which is not available under Mono. It holds only the members that AFPviewer calls: the control
' arrays that the designers build (PictureBoxArray, ToolStripMenuItemArray, LabelArray), the twips
' and pixels conversions and Format.
Imports System.ComponentModel

Namespace Global.Microsoft.VisualBasic.Compatibility.VB6

    ''' <summary>Converts between twips (1/1440 inch) and screen pixels, and formats values as VB6 did.</summary>
    Public Module Support

        Private m_TwipsPerPixelX As Double = 0
        Private m_TwipsPerPixelY As Double = 0

        Private Sub InitTwips()
            If m_TwipsPerPixelX > 0 Then Exit Sub
            Dim dpiX As Single = 96, dpiY As Single = 96
            Try
                Using g As Graphics = Graphics.FromHwnd(IntPtr.Zero)
                    dpiX = g.DpiX : dpiY = g.DpiY
                End Using
            Catch
            End Try
            m_TwipsPerPixelX = 1440.0 / dpiX
            m_TwipsPerPixelY = 1440.0 / dpiY
        End Sub

        Public Function TwipsPerPixelX() As Single
            InitTwips()
            Return CSng(m_TwipsPerPixelX)
        End Function

        Public Function TwipsPerPixelY() As Single
            InitTwips()
            Return CSng(m_TwipsPerPixelY)
        End Function

        Public Function PixelsToTwipsX(ByVal x As Double) As Double
            Return x * TwipsPerPixelX()
        End Function

        Public Function PixelsToTwipsY(ByVal y As Double) As Double
            Return y * TwipsPerPixelY()
        End Function

        Public Function TwipsToPixelsX(ByVal x As Double) As Double
            Return x / TwipsPerPixelX()
        End Function

        Public Function TwipsToPixelsY(ByVal y As Double) As Double
            Return y / TwipsPerPixelY()
        End Function

        Public Function Format(ByVal expression As Object, Optional ByVal style As String = "") As String
            Return Microsoft.VisualBasic.Strings.Format(expression, style)
        End Function

    End Module

    ''' <summary>A VB6 control array: controls joined under one name by their Index, raising their events as one.</summary>
    Public MustInherit Class BaseControlArray(Of T As Component)
        Inherits Component
        Implements ISupportInitialize

        Protected ReadOnly m_Items As New SortedDictionary(Of Short, T)

        Public Sub New(ByVal container As IContainer)
            If container IsNot Nothing Then container.Add(Me)
        End Sub

        Public Sub SetIndex(ByVal ctl As T, ByVal index As Short)
            m_Items(index) = ctl
            HookEvents(ctl)
        End Sub

        Public Function GetIndex(ByVal ctl As Object) As Short
            For Each kv As KeyValuePair(Of Short, T) In m_Items
                If kv.Value Is ctl Then Return kv.Key
            Next
            Return -1
        End Function

        Default Public ReadOnly Property Item(ByVal index As Short) As T
            Get
                Return m_Items(index)
            End Get
        End Property

        Public Function UBound() As Short
            Return If(m_Items.Count = 0, CShort(-1), m_Items.Keys.Max())
        End Function

        Public Function LBound() As Short
            Return If(m_Items.Count = 0, CShort(0), m_Items.Keys.Min())
        End Function

        Protected MustOverride Sub HookEvents(ByVal ctl As T)

        Public Sub BeginInit() Implements ISupportInitialize.BeginInit
        End Sub

        Public Sub EndInit() Implements ISupportInitialize.EndInit
        End Sub

    End Class

    Public Class PictureBoxArray
        Inherits BaseControlArray(Of PictureBox)

        Public Event Click As EventHandler
        Public Event MouseDown As MouseEventHandler
        Public Event MouseMove As MouseEventHandler
        Public Event MouseUp As MouseEventHandler

        Public Sub New(ByVal container As IContainer)
            MyBase.New(container)
        End Sub

        ''' <summary>
        ''' Only these four events are forwarded. The library's PictureBoxArray also raises the
        ''' other PictureBox events, such as DoubleClick and Paint.
        ''' </summary>
        Protected Overrides Sub HookEvents(ByVal ctl As PictureBox)
            AddHandler ctl.Click, Sub(s, e) RaiseEvent Click(s, e)
            AddHandler ctl.MouseDown, Sub(s, e) RaiseEvent MouseDown(s, e)
            AddHandler ctl.MouseMove, Sub(s, e) RaiseEvent MouseMove(s, e)
            AddHandler ctl.MouseUp, Sub(s, e) RaiseEvent MouseUp(s, e)
        End Sub
    End Class

    Public Class ToolStripMenuItemArray
        Inherits BaseControlArray(Of ToolStripMenuItem)

        Public Event Click As EventHandler

        Public Sub New(ByVal container As IContainer)
            MyBase.New(container)
        End Sub

        Protected Overrides Sub HookEvents(ByVal ctl As ToolStripMenuItem)
            AddHandler ctl.Click, Sub(s, e) RaiseEvent Click(s, e)
        End Sub
    End Class

    Public Class LabelArray
        Inherits BaseControlArray(Of Label)

        Public Sub New(ByVal container As IContainer)
            MyBase.New(container)
        End Sub

        ''' <summary>
        ''' No events are forwarded, so this array raises none. The library's LabelArray raises the
        ''' Label events, such as Click.
        ''' </summary>
        Protected Overrides Sub HookEvents(ByVal ctl As Label)
        End Sub
    End Class

End Namespace
