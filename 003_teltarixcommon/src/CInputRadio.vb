' Ties a group of RadioButtons to one input item, with each button stored under a normalized value
' so that the checked button's key is the item's value. Add registers a button and hooks its
' CheckedChanged event to the change flag. The Value setter checks the matching button and then
' clears that flag, so a value loaded in code does not count as an edit. Value and Select see only
' buttons registered through Add.
Imports System.Windows.Forms

Public Class CInputRadio
    Inherits CInput

#Region "プロパティの定義"
    ''' <summary>ラジオボタンの参照</summary>
    ''' <remarks>値をキーにする</remarks>
    Public RadioButtons As Dictionary(Of Object, RadioButton)

    ''' <summary>更新フラグ</summary>
    Private _IsChanged As Boolean = False

#End Region

#Region "コンストラクタ"

    ''' <summary>コンストラクタ</summary>
    ''' <param name="schema">入力項目定義</param>
    Public Sub New(ByVal schema As CInputSchema)

        MyBase.New(schema)
        RadioButtons = New Dictionary(Of Object, RadioButton)

    End Sub

    ''' <summary>Visualな場合に、ラジオボタンを[項目キー,ラジオボタン]のペアで登録する</summary>
    ''' <param name="value">項目キー</param>
    ''' <param name="radioButton">ラジオボタン</param>
    Public Sub Add(ByVal value As Object, ByVal radioButton As RadioButton)
        ' The value is normalized by the value type and then by the related schema, as the Value
        ' setter does, so that lookups find the stored key. A value the schema rejects is dropped
        ' without notice, and adding the same normalized value twice makes Dictionary.Add throw.
        Dim v As Object = CValue.Regularize(value, Me.Schema.ValueType)
        If Not Me.Schema.Relation.IsValid(v) Then Return
        Me.RadioButtons.Add(Me.Schema.Relation.Regularize(v), radioButton)
        AddHandler radioButton.CheckedChanged, AddressOf _CheckedChanged
    End Sub

#End Region

#Region "プロパティとメソッドの定義"

    ''' <summary>更新フラグ</summary>
    Public Overrides Property IsChanged() As Boolean
        Get
            Return _IsChanged
        End Get
        Set(ByVal Value As Boolean)
            _IsChanged = Value
        End Set
    End Property

    '''<summary>値が変化したら更新フラグを立てる</summary>
    Private Sub _CheckedChanged(ByVal sender As Object, ByVal e As EventArgs)
        IsChanged = True
    End Sub

    ''' <summary>選択されているラジオボタン(visual)の値を取得、または設定する</summary>
    ''' <value>選択されているラジオボタン(visual)の値</value>
    ''' <param name="trans">取得・設定を行うトランザクション</param>
    ''' <returns>選択されているラジオボタン(visual)の値</returns>
    Public Overloads Overrides Property Value(Optional ByVal trans As CTransaction = Nothing) As Object
        Get
            ' Returns the key of the first checked button found, or Nothing when no registered
            ' button is checked.
            For Each k As Object In RadioButtons.Keys
                If RadioButtons.Item(k).Checked Then
                    Return k
                End If
            Next
            Return Nothing
        End Get

        Set(ByVal value As Object)
            ' The same normalisations as in Add are applied here, and keys match by Object.Equals, so a boxed
            ' Integer 1 misses a Decimal 1 key.
            Dim v As Object = CValue.Regularize(value, Me.Schema.ValueType)
            ' A value that normalizes to Nothing leaves both the selection and the change flag as
            ' they are.
            If v Is Nothing Then Exit Property
            If Me.Schema.Relation.IsValid(v) Then v = Me.Schema.Relation.Regularize(v)
            If RadioButtons.ContainsKey(v) Then
                RadioButtons.Item(v).Checked = True
            End If
            ' The flag is cleared after Checked is set, because checking a button raises
            ' CheckedChanged and _CheckedChanged would otherwise leave the flag raised. A value
            ' with no matching button leaves the selection alone but still clears the flag.
            Me.IsChanged = False
        End Set
    End Property


    ''' <summary>選択されているラジオボタン(visual)を選択する</summary>
    Public Overrides Sub [Select]()
        For Each k As Object In RadioButtons.Keys
            If RadioButtons.Item(k).Checked Then
                RadioButtons.Item(k).Select()
            End If
        Next
    End Sub
#End Region

End Class
