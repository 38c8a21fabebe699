' Field provider for UTable that makes CWrapperField cells, which group other fields of the same
' record under one shared wrapper input. Its drawing, editing, focus and size members do nothing
' or return empty values, so the cell itself takes no space or input. The work happens in
' FieldInitialize. It resolves InnerFields to values, asks WrapperFactory for the wrapper and lets
' the table set it up. It then sets the wrapper's select target, attaches the wrapper to the field
' and finally hooks the table's input events.
Imports teltarix.table.UTable

''' <summary>UTableにCWrapperFieldを供給するクラス</summary>
Public Class CWrapperFieldProvider
    Implements teltarix.table.IFieldProvider


    Public Sub New(Optional wrapperFactory As IWrapperFactory = Nothing, _
                   Optional insides As List(Of Object) = Nothing, Optional condition As ICondition = Nothing)
        Me.WrapperFactory = wrapperFactory
        Me.InnerFields = insides
        Me.Condition = condition
    End Sub


    ''' <summary>ラッパーに含まれるフィールドのキーのリスト。
    ''' キーはフィールドキーのstring型、またはIValue型で指定する</summary>
    Public InnerFields As List(Of Object)

    ''' <summary>共有のラッパーを生成するWrapperFactory</summary>
    Public WrapperFactory As IWrapperFactory

    ''' <summary>セレクトタイミングを持たせるターゲットフィールド</summary>
    Public SelectTarget As Object = Nothing


    ''' <summary>データ取得のための関連キーを設定するためのコールバックを持つオブジェクト</summary>
    Public Condition As ICondition

    Public IgnoreWrapperValidation As Boolean = False
    Public IgnoreWrapperSearch As Boolean = False

    Public SpecificCaption As String = Nothing

    ''' <summary>
    ''' FieldInitialize later casts the field back to CWrapperField, so the fields it handles must
    ''' come from here.
    ''' </summary>
    Public Function CreateField() As CField Implements teltarix.table.IFieldProvider.CreateField
        Return New CWrapperField
    End Function


    Public Function CreateEditor() As teltarix.table.IEditor Implements teltarix.table.IFieldProvider.CreateEditor
        Return Nothing
    End Function

    ''' <summary>
    ''' InnerFields entries may mix IValue objects, which are used directly, and keys, which are
    ''' looked up in the field's own record.
    ''' </summary>
    Public Sub FieldInitialize(ByVal field As UTable.CField) Implements teltarix.table.IFieldProvider.FieldInitialize
        Dim wrapper As CWrapperInput = Nothing
        Dim inputs As New List(Of IValue)
        ' With no InnerFields, inputs stays empty and wrapper stays Nothing, yet _SetUpWrapper
        ' still runs. The same happens when InnerFields is set but there is no WrapperFactory.
        If Me.InnerFields IsNot Nothing Then
            For Each obj As Object In Me.InnerFields
                If TypeOf obj Is IValue Then
                    inputs.Add(CType(obj, IValue))
                Else
                    inputs.Add(CType(field.Record.Fields(obj), IValue))
                End If
            Next

            If Me.WrapperFactory IsNot Nothing Then
                wrapper = Me.WrapperFactory.GetWrapper(inputs, Me.Condition)
            End If
        End If

        ' field.Table must be a UInputTableBase for this assignment to succeed. The provider
        ' itself is passed along with the field, inputs and wrapper.
        Dim inputTable As UInputTableBase = field.Table
        inputTable._SetUpWrapper(field, inputs, Me, wrapper)

        ' An IInput target is used directly; anything else is treated as a key into the same
        ' record.
        If Me.SelectTarget IsNot Nothing Then
            If TypeOf Me.SelectTarget Is IInput Then
                wrapper.SelectTarget = CType(Me.SelectTarget, IInput)
            Else
                wrapper.SelectTarget = CType(field.Record.Fields(Me.SelectTarget), IInput)
            End If
        End If
        ' The wrapper is attached to the field before addInputEventHandlers runs on it.
        CType(field, CWrapperField).Wrapper = wrapper

        inputTable.addInputEventHandlers(field)
    End Sub

    Public Sub EditorInitialize(ByVal field As UTable.CField, ByVal editor As teltarix.table.IEditor) Implements teltarix.table.IFieldProvider.EditorInitialize
    End Sub

    Public Sub Render(ByVal g As System.Drawing.Graphics, ByVal field As UTable.CField, ByVal rect As System.Drawing.Rectangle, ByVal alter As Boolean) Implements teltarix.table.IFieldProvider.Render
    End Sub

    ''' <summary>
    ''' The cell takes no focus, disables the IME and reports a zero size, so it never gets input or
    ''' space of its own.
    ''' </summary>
    Public Function Focusable() As Boolean Implements teltarix.table.IFieldProvider.Focusable
        Return False
    End Function

    Public Function Setting() As UTable.CSetting Implements teltarix.table.IFieldProvider.Setting
        Return Nothing
    End Function

    Public Function GetAdjustSize(ByVal g As System.Drawing.Graphics, ByVal field As UTable.CField, colFix As Boolean) As System.Drawing.Size Implements teltarix.table.IFieldProvider.GetAdjustSize
        Return New System.Drawing.Size(0, 0)
    End Function

    Public Function ImeMode() As System.Windows.Forms.ImeMode Implements teltarix.table.IFieldProvider.ImeMode
        Return System.Windows.Forms.ImeMode.Disable
    End Function

    Public Property Caption() As String Implements teltarix.table.IFieldProvider.Caption
        Get
            Return Nothing
        End Get
        Set(ByVal value As String)
        End Set
    End Property

    ''' <summary>
    ''' Always -1, and the setter ignores assignments, as the Caption setter does.
    ''' </summary>
    Public Property TabOrder() As Integer Implements teltarix.table.IFieldProvider.TabOrder
        Get
            Return -1
        End Get
        Set(ByVal value As Integer)
        End Set
    End Property


    Public Sub SetBorder(ByVal field As UTable.CField, ByVal border As UTable.CBorder, ByVal merged As Boolean) Implements teltarix.table.IFieldProvider.SetBorder
    End Sub

    Public Property Clipboard(ByVal field As UTable.CField) As String Implements teltarix.table.IFieldProvider.Clipboard
        Get
            Return ""
        End Get
        Set(ByVal value As String)
        End Set
    End Property

    Public Sub ToggleValue(ByVal field As UTable.CField, ByVal value As Object) Implements teltarix.table.IFieldProvider.ToggleValue
    End Sub

    ''' <summary>
    ''' Values pass through unchanged.
    ''' </summary>
    Public Function ValueRegularize(ByVal value As Object, ByVal editor As teltarix.table.IEditor) As Object Implements teltarix.table.IFieldProvider.ValueRegularize
        Return value
    End Function

    Public Function UndoEnabled() As Boolean Implements teltarix.table.IFieldProvider.UndoEnabled
        Return False
    End Function

    Public Function Draggable() As Boolean Implements teltarix.table.IFieldProvider.Draggable
        Return False
    End Function

    ''' <summary>
    ''' Unlike most members here, this returns a real object: a CFieldModify for the given field.
    ''' </summary>
    Public Function CreateModifyField(field As CField) As CFieldModify Implements teltarix.table.IFieldProvider.CreateModifyField
        Return New CFieldModify(field)
    End Function
End Class
