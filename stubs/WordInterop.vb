' Stand-in for Microsoft Word's automation library (Microsoft.Office.Interop.Word), which is not
' available here. It holds only what frmSpellCheck and AFPvwr_SpellCheckPage_NEW call: creating
' the application (New, or CreateObject("Word.Application") through the ProgId), CheckSpelling and
' Quit. Words are checked against the system word list (/usr/share/dict/words) when there is one,
' and against a short list of common English words.
Namespace Global.Microsoft.Office.Interop.Word

    <System.Runtime.InteropServices.ProgId("Word.Application")>
    Public Class Application

        Private Shared m_Words As HashSet(Of String)

        Private Shared ReadOnly m_CommonWords() As String = Split(
            "a about above after again against all am an and any are as at be because been before being below between both but by " &
            "can could did do does doing down during each few for from further had has have having he her here hers herself him " &
            "himself his how i if in into is it its itself just me more most my myself no nor not now of off on once only or other " &
            "our ours ourselves out over own same she should so some such than that the their theirs them themselves then there " &
            "these they this those through to too under until up very was we were what when where which while who whom why will " &
            "with would you your yours yourself yourselves " &
            "account address amount balance bank bill call card change check customer date day dear document due each email end " &
            "file first form hello information invoice item last letter line mail month name new next note number order page " &
            "paid pay payment period phone please print printed report service statement sum thank thanks time total type value " &
            "world year yes", " ")

        Public Sub New()
            If m_Words Is Nothing Then
                m_Words = New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
                m_Words.UnionWith(m_CommonWords)
                If System.IO.File.Exists("/usr/share/dict/words") Then
                    m_Words.UnionWith(System.IO.File.ReadAllLines("/usr/share/dict/words"))
                End If
            End If
        End Sub

        ''' <summary>True when the word is spelled right, as Word's Application.CheckSpelling.</summary>
        Public Function CheckSpelling(ByVal Word As String, Optional ByVal CustomDictionary As Object = Nothing, Optional ByVal IgnoreUppercase As Object = Nothing, Optional ByVal MainDictionary As Object = Nothing) As Boolean
            If IgnoreUppercase IsNot Nothing AndAlso CBool(IgnoreUppercase) AndAlso Word = UCase(Word) Then Return True
            Return m_Words.Contains(Word)
        End Function

        Public Sub Quit(Optional ByVal SaveChanges As Object = Nothing, Optional ByVal OriginalFormat As Object = Nothing, Optional ByVal RouteDocument As Object = Nothing)
        End Sub

    End Class

End Namespace
