' Panel that takes its back color and border from the style entry for the "panel" selector and its
' StyleClass. It passes clicks on itself to the owning UForm. Style is applied again on a
' StyleClass change only after the top-level UForm reports that it is initialized.
Imports System.Collections
Imports teltarix.common.Style

'【説明】
'パネルの基本実装クラス。
'【使用上の注意】
'I. Paintイベント内などのデザインタイムに評価されないコードから参照すると、パフォーマンスに多大な影響が出る可能性がある。
'II.スタイルがアプリケーションに設定されていない場合の挙動は保証しない。
'【PublicI/F】
'プロパティ
'・StyleClass		メソッド参照

Public Class UPanelBase
    Inherits Panel
    Implements IDynamicStyle

    Public Sub New()
        MyBase.New()
    End Sub

    'デザインタイムには評価しない。別のデフォルトスタイルを参照すればよいため。
    Private _StyleClass As String = Nothing
    Public Property StyleClass() As String
        Get
            Return _StyleClass
        End Get
        Set(ByVal Value As String)
            _StyleClass = Value
            ' Before the form is initialized, the new class is only stored.
            If TypeOf TopLevelControl Is UForm AndAlso DirectCast(TopLevelControl, UForm).IsInitialized Then
                ApplyStyle()
            End If
        End Set
    End Property

    '独自セレクタ・スタイルのパネルを参照している部分については再設定
    Public Sub ApplyStyle() Implements IDynamicStyle.ApplyStyle
        _applyStyle_aux(GetEntry("all", "panel", StyleClass))
    End Sub

    Private Sub _applyStyle_aux(ByVal entry As Hashtable)
        ' Settings that are missing fall back to defaults, so applying a new class also resets
        ' what the previous class had set.
        If HasSetting(entry, "backcolor") Then
            BackColor = ToColor(CStr(entry("backcolor")))
        Else
            BackColor = SystemColors.Control
        End If

        If HasSetting(entry, "borderstyle") Then
            ' A border value that matches none of the cases leaves the current border unchanged.
            Select Case entry("borderstyle")
                Case "3d" : BorderStyle = Windows.Forms.BorderStyle.Fixed3D
                Case "flat" : BorderStyle = Windows.Forms.BorderStyle.FixedSingle
                Case "none" : BorderStyle = Windows.Forms.BorderStyle.None
            End Select
        Else
            BorderStyle = Windows.Forms.BorderStyle.None
        End If
    End Sub

    '外部クリック(アクティブフォーカス変更)
    Private Sub UPanelBase_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Click
        If TypeOf TopLevelControl Is UForm Then
            CType(TopLevelControl, UForm).InvokeExteriorClicked()
        End If
    End Sub
End Class
