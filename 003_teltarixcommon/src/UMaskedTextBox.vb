' Masked text box that can host a drop-down. It exposes its text as a Value that is cut at the
' first unfilled mask position. Through IDropDownAttachable, a drop-down can read and set that
' value, move focus and take part in key handling. Two flags tell drop-down actions apart from
' user actions: _dropDownSetFocus skips select-all when the drop-down focuses the box, and
' _dropDownDecide stops a value set by the drop-down from being reported back as ValueChanged.
Imports System
Imports System.ComponentModel
Imports System.Windows.Forms
Imports System.Drawing

Public Class UMaskedTextBox
    Inherits MaskedTextBox
    Implements IDropDownAttachable

    Private Event DropDownIsInputKey As IDropDownAttachable.IsInputKeyEventHandler Implements IDropDownAttachable.IsInputKey
    Private Event DropDownProcessDialogKey As IDropDownAttachable.ProcessDialogKeyEventHandler Implements IDropDownAttachable.ProcessDialogKey
    Private Event DropDownValueChanged As IDropDownAttachable.ValueChangedEventHandler Implements IDropDownAttachable.ValueChanged

    Public AutoRegularizeValue As Boolean = True

    Public Overridable Property Value() As Object
        Get
            ' Without a mask the raw text is returned, even when it is empty; with a mask, empty
            ' text gives Nothing.
            If String.IsNullOrEmpty(Mask) Then
                Return MyBase.Text
            Else
                Dim v As String = MyBase.Text
                If String.IsNullOrEmpty(v) Then Return Nothing
                Dim i As Integer = 0
                ' The scan stops when either string ends or the text has a space where the mask
                ' has none. For example, mask "999-9999" with text "123-45  " stops at index 6 and
                ' gives "123-45".
                Do
                    If i = v.Length OrElse i = Mask.Length OrElse (v(i) = " " And Mask(i) <> " ") Then
                        Return v.Substring(0, i)
                    End If
                    i = i + 1
                Loop
            End If
        End Get
        Set(ByVal value As Object)
            MyBase.Text = value
        End Set
    End Property

    Public Overridable Sub RegularizeValue()
        ' Partial input counts as no input, so only a completed mask is kept.
        If Not MaskCompleted Then
            Text = ""
        End If
    End Sub

    Public Sub New()
        MyBase.New()
    End Sub

    Private Sub UMaskedTextBox_GotFocus(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.GotFocus
        ' When focus comes from the drop-down the selection is left as it is; otherwise the whole
        ' entry is selected.
        If Not _dropDownSetFocus Then
            SelectionStart = 0
            SelectionLength = If(String.IsNullOrEmpty(Mask), TextLength, Mask.Length)
        End If
    End Sub

    Private _dropDownDecide As Boolean = False
    Private Sub UMaskedTextBox_TextChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.TextChanged
        ' Changes made through DropDownDecide are not reported back to the drop-down; typed
        ' changes are.
        If Not _dropDownDecide Then
            RaiseEvent DropDownValueChanged()
        End If
    End Sub

    Private Sub UMaskedTextBox_Validating(ByVal sender As System.Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles Me.Validating
        If AutoRegularizeValue Then
            RegularizeValue()
        End If
    End Sub

    ''' <summary>
    ''' The button area is a strip on the right edge, as wide as the configured button width and as
    ''' tall as the client area.
    ''' </summary>
    Private Function ButtonRect() As System.Drawing.Rectangle Implements IDropDownAttachable.ButtonRect
        Return New Rectangle(ClientRectangle.Width - FrameworkSettings.MFrameworkSettings.DropDownButtonWidth, 0, FrameworkSettings.MFrameworkSettings.DropDownButtonWidth, ClientRectangle.Height)
    End Function

    Private Function Control() As System.Windows.Forms.Control Implements IDropDownAttachable.Control
        Return Me
    End Function

    Private _dropDownSetFocus As Boolean = False
    Private Sub SetFocus() Implements IDropDownAttachable.SetFocus
        _dropDownSetFocus = True
        Try
            Focus()
        Finally
            _dropDownSetFocus = False
        End Try
    End Sub

    Private Function DropDownValue() As Object Implements IDropDownAttachable.Value
        Return Value
    End Function

    Private Function KeyValue() As Object Implements IDropDownAttachable.KeyValue
        Return Value
    End Function

    ''' <summary>
    ''' Subclasses that override this receive the decide flag. The flag is cleared in Finally, so an
    ''' exception from the setter cannot leave ValueChanged suppressed.
    ''' </summary>
    Protected Overridable Sub DropDownDecide(ByVal v As Object, ByVal decide As Boolean)
        _dropDownDecide = True
        Try
            Value = v
        Finally
            _dropDownDecide = False
        End Try
    End Sub

    Private Sub SetValue(ByVal v As Object, ByVal decide As Boolean) Implements IDropDownAttachable.SetValue
        DropDownDecide(v, decide)
    End Sub

    Protected Overrides Function IsInputKey(ByVal keyData As System.Windows.Forms.Keys) As Boolean
        ' The base result goes to the drop-down listeners first and then to the _IsInputKey hook,
        ' which returns it unchanged by default.
        Dim result As Boolean = MyBase.IsInputKey(keyData)
        RaiseEvent DropDownIsInputKey(keyData, result)
        Return _IsInputKey(keyData, result)
    End Function

    Protected Overrides Function ProcessDialogKey(ByVal keyData As System.Windows.Forms.Keys) As Boolean
        Dim handled As Boolean = False
        ' Drop-down listeners are asked first, then the _ProcessDialogKey hook, then the base
        ' class; the first one that claims the key ends the chain.
        RaiseEvent DropDownProcessDialogKey(keyData, handled)
        If handled Then Return True
        If _ProcessDialogKey(keyData) Then Return True
        Return MyBase.ProcessDialogKey(keyData)
    End Function

    Protected Overridable Function _IsInputKey(ByVal keyData As System.Windows.Forms.Keys, ByVal defaultValue As Boolean) As Boolean
        Return defaultValue
    End Function

    Protected Overridable Function _ProcessDialogKey(ByVal keyData As System.Windows.Forms.Keys) As Boolean
        Return False
    End Function
End Class
