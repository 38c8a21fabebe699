Imports System.ComponentModel

''' <summary>
''' The in-place text editor. Enter, Tab, Up and Down (and Left or Right at either end of the text)
''' leave it in that direction; Escape closes it without committing.
''' </summary>
Public Class CTextBoxEditor
    Inherits TextBox
    Implements IEditor

    Public Event EditorLeave(ByVal sender As Object, ByVal direction As String) Implements IEditor.Leave
    Public Event EditorValueChanged(ByVal sender As Object) Implements IEditor.ValueChanged

    Private _Table As UTable

    Public Sub New()
        Me.BorderStyle = System.Windows.Forms.BorderStyle.None
        Me.AutoSize = False
    End Sub

    Public Sub Initialize(ByVal field As CField) Implements IEditor.Initialize
        _Table = field.Table
        Dim s As CDynamicSetting = field.DynamicSetting
        Me.Font = s.Font
        Me.ForeColor = s.ForeColor
        Me.BackColor = s.BackColor
        Me.ImeMode = field.Desc.Provider.ImeMode
        Select Case s.HorizontalAlignment
            Case EHAlign.MIDDLE : Me.TextAlign = HorizontalAlignment.Center
            Case EHAlign.RIGHT : Me.TextAlign = HorizontalAlignment.Right
            Case Else : Me.TextAlign = HorizontalAlignment.Left
        End Select
    End Sub

    ''' <summary>
    ''' A typed key replaces the text; no key (NUL) keeps the value with the caret at the end.
    ''' </summary>
    Public Sub EditEnter(ByVal key As Char) Implements IEditor.EditEnter
        If key <> ControlChars.NullChar Then
            Me.Text = key.ToString
        End If
        Me.SelectionStart = Me.TextLength
        Me.SelectionLength = 0
    End Sub

    ''' <summary>
    ''' The table takes the focus back after this, which validates the editor when it holds the
    ''' focus. Without the focus it is validated here, as leaving it would: a handler that cancels
    ''' keeps the editor open, else the value is committed.
    ''' </summary>
    Public Sub EditLeave() Implements IEditor.EditLeave
        If Me.Focused Then Return
        Dim e As New CancelEventArgs()
        Me.OnValidating(e)
        If Not e.Cancel Then Me.OnValidated(EventArgs.Empty)
    End Sub

    Public Property Value() As Object Implements IEditor.Value
        Get
            Return Me.Text
        End Get
        Set(ByVal v As Object)
            Me.Text = If(v Is Nothing, "", v.ToString)
        End Set
    End Property

    Public Function Control() As Control Implements IEditor.Control
        Return Me
    End Function

    Public Function Focusable() As Boolean Implements IEditor.Focusable
        Return Me.Enabled
    End Function

    Public Sub ApplyStyle(ByVal entry As Hashtable) Implements IEditor.ApplyStyle
    End Sub

    Public Sub DropDown() Implements IEditor.DropDown
    End Sub

    Public Sub ExteriorClicked() Implements IEditor.ExteriorClicked
    End Sub

    Protected Overrides Sub OnTextChanged(ByVal e As EventArgs)
        MyBase.OnTextChanged(e)
        RaiseEvent EditorValueChanged(Me)
    End Sub

    Protected Overrides Function IsInputKey(ByVal keyData As Keys) As Boolean
        Select Case keyData And Keys.KeyCode
            Case Keys.Enter, Keys.Tab, Keys.Escape, Keys.Up, Keys.Down, Keys.Left, Keys.Right
                Return True
        End Select
        Return MyBase.IsInputKey(keyData)
    End Function

    Protected Overrides Function ProcessDialogKey(ByVal keyData As Keys) As Boolean
        If Me.processEditKey(keyData) Then Return True
        Return MyBase.ProcessDialogKey(keyData)
    End Function

    Protected Overrides Sub OnKeyDown(ByVal e As KeyEventArgs)
        If Me.processEditKey(e.KeyData) Then
            e.Handled = True
            e.SuppressKeyPress = True
            Return
        End If
        MyBase.OnKeyDown(e)
    End Sub

    Private Function processEditKey(ByVal keyData As Keys) As Boolean
        Dim direction As String = Nothing
        Select Case keyData
            Case Keys.Enter : direction = "ENTER"
            Case Keys.Shift Or Keys.Enter : direction = "ENTER_PREV"
            Case Keys.Tab : direction = "TAB"
            Case Keys.Shift Or Keys.Tab : direction = "TAB_PREV"
            Case Keys.Up : direction = "UP"
            Case Keys.Down : direction = "DOWN"
            Case Keys.Left
                If Me.SelectionStart = 0 AndAlso Me.SelectionLength = 0 Then direction = "LEFT"
            Case Keys.Right
                If Me.SelectionStart = Me.TextLength AndAlso Me.SelectionLength = 0 Then direction = "RIGHT"
            Case Keys.Escape
                If _Table IsNot Nothing Then
                    _Table.FinishEdit()
                    _Table.Focus()
                End If
                Return True
        End Select
        If direction Is Nothing Then Return False
        RaiseEvent EditorLeave(Me, direction)
        Return True
    End Function
End Class
