' A check box that acts as an inner input control. Its caption comes from the provider's schema
' relation, and Value maps any object onto Checked. A user toggle raises ValueChanged and then
' Validating, and the toggle is undone if a handler cancels. Two flags coordinate this: one blocks
' re-entry while the change is handled, and the other skips validation when the value is set
' through Value. Dialog keys go to ProcessDialogKey subscribers first, and styles come from a
' hashtable, with system defaults where a key is absent.
Imports System.ComponentModel
Imports System.Windows.Forms

'''----------------------------------------------------------------------------------
''' 	<summary>Check box implementation.</summary>
'''----------------------------------------------------------------------------------
'''	<remarks>
'''	</remarks>
'''----------------------------------------------------------------------------------
<System.ComponentModel.Browsable(False)> _
Public Class _innerCheck
  Inherits CheckBox
  Implements IInnerControl


  Public Sub New(ByVal provider As IInputProvider)
    MyBase.New()

    Me.AutoSize = True

    Dim p As CCheckInputProvider = provider
    ' The caption is taken from the provider's schema relation, so Schema() and its Relation must
    ' be set before construction.
    Text = provider.Schema().Relation.Caption
  End Sub

  '----------------------------------------------------------------------------------
  ' <summary>implements IInnerControl.</summary>
  '----------------------------------------------------------------------------------
  Private Event _ValueChanged As IInnerControl.ValueChangedEventHandler Implements IInnerControl.ValueChanged
  Private Event _Validating As IInnerControl.ValidatingEventHandler Implements IInnerControl.Validating
  Private Event _Fill As IInnerControl.FillEventHandler Implements IInnerControl.Fill
  Private Event _ProcessDialogKey As IInnerControl.ProcessDialogKeyEventHandler Implements IInnerControl.ProcessDialogKey
  Private Event _IsInputKey As IInnerControl.IsInputKeyEventHandler Implements IInnerControl.IsInputKey

  '----------------------------------------------------------------------------------
  ' <summary>implements IInnerControl.</summary>
  '----------------------------------------------------------------------------------
  Public Sub Load(ByVal provider As IInputProvider, ByVal selectTable As DataTable) Implements IInnerControl.Load

  End Sub

  '----------------------------------------------------------------------------------
  ' <summary>implements IInnerControl.</summary>
  '----------------------------------------------------------------------------------
  Public Sub ControlValidation(ByVal input As IInput, ByVal causeError As Boolean) Implements IInnerControl.ControlValidation

  End Sub

  ''' <summary>
  ''' Always reports itself as focusable, unlike controls that may decline focus.
  ''' </summary>
  Public Function Focusable() As Boolean Implements IInnerControl.Focusable
    Return True
  End Function

  ''' <summary>
  ''' Set for the duration of the CheckedChanged handler, so the revert it performs on cancel
  ''' returns at once instead of raising the events again.
  ''' </summary>
  Private _changed_flg As Boolean = False
  ''' <summary>
  ''' True only while the Value setter runs, so programmatic changes still raise ValueChanged but
  ''' skip validation.
  ''' </summary>
  Private _value_flg As Boolean = False

  '----------------------------------------------------------------------------------
  ' <summary>to override keys handling.</summary>
  '----------------------------------------------------------------------------------
  Protected Overrides Function ProcessDialogKey(ByVal keyData As System.Windows.Forms.Keys) As Boolean
    Dim handled As Boolean = False
    ' handled is read back after the event, so a subscriber that sets it to True consumes the key
    ' and base processing is skipped.
    RaiseEvent _ProcessDialogKey(Me, keyData, handled)

    If handled Then
      Return True
    Else
      Return MyBase.ProcessDialogKey(keyData)
    End If
  End Function

  '----------------------------------------------------------------------------------
  ' <summary>check the changes.</summary>
  '----------------------------------------------------------------------------------
  Private Sub _internalCheck_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.CheckedChanged
    Try
      If _changed_flg Then
        Return
      End If
      _changed_flg = True

      ' Raised before validation, so subscribers see the new state even if validation later undoes
      ' it.
      RaiseEvent _ValueChanged(Me)

      If Not _value_flg Then
        Dim cancelEvent As System.ComponentModel.CancelEventArgs = New System.ComponentModel.CancelEventArgs
        RaiseEvent _Validating(Me, cancelEvent)

        ' Flipping Checked back raises CheckedChanged again, but _changed_flg makes that nested
        ' call return, so no second ValueChanged or validation occurs.
        If cancelEvent.Cancel Then
          Checked = Not Checked
        End If
      End If
    Finally
      ' Reset in Finally so that an exception from a handler does not leave later changes
      ' permanently ignored.
      _changed_flg = False
    End Try
  End Sub

  '----------------------------------------------------------------------------------
  ' <summary>Get or set the current value of this component.</summary>
  '----------------------------------------------------------------------------------
  Public Overloads Property Value() As Object Implements IInnerControl.Value
    Get
      ' Returns a boxed Boolean, never Nothing.
      Return Checked
    End Get
    Set(ByVal value As Object)
      Try
        _value_flg = True

        ' Nothing gives False. Otherwise CBool converts, so "True" or 1 gives True and 0 gives
        ' False, while an unconvertible value throws, with the flag still cleared by Finally.
        If Not (value Is Nothing) AndAlso CBool(value) Then
          Checked = True
        Else
          Checked = False
        End If
      Finally
        _value_flg = False
      End Try
    End Set
  End Property
  '----------------------------------------------------------------------------------
  ' <summary> Apply the hash table style setting.</summary>
  '----------------------------------------------------------------------------------
  Public Sub ApplyStyle(ByVal entry As Hashtable) Implements IInnerControl.ApplyStyle

    ' Missing settings fall back to defaults, so applying an empty entry also clears any earlier
    ' style.
    If Style.MStyle.HasSetting(entry, "forecolor") Then
      Me.ForeColor = Style.MStyle.ToColor(CStr(entry.Item("forecolor")))
    Else
      Me.ForeColor = System.Drawing.SystemColors.ControlText
    End If

    If Style.MStyle.HasSetting(entry, "font") Then
      Me.Font = Style.MStyle.ToFont(CType(entry.Item("font"), Hashtable))
    Else
      Me.Font = Style.MStyle.CONTROL_FONT
    End If
  End Sub

  '----------------------------------------------------------------------------------
  ' <summary>to return control. </summary>
  '----------------------------------------------------------------------------------
  Public Function Control() As System.Windows.Forms.Control Implements IInnerControl.Control
    ' The check box is itself the hosted control.
    Return Me
  End Function


  '----------------------------------------------------------------------------------
  ' <summary>to handle exterior mouse click.</summary>
  '----------------------------------------------------------------------------------
  Public Sub ExteriorClicked() Implements IInnerControl.ExteriorClicked

  End Sub
End Class
