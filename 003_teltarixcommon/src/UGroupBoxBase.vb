''' <summary>
''' A group box whose background color comes from the "groupbox" style entry for its StyleClass,
''' falling back to SystemColors.Control. A StyleClass change restyles immediately only once the
''' hosting UForm is initialized. Clicks on the box's own surface are forwarded to the form's
''' InvokeExteriorClicked, so the active input is told of a click outside it.
''' </summary>
Public Class UGroupBoxBase
    Inherits GroupBox
    Implements IDynamicStyle

    Private _StyleClass As String = Nothing
    Property StyleClass As String
        Get
            Return _StyleClass
        End Get
        Set(value As String)
            _StyleClass = value
            If TypeOf TopLevelControl Is UForm AndAlso CType(TopLevelControl, UForm).IsInitialized Then
                ApplyStyle()
            End If
        End Set
    End Property
    Sub ApplyStyle() Implements IDynamicStyle.ApplyStyle
        _applyStyle_aux(Style.MStyle.GetEntry("all", "groupbox", Me.StyleClass))
    End Sub
    Private Sub _applyStyle_aux(entry As Hashtable)
        If Style.MStyle.HasSetting(entry, "backcolor") Then
            Me.BackColor = Style.MStyle.ToColor(CStr(entry("backcolor")))
		Else
			Me.BackColor = SystemColors.Control
		End If
    End Sub

    Private Sub UGroupBox_Click(sender As Object, e As EventArgs) Handles Me.Click
        If TypeOf Me.TopLevelControl Is UForm Then
            CType(Me.TopLevelControl, UForm).InvokeExteriorClicked()
        End If
    End Sub
End Class
