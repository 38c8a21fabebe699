' Loads related field values when a key input is validated, and builds the table DML used to read
' or store the row those keys identify. Each handler belongs to one owner input. AddField fills
' Fields and FieldConfigs under the same key, and FieldList keeps the order used when fields are
' cleared, loaded and written. Validating and IsExist check the owner's presentation keys with
' IsKeyFill and fetch a row through DML. Validating hands a found row to loadDataRow_aux, which
' copies columns into the fields and raises the owner's loading and loaded events. Instances come
' from the nested Factory, one per owner input.
Imports System.ComponentModel


''' <summary>キーの入力によって別の入力値を自動的にロードするためのオブジェクト</summary>
Public Class CKeyHandler
    Public Owner As IInput

    Public Fields As New Dictionary(Of String, IValue)
    Public Keys As New Dictionary(Of String, IValue)
    Public FieldConfigs As New Dictionary(Of String, CFieldConfig)
    Public FieldList As New List(Of String)
    Public KeyList As New List(Of String)

    ' キーDB情報を持つCKeyDescオブジェクト
    ' load,saveの際にDB情報としてキーDBに接続するために使用される。
    Public KeyDesc As CKeyDesc


    Public Sub New(owner As IInput, keyDesc As CKeyDesc)
        Me.Owner = owner
        Me.KeyDesc = keyDesc
    End Sub

    ''' <summary>
    ''' Only fields whose LoadBehavior is LOAD or LOAD_NOVALIDATE are reset. With
    ''' RecursiveValidating on, LOAD fields are cleared via Clear() instead of receiving their
    ''' DefaultValue.
    ''' </summary>
    Public Sub ClearFields()
        For Each [each] In Me.FieldList
            Select Case Me.FieldConfigs([each]).LoadBehavior
                Case Common.ELoadBehavior.LOAD
                    If Me.RecursiveValidating Then
                        Me.Fields([each]).Clear()
                    Else
                        Me.Fields([each]).Value(Nothing) = Me.Fields([each]).DefaultValue
                    End If
                Case Common.ELoadBehavior.LOAD_NOVALIDATE
                    Me.Fields([each]).Value(Nothing) = Me.Fields([each]).DefaultValue
            End Select
        Next
    End Sub

    ''' <summary>
    ''' Fields.Add runs first, so a duplicate key throws before FieldList or FieldConfigs change.
    ''' The returned config defaults to MERGE storage and LOAD loading, and the caller can edit it.
    ''' </summary>
    Public Function AddField(key As String, value As IValue) As CFieldConfig
        Me.Fields.Add(key, value)
        Me.FieldList.Add(key)

        Dim config As New CFieldConfig
        Me.FieldConfigs.Add(key, config)
        Return config
    End Function

    Public Function AddField(input As IInput) As CFieldConfig
        Return Me.AddField(input.Schema.FieldName, input)
    End Function

    ''' <summary>
    ''' Starts from the framework-wide setting; when True, a failed lookup or an unfilled key clears
    ''' the dependent fields.
    ''' </summary>
    Public ClearOnValidating As Boolean = FrameworkSettings.ClearOnValidating

    Public CancelOnValidating As Boolean = FrameworkSettings.CancelOnValidating

    ''' <summary>load時に、フィールドの変更状態をクリアするか否か。</summary>
    Public ResetChangedOnLoad As Boolean = False

    ''' <summary>
    ''' When True, each LOAD field that is an IInput is validated again after being loaded, so its
    ''' own handlers run in turn.
    ''' </summary>
    Public RecursiveValidating As Boolean = True


    Public Shadows Sub AddKey(input As IInput)
        Me.AddKey(input.Schema.FieldName, input)
    End Sub

    Public Shadows Sub AddKey(key As String, value As IValue)
        Me.Keys.Add(key, value)
        Me.KeyList.Add(key)
    End Sub


    Public Class CFieldConfig
        Public StoreBehavior As Common.EStoreBehavior = Common.EStoreBehavior.MERGE
        Public LoadBehavior As Common.ELoadBehavior = Common.ELoadBehavior.LOAD
    End Class

    ' LOSTFOCUS TOO SOON対応 ' 20090625
    Public Overridable Function Validating(sender As IInput, ByRef e As System.ComponentModel.CancelEventArgs) As DataRow
        ' inputRow is returned only when a row was found and its loading was not canceled;
        ' otherwise the caller gets Nothing.
        Dim inputRow As DataRow = Nothing
        Dim validatedRow As DataRow = Nothing

        ' キーロード後、規定先のフィールドをロードセットする。
        If Me.IsKeyFill() Then
            ' The lookup runs outside any transaction, and a missing row cancels the event only if
            ' CancelOnValidating is set.
            validatedRow = Me.DML().GetDataRow(CType(Nothing, CTransaction))
            If validatedRow Is Nothing And Me.CancelOnValidating Then
                e.Cancel = True
            End If
        End If

        ' This Else also runs when the keys are not all filled, so an incomplete key also clears
        ' the fields if ClearOnValidating is set.
        If validatedRow IsNot Nothing Then
            If Me.loadDataRow_aux(validatedRow) Then inputRow = validatedRow
        Else
            ' キーのデータが存在しなかった場合、フィールドをクリアする
            If Me.ClearOnValidating Then
                Me.ClearFields()
            End If
        End If

        ' e.Cancel may already be True when the caller passes it in, in which case the not-exist
        ' message is shown as well.
        If e.Cancel Then
            If Me.Owner IsNot Nothing AndAlso Me.Owner.Form IsNot Nothing Then
                sender.Form.ShowMessage(CommonMessage.ERR_NOT_EXIST, CommonModule.LS(sender.Caption))
            End If
        End If

        Return inputRow
    End Function

    ''' <summary>
    ''' Any null presentation key makes this False; an owner with no presentation keys counts as
    ''' filled.
    ''' </summary>
    Public Function IsKeyFill(Optional trans As CTransaction = Nothing) As Boolean
        With Me.Owner.PresentationKeys
            For Each [each] In .Keys
                If .Item([each]).IsNull(trans) Then Return False
            Next
        End With
        Return True
    End Function

    Public Sub LoadDataRow(ByRef row As DataRow)
        If row IsNot Nothing Then

            ' キー項目の値をセット
            Me.Owner.Value(Nothing) = Cast.NullToNothing(row(Owner.Schema.Relation.FieldName))

            ' The owner's key value is written before loadDataRow_aux, so it stays set even if a
            ' DataRowLoading handler cancels the field load.
            Me.loadDataRow_aux(row)
        Else
            If Me.ClearOnValidating Then Me.ClearFields()
        End If

        ' Recorded even when row is Nothing or the field load was canceled.
        Me.Owner.LastLoadedRow = row
    End Sub


    ''' <summary>
    ''' Returns False, leaving every field untouched, when a DataRowLoading handler sets canceled.
    ''' Returns True after the fields are loaded and DataRowLoaded is raised.
    ''' </summary>
    Private Function loadDataRow_aux(ByRef row As DataRow) As Boolean

        Dim canceled As Boolean = False
        Me.Owner.RaiseDataRowLoading(row, canceled)
        If canceled Then Return False

        ' フィールドロード後、各フィールドをロードセットする。
        For Each [each] In Me.FieldList
            Select Case Me.FieldConfigs([each]).LoadBehavior
                Case Common.ELoadBehavior.LOAD
                    ' The row must hold a column named by each LOAD or LOAD_NOVALIDATE field key,
                    ' because DataRow lookup by a missing column name throws. Fields with other
                    ' load behaviours are skipped.
                    Me.Fields([each]).Value(Nothing) = Cast.NullToNothing(row([each]))

                    If Me.RecursiveValidating AndAlso TypeOf Me.Fields([each]) Is IInput Then
                        CType(Me.Fields([each]), IInput).RaiseValidate(False)
                    End If

                Case Common.ELoadBehavior.LOAD_NOVALIDATE
                    Me.Fields([each]).Value(Nothing) = Cast.NullToNothing(row([each]))
            End Select
        Next

        ' Placed after all assignments, so the owner ends up unchanged whatever the assignments
        ' above did.
        If Me.ResetChangedOnLoad Then Me.Owner.IsChanged = False

        ' Each DML() call rebuilds the key and field settings and raises DMLCreating again. The
        ' serial value goes through CDec, so a Nothing value is registered as 0.
        If Me.DML().TableSchema.Excludable Then
            Me.Owner.Exclude = Me.DML().TableSchema.SqlFactory.Exclude
            If Me.Owner.Exclude IsNot Nothing Then
                Me.Owner.Exclude.Add(Me.Owner, CDec(Cast.NullToNothing(row(FrameworkSettings.SerialFieldName))))
            End If
        End If
        Me.Owner.RaiseDataRowLoaded(row)
        Return True
    End Function


    Public Function IsExist(Optional trans As CTransaction = Nothing) As Boolean
        If Me.IsKeyFill() Then
            Return Me.DML().GetDataRow(trans) IsNot Nothing
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' keyOnly limits the result to the owner's keys and the relation condition, which is enough
    ''' for a row lookup. Otherwise presentation keys and fields are added for storing.
    ''' </summary>
    Public Function DML(Optional keyOnly As Boolean = False, Optional useDbTableHandler As Boolean = True) As CDBTableDML

        Dim tableDml As CDBTableDML = Me.KeyDesc.TableSchema._DML(useDbTableHandler)

        With Me.Owner.Keys
            For Each [each] In .Keys
                tableDml.Keys([each]) = .Item([each])
            Next
        End With

        ' <ADD 2010/03/12>
        If Me.Owner.Schema.Relation.Condition IsNot Nothing Then
            Me.Owner.Schema.Relation.Condition.Set(tableDml)
        End If
        ' </ADD 2010/03/12>


        If Not keyOnly Then

            ' キーフィールドをセット
            With Me.Owner.PresentationKeys
                For Each [each] In .Keys
                    ' Auto-ID columns are never written from presentation keys or from fields.
                    If Not Me.KeyDesc.TableSchema.Schemas([each]).IsAutoId Then
                        tableDml([each]) = .Item([each])
                    End If
                Next
            End With

            ' store後、各フィールドをセットする。
            For Each [each] In Me.FieldList
                If Me.KeyDesc.TableSchema.Schemas([each]).IsAutoId Then Continue For
                ' MERGE fields go to Merges, INSERT fields to the plain indexer and UPDATE fields
                ' to Updates; any other store behaviour is left out of the DML.
                Select Case Me.FieldConfigs([each]).StoreBehavior
                    Case Common.EStoreBehavior.MERGE
                        tableDml.Merges([each]) = Me.Fields([each])

                    Case Common.EStoreBehavior.INSERT
                        tableDml([each]) = Me.Fields([each])

                    Case Common.EStoreBehavior.UPDATE
                        tableDml.Updates([each]) = Me.Fields([each])
                End Select
            Next
        End If

        ' Raised last, so handlers see the fully populated DML and can adjust it before it is
        ' returned.
        Me.Owner.RaiseDMLCreating(tableDml)
        Return tableDml
    End Function

    ''' <summary>
    ''' Each GetHandler call makes a new handler for the given owner, and all of them share this
    ''' factory's CKeyDesc.
    ''' </summary>
    Public Class Factory
        Implements IKeyHandlerFactory
        Public KeyDesc As CKeyDesc
        Public Sub New(keyDesc As CKeyDesc)
            Me.KeyDesc = keyDesc
        End Sub
        Public Function GetHandler(ByVal owner As IInput) As CKeyHandler Implements IKeyHandlerFactory.GetHandler
            Return New CKeyHandler(owner, Me.KeyDesc)
        End Function
    End Class
End Class
