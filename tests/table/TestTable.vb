<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' A UTable in a shown form, with the protected input paths opened for the tests.
''' </summary>
Public Class TestTable
    Inherits UTable
    Implements IDisposable

    ''' <summary>
    ''' Host window for the table. Show displays it, and Dispose closes and disposes it.
    ''' </summary>
    Public Form As Form

    Public Sub New()
        StrictMouseLocation = False
        ' The fixed size and manual placement keep the field rectangles that At and Pixel depend
        ' on the same from run to run.
        Form = New Form With {.Width = 600, .Height = 320, .StartPosition = FormStartPosition.Manual}
        Dock = DockStyle.Fill
        Form.Controls.Add(Me)
    End Sub

    ''' <summary>
    ''' Fields no (caption, draggable), name, city (text), age (text), member (check).
    ''' </summary>
    Public Shared Function Create(ParamArray rows As Object()()) As TestTable
        ' Each l.Next() call places the next field in turn. Building inside RenderBlock holds back
        ' drawing until Show renders once with the caption, widths and every record in place.
        Dim t As New TestTable()
        Dim p As New CRecordProvider()
        Dim l As New CLayoutBuilder()
        p.AddField("no", New CCaptionFieldProvider("No", True), l.Next())
        p.AddField("name", New CTextFieldProvider("Name"), l.Next())
        p.AddField("city", New CTextFieldProvider("City"), l.Next())
        p.AddField("age", New CTextFieldProvider("Age"), l.Next())
        p.AddField("member", New CCheckFieldProvider("Member"), l.Next())
        Using t.RenderBlock()
            t.Content.SetRecordProvider(p)
            t.CreateCaption()
            ' Widths follow field order, from 40 for no to 60 for member.
            t.Cols.SetSize(40, 120, 100, 60, 60)
            For Each r As Object() In rows
                t.Add(r)
            Next
        End Using
        t.Show()
        Return t
    End Function

    Public Function Add(ByVal values As Object()) As CRecord
        Dim rec As CRecord = Content.AddRecord()
        Dim keys As String() = {"name", "city", "age", "member"}
        ' Math.Min drops extra values, and a shorter row leaves its later fields at their
        ' defaults, so the no field is never filled here.
        For i As Integer = 0 To Math.Min(values.Length, keys.Length) - 1
            rec.Fields(keys(i)).Value = values(i)
        Next
        Return rec
    End Function

    Public Shadows Sub Show()
        ' DoEvents lets the form and control handles process their show and focus messages before
        ' Render fills the render cache that At reads.
        Form.Show()
        Application.DoEvents()
        Focus()
        Application.DoEvents()
        Render()
    End Sub

    Public Function F(ByVal row As Integer, ByVal key As String) As CField
        Return Content.Records(row).Fields(key)
    End Function

    Public Function Values(ByVal key As String) As String
        ' String.Join writes a Nothing value as an empty element, as in ",Tokyo,Nara", and
        ' booleans appear as True or False.
        Return String.Join(",", Content.Records.Select(Function(r) CStr(r.Fields(key).Value)))
    End Function

    ''' <summary>
    ''' The centre of the field as drawn.
    ''' </summary>
    Public Function At(ByVal field As CField) As Point
        ' This relies on a render having already placed the field; the centre uses integer halves
        ' of the clip rectangle.
        Dim c As CRenderCache.CField = RenderCache.FindField(field)
        Return New Point(c.ClipRect.X + c.ClipRect.Width \ 2, c.ClipRect.Y + c.ClipRect.Height \ 2)
    End Function

    Public Sub Key(ByVal k As Keys)
        ' Dialog keys go first, as in the normal message order, and only keys left unhandled reach
        ' OnKeyDown.
        If Not ProcessDialogKey(k) Then OnKeyDown(New KeyEventArgs(k))
    End Sub

    Public Sub Type(ByVal ch As Char)
        OnKeyPress(New KeyPressEventArgs(ch))
    End Sub

    ''' <summary>
    ''' Each kind replays the event order of a real gesture: "up" also raises a click, "wheel" sends
    ''' one notch with delta -120, and "double" moves, presses, double-clicks and then releases.
    ''' </summary>
    Public Sub Mouse(ByVal kind As String, ByVal p As Point, Optional ByVal button As MouseButtons = MouseButtons.Left)
        Dim e As New MouseEventArgs(button, 1, p.X, p.Y, 0)
        Select Case kind
            Case "down" : OnMouseDown(e)
            Case "move" : OnMouseMove(e)
            Case "up" : OnMouseUp(e) : OnMouseClick(e)
            Case "click" : OnMouseDown(e) : OnMouseUp(e) : OnMouseClick(e)
            Case "wheel" : OnMouseWheel(New MouseEventArgs(button, 0, p.X, p.Y, -120))
            Case "double" : OnMouseMove(e) : OnMouseDown(e) : OnMouseDoubleClick(e) : OnMouseUp(e)
        End Select
    End Sub

    Public Shared Function Parse(ByVal text As String) As List(Of List(Of String))
        Return _ParseClipboard(text)
    End Function

    Public Shared Function Sanitize(ByVal text As String) As String
        Return _SanitizeClipboard(text)
    End Function

    Public Function Pixel(ByVal p As Point) As Color
        ' The back buffer is drawn onto a bitmap the size of the control, so a point outside it
        ' makes GetPixel throw.
        Using bmp As New Bitmap(Width, Height)
            Using g As Graphics = Graphics.FromImage(bmp)
                BackBuffer.Render(g)
            End Using
            Return bmp.GetPixel(p.X, p.Y)
        End Using
    End Function

    Public Shadows Sub Dispose() Implements IDisposable.Dispose
        ' Any open edit is finished before the form closes, and DoEvents then flushes the close
        ' messages before the next test.
        FinishEdit()
        Form.Close()
        Form.Dispose()
        Application.DoEvents()
    End Sub
End Class
