Imports System.Drawing

''' <summary>
''' A push button cell. It shows its value, else its default value, else its caption, with an
''' optional image. A left click (or the space key) on an editable button raises the field's
''' ButtonClick and the table's FieldButtonClick.
''' </summary>
Public Class CButtonFieldProvider
    Inherits CFieldProvider

    Private _DefaultValue As String
    Private _Image As Image

    Public Sub New()
        Me.New(Nothing)
    End Sub

    ''' <summary>
    ''' This resolves to the three-argument constructor, with image left at its default of Nothing.
    ''' </summary>
    Public Sub New(ByVal caption As String)
        Me.New(caption, Nothing)
    End Sub

    Public Sub New(Optional ByVal caption As String = Nothing, Optional ByVal defaultValue As String = Nothing, Optional ByVal image As Image = Nothing)
        MyBase.New(caption)
        _DefaultValue = defaultValue
        _Image = image
    End Sub

    ''' <summary>
    ''' Each field built from this provider gets both handlers, so a mouse click and the space key
    ''' end in the same push.
    ''' </summary>
    Public Overrides Sub FieldInitialize(ByVal field As CField)
        AddHandler field.Click, AddressOf _Click
        AddHandler field.KeyPress, AddressOf _KeyPress
    End Sub

    Public Overrides Function UndoEnabled() As Boolean
        Return False
    End Function

    Protected Function buttonText(ByVal field As CField) As String
        ' The value takes precedence, then the default value, then the caption. Example: with no
        ' value and a default of "OK", the button shows "OK".
        If field.Value IsNot Nothing Then Return formatValue(field.Value)
        If _DefaultValue IsNot Nothing Then Return _DefaultValue
        Return Me.Caption
    End Function

    Protected Overrides Sub renderForeground(ByVal g As Graphics, ByVal field As CField, ByVal s As CDynamicSetting, ByVal rect As Rectangle, ByVal alter As Boolean)
        ' The pressed look is drawn only while this field is the table's mouse-down field and the
        ' left button is still held, read from Control.MouseButtons at paint time.
        Dim down As Boolean = field.Table.MouseDownField Is field AndAlso (System.Windows.Forms.Control.MouseButtons And System.Windows.Forms.MouseButtons.Left) <> 0
        ' The same image goes in both image arguments, so the pressed and normal looks share it.
        renderButton(g, down, buttonText(field), _Image, _Image, s, rect)
    End Sub

    Public Overrides Function GetAdjustSize(ByVal g As Graphics, ByVal field As CField, ByVal colFix As Boolean) As Size
        Dim s As CDynamicSetting = field.DynamicSetting
        Dim sz As Size = g.MeasureString(If(buttonText(field), ""), s.Font).ToSize
        ' Example: text that measures 40×15 with a 16×16 image gives a width of 40+12+16=68 and a
        ' height of max(15,16)+8=24.
        Dim w As Integer = sz.Width + 12
        If _Image IsNot Nothing Then w += _Image.Width
        Return New Size(w, Math.Max(sz.Height, If(_Image Is Nothing, 0, _Image.Height)) + 8)
    End Function

    Private Sub _Click(ByVal field As CField, ByVal location As Point, ByVal e As System.Windows.Forms.MouseEventArgs)
        ' Only a left click pushes the button; other buttons are ignored.
        If e.Button = System.Windows.Forms.MouseButtons.Left Then push(field)
    End Sub

    Private Sub _KeyPress(ByVal field As CField, ByVal e As System.Windows.Forms.KeyPressEventArgs)
        If e.KeyChar = " "c Then push(field)
    End Sub

    Private Sub push(ByVal field As CField)
        ' Any Editable result other than ALLOW makes the push do nothing, so a read-only button
        ' raises no event.
        If field.Editable() = EAllow.ALLOW Then
            field.Table.raiseFieldButtonClick(field)
        End If
    End Sub
End Class
