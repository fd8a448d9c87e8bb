''' <summary>
''' Exception type whose four constructors, including the serialization one, pass their arguments
''' straight to the matching base Exception constructor.
''' </summary>
Class modFileAPIException
	Inherits Exception

	Public Sub New()
		MyBase.New()
	End Sub

	Public Sub New(ByVal message As String)
		MyBase.New(message)
	End Sub

	Public Sub New(ByVal message As String, ByVal inner As Exception)
		MyBase.New(message, inner)
	End Sub

	Public Sub New(ByVal info As System.Runtime.Serialization.SerializationInfo, ByVal context As System.Runtime.Serialization.StreamingContext)
		MyBase.New(info, context)
	End Sub

End Class
