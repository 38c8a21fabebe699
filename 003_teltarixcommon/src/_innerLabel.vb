' A read-only label cell for the inner-control contract. The constructor takes the display
' provider from a label input provider and uses it to set wrapping and alignment. Setting Value
' stores the raw object and shows it through that provider's formatting, and the resulting text
' change raises ValueChanged. Styles come from a hashtable, with system colours, a flat border and
' the shared control font as fallbacks. Clicks go to the top-level form, while the load,
' validation and exterior-click hooks do nothing.
Imports System.Collections
Imports System.Windows.Forms
Imports System.Drawing
Imports System.Data
Imports teltarix.table
Imports teltarix.common.Style

<System.ComponentModel.Browsable(False)> _
Public Class _innerLabel
    Inherits ULabel
    Implements IInnerControl

    ''' <summary>
    ''' Holds the unformatted object apart from Text, so the getter returns, for example, a number
    ''' rather than its formatted string.
    ''' </summary>
    Private _Value As Object = Nothing

    Private Event _Validating As IInnerControl.ValidatingEventHandler Implements IInnerControl.Validating
    Private Event _ValueChanged As IInnerControl.ValueChangedEventHandler Implements IInnerControl.ValueChanged
    Private Event _Fill As IInnerControl.FillEventHandler Implements IInnerControl.Fill
    Private Event _ProcessDialogKey As IInnerControl.ProcessDialogKeyEventHandler Implements IInnerControl.ProcessDialogKey
    Private Event _IsInputKey As IInnerControl.IsInputKeyEventHandler Implements IInnerControl.IsInputKey

    Private displayProvider As IInputProvider

    ''' <summary>
    ''' The cast requires a CLabelInputProvider. Multi-line schemas pin text to the top row so
    ''' wrapped lines start there, while single-line text is centred vertically. An HAlign outside
    ''' the three cases leaves TextAlign unchanged.
    ''' </summary>
    Public Sub New(ByVal provider As IInputProvider)
        Me.AutoSize = False
        displayProvider = CType(provider, CLabelInputProvider).DisplayProvider
        SetStyle(ControlStyles.SupportsTransparentBackColor, True)
        If displayProvider.Schema().Relation.MultiLine Then
            Me.TextWrap = True
            Select Case displayProvider.HAlign()
                Case MEnum.EHAlign.LEFT
                    Me.TextAlign = ContentAlignment.TopLeft
                Case MEnum.EHAlign.MIDDLE
                    Me.TextAlign = ContentAlignment.TopCenter
                Case MEnum.EHAlign.RIGHT
                    Me.TextAlign = ContentAlignment.TopRight
            End Select
        Else
            Me.TextWrap = False
            Select Case displayProvider.HAlign()
                Case MEnum.EHAlign.LEFT
                    Me.TextAlign = ContentAlignment.MiddleLeft
                Case MEnum.EHAlign.MIDDLE
                    Me.TextAlign = ContentAlignment.MiddleCenter
                Case MEnum.EHAlign.RIGHT
                    Me.TextAlign = ContentAlignment.MiddleRight
            End Select
        End If
    End Sub

    Public Sub Load(ByVal provider As IInputProvider, ByVal selectTable As DataTable) Implements IInnerControl.Load
    End Sub

    Public Sub ControlValidation(ByVal input As IInput, ByVal causeError As Boolean) Implements IInnerControl.ControlValidation
    End Sub

    ''' <summary>
    ''' Reports that the label cannot take focus.
    ''' </summary>
    Public Function Focusable() As Boolean Implements IInnerControl.Focusable
        Return False
    End Function

    Public Property Value() As Object Implements IInnerControl.Value
        Get
            Return _Value
        End Get
        Set(ByVal value As Object)
            ' The raw value is stored before Text changes, so ValueChanged handlers, raised from
            ' TextChanged, already read the new value.
            _Value = value
            Me.Text = displayProvider.FormatValue(value, Nothing)
        End Set
    End Property

    Private Sub _innerLabel_Click(ByVal sender As Object, ByVal e As EventArgs) Handles Me.Click
        ' The click is only forwarded when the top-level control is a UForm; otherwise it is
        ' ignored.
        If TypeOf Me.TopLevelControl Is UForm Then
            CType(Me.TopLevelControl, UForm).InvokeExteriorClicked()
        End If
    End Sub
    ''' <summary>
    ''' Change notification follows the displayed text, so any code that sets Text directly also
    ''' raises ValueChanged.
    ''' </summary>
    Private Sub _internalLabel_TextChanged(ByVal sender As Object, ByVal e As EventArgs) Handles Me.TextChanged
        RaiseEvent _ValueChanged(Me)
    End Sub

    Public Sub ApplyStyle(ByVal entry As Hashtable) Implements IInnerControl.ApplyStyle
        If MStyle.HasSetting(entry, "forecolor") Then
            Me.ForeColor = MStyle.ToColor(entry.Item("forecolor"))
        Else
            Me.ForeColor = System.Drawing.SystemColors.ControlText
        End If
        If MStyle.HasSetting(entry, "backcolor") Then
            Me.BackColor = MStyle.ToColor(entry.Item("backcolor"))
        Else
            Me.BackColor = System.Drawing.SystemColors.Control
        End If
        If MStyle.HasSetting(entry, "borderstyle") Then
            ' A borderstyle value other than the three listed keeps the current border.
            Select Case entry.Item("borderstyle")
                Case "3d"
                    Me.BorderStyle = Windows.Forms.BorderStyle.Fixed3D
                Case "flat"
                    Me.BorderStyle = Windows.Forms.BorderStyle.FixedSingle
                Case "none"
                    Me.BorderStyle = Windows.Forms.BorderStyle.None
            End Select
        Else
            Me.BorderStyle = Windows.Forms.BorderStyle.FixedSingle
        End If
        ' The font uses ContainsKey rather than HasSetting, so any present key, whatever its
        ' value, is passed to ToFont.
        If entry.ContainsKey("font") Then
            Me.Font = MStyle.ToFont(entry.Item("font"))
        Else
            Me.Font = MStyle.CONTROL_FONT
        End If
    End Sub

    Public Function Control() As System.Windows.Forms.Control Implements teltarix.common.IInnerControl.Control
        Return Me
    End Function

    Public Sub ExteriorClicked() Implements teltarix.common.IInnerControl.ExteriorClicked
    End Sub

End Class
