' A combo box that opens its drop-down list each time it gains focus while AutoDropDown is true.
Imports System
Imports System.Windows.Forms
Public Class UComboBox
    Inherits ComboBox
    Public AutoDropDown As Boolean = False
    Private Sub UComboBox_GotFocus(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.GotFocus
        If AutoDropDown Then
            Me.DroppedDown = True
        End If
    End Sub
End Class
