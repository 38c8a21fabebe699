<Assembly: Xunit.CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Shared helpers for the designer's tests.
''' </summary>
Public Module TestUtil

    ''' <summary>The program's folder (AppPath without the trailing separator).</summary>
    Public Function AppDir() As String
        Return teltarix.common.CommonModule.AppPath().TrimEnd("\"c)
    End Function

    ''' <summary>
    ''' Runs body on the calling thread while a timer closes every form that opens, recording
    ''' each one (type name and title) before it closes. onForm may act on a form first.
    ''' </summary>
    Public Function WithFormCloser(ByVal body As Action, Optional ByVal onForm As Action(Of Form) = Nothing) As List(Of String)
        Dim seen As New List(Of String)
        Dim handled As New HashSet(Of Form)
        Using t As New Timer()
            t.Interval = 200
            AddHandler t.Tick,
                Sub()
                    For Each f As Form In Application.OpenForms.Cast(Of Form)().ToList()
                        If Not f.Visible Then Continue For
                        If handled.Add(f) Then
                            Dim msg = f.GetType().GetField("msgbox_text", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance)
                            seen.Add(f.GetType().Name & ":" & f.Text & If(msg IsNot Nothing, ":" & CStr(msg.GetValue(f)), ""))
                            If onForm IsNot Nothing Then onForm(f)
                        End If
                        f.Close()
                    Next
                End Sub
            t.Start()
            body()
            t.Stop()
        End Using
        Return seen
    End Function

End Module
