' A check box whose fore colour and font come from the "check" style entry for its StyleClass;
' other keys are ignored.
Imports teltarix.table
Imports teltarix.common.Style
Public Class UCheckBoxBase
    Inherits CheckBox
    Implements IDynamicStyle
    Implements UTabControlBase.ISelectable
    Private _StyleClass As String = Nothing
    Public Property StyleClass() As String
        Get
            Return _StyleClass
        End Get
        Set(ByVal value As String)
            ' As with the other styled controls, restyling happens here only once the top-level
            ' UForm is initialized.
            _StyleClass = value
            If TypeOf (Me.TopLevelControl) Is UForm _
                AndAlso DirectCast(Me.TopLevelControl, UForm).IsInitialized Then
                ApplyStyle()
            End If
        End Set
    End Property
    Public Sub ApplyStyle() Implements IDynamicStyle.ApplyStyle
        _applyStyle_aux(MStyle.GetEntry("all", "check", StyleClass))
    End Sub
    Private Sub _applyStyle_aux(ByVal entry As Hashtable)
        ' Missing keys reset to SystemColors.ControlText and MStyle.CONTROL_FONT, so a class
        ' change drops the earlier settings.
        If MStyle.HasSetting(entry, "forecolor") Then
            Me.ForeColor = MStyle.ToColor(entry("forecolor"))
        Else
            Me.ForeColor = SystemColors.ControlText
        End If
        If MStyle.HasSetting(entry, "font") Then
            Me.Font = MStyle.ToFont(entry("font"))
        Else
            Me.Font = MStyle.CONTROL_FONT
        End If
    End Sub
End Class
