''' <summary>
''' Holds a few public numeric and text fields, and nests four value-type wrappers that each keep
''' one String, Double or DateTime behind a Friend Value property. Code outside the assembly builds
''' and reads the wrappers only through their widening CType operators, so a String, Integer or
''' DateTime can be assigned straight to a wrapper and back. Each wrapper defines equality through
''' Equals, ordering through &lt; and &gt;, and, for the numeric and date kinds, arithmetic whose
''' results come back as plain Integer, DateTime or Double rather than as the wrapper. PresTime also
''' parses compact time text, either from a String or from a PresAlpha whose own conversion has
''' already trimmed it.
''' </summary>
Public Class Pres_StateMachine
    Public s_Bin As Double
    Public s_BottomMargin As Double
    Public s_Break As Double
    Public s_Copies As Double
    Public s_CurrentColor As String = ""
    Public s_CurrRecord As Double

    '3 - Alpha definition
    Public Structure PresAlpha

        ''' <summary>
        ''' A default PresAlpha holds Nothing here; ToString and GetHashCode map that to "" so both
        ''' still work on an unset value.
        ''' </summary>
        Private _value As String
        Private _defLen As Int32

        ''' <summary>
        ''' Friend, so code outside this assembly can only set or read the text through the String
        ''' conversions below.
        ''' </summary>
        Friend Property Value() As String
            Get
                Return _value
            End Get
            Set(ByVal value As String)
                _value = value
            End Set
        End Property

        ''' <summary>
        ''' Compares with the Visual Basic string = operator, which treats Nothing and "" as equal
        ''' and follows the project's Option Compare setting; a default PresAlpha therefore equals
        ''' one converted from "   ".
        ''' </summary>
        Public Overrides Function Equals(ByVal obj As Object) As Boolean
            If Not TypeOf obj Is PresAlpha Then Return False
            Dim rhs As PresAlpha = CType(obj, PresAlpha)
            Return (rhs.Value = Me.Value)
        End Function

        Public Overrides Function GetHashCode() As Integer
            Return If(Me.Value, "").GetHashCode
        End Function

        Public Overrides Function ToString() As String
            Return If(Me.Value, "")
        End Function

        'Define the rules for equality and other binary operators
        Public Shared Operator =(ByVal s1 As PresAlpha, ByVal s2 As PresAlpha) As Boolean
            ' = and <> delegate to Equals, so they share its rule that Nothing equals empty text.
            Return s1.Equals(s2)
        End Operator

        Public Shared Operator <>(ByVal s1 As PresAlpha, ByVal s2 As PresAlpha) As Boolean
            Return Not s1.Equals(s2)
        End Operator

        Public Shared Operator <(ByVal s1 As PresAlpha, ByVal s2 As PresAlpha) As Boolean
            ' < and > use the same Visual Basic string comparison as Equals.
            Return (s1.Value < s2.Value)
        End Operator

        Public Shared Operator >(ByVal s1 As PresAlpha, ByVal s2 As PresAlpha) As Boolean
            Return (s1.Value > s2.Value)
        End Operator

        'Implicit Conversions
        Public Shared Widening Operator CType(ByVal s As PresAlpha) As String
            ' Returns the stored text as it is, which is Nothing for a default PresAlpha.
            Return s.Value
        End Operator

        ''' <summary>
        ''' Leading and trailing spaces are removed on the way in: " AB " is stored as "AB". Lengths
        ''' measured later, as in the PresTime conversion, therefore see the trimmed text.
        ''' </summary>
        Public Shared Widening Operator CType(ByVal s As String) As PresAlpha
            Dim newS As String
            newS = Trim(s)
            Return New PresAlpha With {.Value = newS}
        End Operator

    End Structure

    Public Structure PresNumeric

        Private _value As Double

        Friend Property Value() As Double
            Get
                Return _value
            End Get
            Set(ByVal value As Double)
                ' Only positive infinity is greater than Double.MaxValue, so setting it throws
                ' OverflowException; every finite value and NaN is stored.
                If value > Double.MaxValue Then
                    Throw New OverflowException("Value must be <= Double.MaxValue")
                End If
                _value = value
            End Set
        End Property

        ''' <summary>
        ''' Equality is exact Double equality, so values that differ only by rounding noise are not
        ''' equal.
        ''' </summary>
        Public Overrides Function Equals(ByVal obj As Object) As Boolean
            If Not TypeOf obj Is PresNumeric Then Return False
            Dim rhs As PresNumeric = CType(obj, PresNumeric)
            Return (rhs.Value = Me.Value)
        End Function

        Public Overrides Function GetHashCode() As Integer
            Return Me.Value.GetHashCode()
        End Function

        Public Overrides Function ToString() As String
            Return Me.Value.ToString()
        End Function

        'Define the rules for equality and other binary operators
        Public Shared Operator =(ByVal s1 As PresNumeric, ByVal s2 As PresNumeric) As Boolean
            Return s1.Equals(s2)
        End Operator

        Public Shared Operator <>(ByVal s1 As PresNumeric, ByVal s2 As PresNumeric) As Boolean
            Return Not s1.Equals(s2)
        End Operator

        Public Shared Operator <(ByVal s1 As PresNumeric, ByVal s2 As PresNumeric) As Boolean
            Return (s1.Value < s2.Value)
        End Operator

        Public Shared Operator >(ByVal s1 As PresNumeric, ByVal s2 As PresNumeric) As Boolean
            Return (s1.Value > s2.Value)
        End Operator

        'Arithmetic operators
        Public Shared Operator +(ByVal s1 As PresNumeric, ByVal s2 As PresNumeric) As Integer
            ' The sum and difference come back as Integer, not PresNumeric. The Double result is
            ' rounded half to even, so 1.5 + 1.0 = 2.5 gives 2, and a result outside the Int32
            ' range throws OverflowException.
            Return (CType(s1.Value + s2.Value, Integer))
        End Operator

        Public Shared Operator -(ByVal s1 As PresNumeric, ByVal s2 As PresNumeric) As Integer
            Return (CType(s1.Value - s2.Value, Integer))
        End Operator

        'Implicit Conversions
        Public Shared Widening Operator CType(ByVal s As PresNumeric) As Integer
            ' Converting to Integer rounds the same way, with 3.5 giving 4 and 2.5 giving 2, drops
            ' the fraction and throws OverflowException beyond the Int32 range.
            Return CType(s.Value, Integer)
        End Operator

        Public Shared Widening Operator CType(ByVal s As Integer) As PresNumeric
            ' Every Integer converts exactly, since a Double holds all Int32 values.
            Return New PresNumeric With {.Value = s}
        End Operator

    End Structure

    Public Structure PresDate

        Private _value As DateTime

        Friend Property Value() As DateTime
            Get
                Return _value
            End Get
            Set(ByVal value As DateTime)
                If value > DateTime.MaxValue Then
                    Throw New OverflowException("Value must be <= DateTime.MaxValue")
                End If
                _value = value
            End Set
        End Property

        Public Overrides Function Equals(ByVal obj As Object) As Boolean
            If Not TypeOf obj Is PresDate Then Return False
            Dim rhs As PresDate = CType(obj, PresDate)
            Return (rhs.Value = Me.Value)
        End Function

        Public Overrides Function GetHashCode() As Integer
            Return Me.Value.GetHashCode()
        End Function

        Public Overrides Function ToString() As String
            Return Me.Value.ToString()
        End Function

        'Define the rules for equality and other binary operators
        Public Shared Operator =(ByVal s1 As PresDate, ByVal s2 As PresDate) As Boolean
            Return s1.Equals(s2)
        End Operator

        Public Shared Operator <>(ByVal s1 As PresDate, ByVal s2 As PresDate) As Boolean
            Return Not s1.Equals(s2)
        End Operator

        Public Shared Operator <(ByVal s1 As PresDate, ByVal s2 As PresDate) As Boolean
            Return (s1.Value < s2.Value)
        End Operator

        Public Shared Operator >(ByVal s1 As PresDate, ByVal s2 As PresDate) As Boolean
            Return (s1.Value > s2.Value)
        End Operator

        'Arithmetic
        Public Shared Operator +(ByVal s1 As PresDate, ByVal s2 As Double) As DateTime
            ' Adds s2 as days, fractions included: 0.5 adds 12 hours. The result is a DateTime,
            ' and AddDays throws ArgumentOutOfRangeException if it leaves the DateTime range.
            Return (s1.Value.AddDays(s2))
        End Operator

        Public Shared Operator -(ByVal s1 As PresDate, ByVal s2 As Double) As DateTime
            ' Subtracts by adding the negated day count, so the same fractional and range rules
            ' apply.
            Return (s1.Value.AddDays(s2 * -1))
        End Operator

        ''' <summary>
        ''' Gives the difference in days with fractions kept: values 36 hours apart give 1.5, and
        ''' the result is negative when s1 is earlier.
        ''' </summary>
        Public Shared Operator -(ByVal s1 As PresDate, ByVal s2 As PresDate) As Double
            Dim days As TimeSpan
            days = s1.Value.Subtract(s2.Value)
            Return (days.TotalDays)
        End Operator

        'Implicit Conversions
        Public Shared Widening Operator CType(ByVal s As PresDate) As DateTime
            Return s.Value
        End Operator

        Public Shared Widening Operator CType(ByVal s As DateTime) As PresDate
            Return New PresDate With {.Value = s}
        End Operator

    End Structure

    Public Structure PresTime

        Private _value As DateTime

        Friend Property Value() As DateTime
            Get
                Return _value
            End Get
            Set(ByVal value As DateTime)
                If value > DateTime.MaxValue Then
                    Throw New OverflowException("Value must be <= DateTime.MaxValue")
                End If
                _value = value
            End Set
        End Property

        Public Overrides Function Equals(ByVal obj As Object) As Boolean
            If Not TypeOf obj Is PresTime Then Return False
            Dim rhs As PresTime = CType(obj, PresTime)
            Return (rhs.Value = Me.Value)
        End Function

        Public Overrides Function GetHashCode() As Integer
            Return Me.Value.GetHashCode()
        End Function

        Public Overrides Function ToString() As String
            Return Me.Value.ToString()
        End Function

        'Define the rules for equality and other binary operators
        Public Shared Operator =(ByVal s1 As PresTime, ByVal s2 As PresTime) As Boolean
            Return s1.Equals(s2)
        End Operator

        Public Shared Operator <>(ByVal s1 As PresTime, ByVal s2 As PresTime) As Boolean
            Return Not s1.Equals(s2)
        End Operator

        Public Shared Operator <(ByVal s1 As PresTime, ByVal s2 As PresTime) As Boolean
            Return (s1.Value < s2.Value)
        End Operator

        Public Shared Operator >(ByVal s1 As PresTime, ByVal s2 As PresTime) As Boolean
            Return (s1.Value > s2.Value)
        End Operator

        'Arithmetic
        Public Shared Operator +(ByVal s1 As PresTime, ByVal s2 As Double) As DateTime
            ' As with PresDate, the Double operand counts days, not seconds: adding 1 moves the
            ' time by 24 hours.
            Return (s1.Value.AddDays(s2))
        End Operator

        Public Shared Operator -(ByVal s1 As PresTime, ByVal s2 As Double) As DateTime
            Return (s1.Value.AddDays(s2 * -1))
        End Operator

        ''' <summary>
        ''' Unlike PresDate, the difference between two times is in seconds: values 90 seconds apart
        ''' give 90.0.
        ''' </summary>
        Public Shared Operator -(ByVal s1 As PresTime, ByVal s2 As PresTime) As Double
            Dim days As TimeSpan
            days = s1.Value.Subtract(s2.Value)
            Return (days.TotalSeconds)
        End Operator

        'Implicit Conversions
        Public Shared Widening Operator CType(ByVal s As PresTime) As DateTime
            Return s.Value
        End Operator

        Public Shared Widening Operator CType(ByVal s As DateTime) As PresTime
            Return New PresTime With {.Value = s}
        End Operator

        ''' <summary>
        ''' Only strings 5 to 8 characters long are accepted. Any other length returns Nothing,
        ''' which for a structure is the default PresTime whose Value is DateTime.MinValue. Strings
        ''' of 5 or 6 characters are read as HMMSS or HHMMSS; for 7 or 8 the stored time comes from
        ''' CType(s, DateTime), which follows the current culture and throws InvalidCastException on
        ''' text it cannot read.
        ''' </summary>
        Public Shared Widening Operator CType(ByVal s As String) As PresTime
            Dim h As Integer
            Dim m As Integer
            Dim sec As Integer
            Select Case Len(s)
                ' Five characters are read as HMMSS: "93015" gives 9 h 30 m 15 s.
                Case 5
                    h = Val(Mid(s, 1, 1))
                    m = Val(Mid(s, 2, 2))
                    sec = Val(Mid(s, 4, 2))
                ' Six characters are read as HHMMSS: "143005" gives 14 h 30 m 5 s.
                Case 6
                    h = Val(Mid(s, 1, 2))
                    m = Val(Mid(s, 3, 2))
                    sec = Val(Mid(s, 5, 2))
                ' Seven and eight characters skip one separator after each field, as in "9:30:15"
                ' or "14:30:05".
                Case 7
                    h = Val(Mid(s, 1, 1))
                    m = Val(Mid(s, 3, 2))
                    sec = Val(Mid(s, 6, 2))
                Case 8
                    h = Val(Mid(s, 1, 2))
                    m = Val(Mid(s, 4, 2))
                    sec = Val(Mid(s, 7, 2))
                Case Else
                    Return Nothing
            End Select
            ' The short forms take the date part of DateTime.MinValue. Val turns non-numeric text
            ' into 0, but a field out of range, such as "250000", makes New DateTime throw
            ' ArgumentOutOfRangeException.
            If Len(s) < 7 Then Return New PresTime With {.Value = New DateTime(1, 1, 1, h, m, sec)}
            Return New PresTime With {.Value = CType(s, DateTime)}
        End Operator

        ''' <summary>
        ''' Uses the same layouts as the String conversion. CStr(s) goes through PresAlpha's
        ''' widening to String, so the length is that of the already trimmed text, and an unset
        ''' PresAlpha has length 0 and yields the default PresTime.
        ''' </summary>
        Public Shared Widening Operator CType(ByVal s As PresAlpha) As PresTime
            Dim h As Integer
            Dim m As Integer
            Dim sec As Integer
            Select Case Len(CStr(s))
                Case 5
                    h = Val(Mid(s, 1, 1))
                    m = Val(Mid(s, 2, 2))
                    sec = Val(Mid(s, 4, 2))
                Case 6
                    h = Val(Mid(s, 1, 2))
                    m = Val(Mid(s, 3, 2))
                    sec = Val(Mid(s, 5, 2))
                Case 7
                    h = Val(Mid(s, 1, 1))
                    m = Val(Mid(s, 3, 2))
                    sec = Val(Mid(s, 6, 2))
                Case 8
                    h = Val(Mid(s, 1, 2))
                    m = Val(Mid(s, 4, 2))
                    sec = Val(Mid(s, 7, 2))
                Case Else
                    Return Nothing
            End Select
            If Len(CStr(s)) < 7 Then Return New PresTime With {.Value = New DateTime(1, 1, 1, h, m, sec)}
            Return New PresTime With {.Value = CType(CStr(s), DateTime)}
        End Operator

    End Structure

End Class
