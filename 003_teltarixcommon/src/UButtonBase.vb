' A Windows Forms button that takes its colours, border, alignment and font from a style entry
' looked up under "all", "button" and its StyleClass. Setting StyleClass restyles at once only
' when the top-level UForm reports IsInitialized; before that, styling waits until something calls
' ApplyStyle through IDynamicStyle. Each recognised key either sets its property or resets it to a
' fixed default, so switching class does not carry over the previous class's settings.
Imports teltarix.table
Imports teltarix.common.Style
Imports System.Windows.Forms
Public Class UButtonBase
    Inherits Button
    Implements IDynamicStyle
    Implements UTabControlBase.ISelectable
    ''' <summary>
    ''' ControlStyles.Selectable decides whether the button can take focus.
    ''' </summary>
    Public Sub SetSelectable(ByVal selectable As Boolean)
        Me.SetStyle(ControlStyles.Selectable, selectable)
    End Sub
    Private _StyleClass As String = Nothing
    Public Property StyleClass() As String
        Get
            Return _StyleClass
        End Get
        Set(ByVal value As String)
            _StyleClass = value
            If TypeOf (Me.TopLevelControl) Is UForm _
                AndAlso DirectCast(Me.TopLevelControl, UForm).IsInitialized Then
                ApplyStyle()
            End If
        End Set
    End Property
    Public Sub ApplyStyle() Implements IDynamicStyle.ApplyStyle
        ' StyleClass may still be Nothing here if it was never set.
        _applyStyle_aux(MStyle.GetEntry("all", "button", StyleClass))
    End Sub
    Private Sub _applyStyle_aux(ByVal entry As Hashtable)
        If MStyle.HasSetting(entry, "forecolor") Then
            Me.ForeColor = MStyle.ToColor(entry("forecolor"))
        Else
            Me.ForeColor = SystemColors.ControlText
        End If
        If MStyle.HasSetting(entry, "backcolor") Then
            Me.BackColor = MStyle.ToColor(entry("backcolor"))
        Else
            Me.BackColor = SystemColors.Control
        End If
        If MStyle.HasSetting(entry, "borderstyle") Then
            ' A borderstyle value other than "3d", "flat" or "none" leaves FlatStyle and
            ' BorderSize as they were.
            Select Case entry("borderstyle")
                Case "3d"
                    Me.FlatStyle = FlatStyle.Standard
                Case "flat"
                    Me.FlatStyle = FlatStyle.Flat
                    Me.FlatAppearance.BorderSize = 1
                Case "none"
                    Me.FlatStyle = FlatStyle.Flat
                    Me.FlatAppearance.BorderSize = 0
            End Select
        Else
            Me.FlatStyle = FlatStyle.Standard
            Me.FlatAppearance.BorderSize = 1
        End If
        ' Border, mouse-over and mouse-down colours live on FlatAppearance, so they only show when
        ' FlatStyle is Flat; Color.Empty resets each one.
        If MStyle.HasSetting(entry, "bordercolor") Then
            Me.FlatAppearance.BorderColor = MStyle.ToColor(entry("bordercolor"))
        Else
            Me.FlatAppearance.BorderColor = Color.Empty
        End If
        If MStyle.HasSetting(entry, "mouseovercolor") Then
            Me.FlatAppearance.MouseOverBackColor = MStyle.ToColor(entry("mouseovercolor"))
        Else
            Me.FlatAppearance.MouseOverBackColor = Color.Empty
        End If
        If MStyle.HasSetting(entry, "mousedowncolor") Then
            Me.FlatAppearance.MouseDownBackColor = MStyle.ToColor(entry("mousedowncolor"))
        Else
            Me.FlatAppearance.MouseDownBackColor = Color.Empty
        End If
        If MStyle.HasSetting(entry, "align") Then
            Select Case entry("align")
                Case "left"
                    Me.TextAlign = ContentAlignment.MiddleLeft
                Case "right"
                    Me.TextAlign = ContentAlignment.MiddleRight
                Case "middle"
                    Me.TextAlign = ContentAlignment.MiddleCenter
            End Select
        Else
            Me.TextAlign = ContentAlignment.MiddleCenter
        End If
        ' Font is checked with ContainsKey rather than HasSetting, so any entry holding the key is
        ' passed to ToFont.
        If entry.ContainsKey("font") Then
            Me.Font = MStyle.ToFont(entry("font"))
        Else
            Me.Font = MStyle.CONTROL_FONT
        End If
    End Sub
End Class
