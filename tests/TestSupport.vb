Imports System.Threading

''' <summary>What several test classes share: a page of text built with clsAFP's builders, a
''' runner for WinForms jobs, which want a single-threaded apartment, and a closer of message boxes.</summary>
Module TestSupport

    Function TextPage(afp As clsAFP, pageName As String, pageText As String, Optional pageExtra As String = "", Optional pageDPI As Integer = 300) As String
        Return afp.AFP_BuildBPGstring(pageName, "", -1, -1) & afp.AFP_BuildBAGstring("") &
               afp.AFP_BuildPGDstring(pageDPI * 17 \ 2, pageDPI * 11, pageDPI, pageDPI) & afp.AFP_BuildEAGstring("") & pageExtra &
               afp.AFP_BuildBPTstring("") & afp.AFP_BuildPTXstring_Text_RGB(1, pageText, 300, 300, 0, True, False, False) &
               afp.AFP_BuildEPTstring("") & afp.AFP_BuildEPGstring(pageName)
    End Function

    Sub RunSTA(body As Action)
        Dim err As Exception = Nothing
        Dim t As New Thread(Sub()
                                Try
                                    body()
                                Catch ex As Exception
                                    err = ex
                                End Try
                            End Sub)
        t.SetApartmentState(ApartmentState.STA)
        t.Start()
        t.Join()
        If err IsNot Nothing Then Throw New Exception("job failed", err)
    End Sub

    ' A job that ends with a message box: a timer closes it so the test goes on. boxShown keeps
    ' the title of the box it closed.
    Friend boxShown As String
    Sub CloseMessageBoxes()
        Dim tmr As New Windows.Forms.Timer With {.Interval = 300}
        AddHandler tmr.Tick, Sub()
                                 For Each frm As Windows.Forms.Form In Windows.Forms.Application.OpenForms.Cast(Of Windows.Forms.Form).ToList()
                                     If frm.GetType().Name.Contains("MessageBox") Then boxShown = frm.Text : frm.Close() : tmr.Stop()
                                 Next
                             End Sub
        tmr.Start()
    End Sub

End Module
