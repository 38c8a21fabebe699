' Radio button whose fore color and font come from the style entry for the "radio" selector and
' its StyleClass. The style is applied again when StyleClass changes on an initialized UForm.
' DesignFontSize lets the designer preview a font size without changing the font at run time.
Imports System.ComponentModel
Imports System.Collections
Imports System.Drawing
Imports System.Windows.Forms
Imports teltarix.common.Style

Public Class URadioButtonBase
    Inherits RadioButton
    Implements IDynamicStyle
    Implements UTabControlBase.ISelectable

    Public Sub New()
        MyBase.New()
    End Sub

    'デザインタイムには評価しない。別のデフォルトスタイルを参照すればよいため。
    Private _StyleClass As String = Nothing
    Public Property StyleClass() As String
        Get
            Return _StyleClass
        End Get
        Set(ByVal value As String)
            _StyleClass = value
            If TypeOf TopLevelControl Is UForm AndAlso DirectCast(TopLevelControl, UForm).IsInitialized Then
                ApplyStyle()
            End If
        End Set
    End Property

    Protected Overridable Function DesignerFont() As System.Drawing.Font
        Return CONTROL_FONT
    End Function

    Private _DesignFontSize As Decimal = 0
    ''' <summary>
    ''' With a default of 0, the designer does not write out a size that was never set.
    ''' </summary>
    <DefaultValue(GetType([Decimal]), "0")> _
    Public Property DesignFontSize() As Decimal
        Get
            Return _DesignFontSize
        End Get
        Set(ByVal value As Decimal)
            _DesignFontSize = value
            ' At run time the size is only stored. In the designer, 0 restores DesignerFont, and
            ' any other value keeps that font's face at the given size.
            If Not MFramework.RunTimeMode Then
                If DesignFontSize = 0 Then
                    Font = DesignerFont()
                Else
                    Font = New Font(DesignerFont.Name, DesignFontSize)
                End If
            End If
        End Set
    End Property

    '独自セレクタ・スタイルのラジオを参照している部分については再設定
    Public Sub ApplyStyle() Implements IDynamicStyle.ApplyStyle
        _applyStyle_aux(GetEntry("all", "radio", StyleClass))
    End Sub

    Private Sub _applyStyle_aux(ByVal entry As Hashtable)
        ' Missing entries fall back to the system text color and CONTROL_FONT, so a class change
        ' keeps no settings from the previous class.
        If HasSetting(entry, "forecolor") Then
            ForeColor = ToColor(CStr(entry("forecolor")))
        Else
            ForeColor = SystemColors.ControlText
        End If

        If HasSetting(entry, "font") Then
            Font = ToFont(CType(entry("font"), Hashtable))
        Else
            Font = CONTROL_FONT
        End If
    End Sub
End Class
