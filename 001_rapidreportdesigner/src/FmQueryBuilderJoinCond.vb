Imports teltarix.common

''' <summary>
''' Join step between the table and the column choice: the join type and the conditions that tie a
''' column of the joined table to a column of the main table or of a table joined before it.
''' </summary>
Public Class FmQueryBuilderJoinCond

    Public Setup As QueryBuilder.SetupJoinTable

    ''' <summary>
    ''' The conditions being edited; Setup.Table gets a new list only on Next or Back, because the
    ''' copied JoinTable still shares its list with the table in the query.
    ''' </summary>
    Private _JoinCols As New List(Of Query.JoinCol)

    Public Sub New()
        MyBase.New()
        Me.InitializeComponent()
    End Sub

    Public Sub New(setup As QueryBuilder.SetupJoinTable)
        MyBase.New()
        Me.InitializeComponent()
        Me.Setup = setup

        ' Step starts as CANCEL, so closing the window without Back or Next cancels the join setup.
        Setup.Step = QueryBuilder.SetupJoinTable.EStep.CANCEL
    End Sub

    ''' <summary>
    ''' A column the combo boxes offer: Alias Nothing stands for the main table.
    ''' </summary>
    Private Class _ColItem
        Public [Alias] As String
        Public ColName As String
        Public Display As String
        Public Sub New([alias] As String, colName As String, display As String)
            Me.Alias = [alias]
            Me.ColName = colName
            Me.Display = display
        End Sub
        Public Overrides Function ToString() As String
            Return Display
        End Function
    End Class

    Private Sub FmQueryBuilderJoinCond_SafeLoad(sender As UForm) Handles Me.SafeLoad
        Dim table As DbSchema.TableSchema = Setup.QueryBuilder.DbSchema.TableMap(Setup.Table.TableName)

        LblCaption.Text = "結合テーブル""" & Setup.Table.TableName & """(結合名 " & Setup.Table.Alias & ")の結合条件を設定してください。" & vbCrLf &
                          "結合テーブルの列と、主テーブルまたは先に結合したテーブルの列を対応付けます。"

        If Setup.Table.JoinType = Query.EJoinType.INNER Then
            RdoInner.Checked = True
        Else
            RdoOuter.Checked = True
        End If

        For Each col As DbSchema.ColSchema In table.Cols
            CmbCol.Items.Add(New _ColItem(Setup.Table.Alias, col.Name, col.Name))
        Next

        ' Only the main table and the tables joined before this one can be referred to.
        Dim q As Query = Setup.QueryBuilder.Query
        Dim primary As DbSchema.TableSchema = Setup.QueryBuilder.FindTableSchema(Nothing)
        If primary IsNot Nothing Then
            For Each col As DbSchema.ColSchema In primary.Cols
                CmbRef.Items.Add(New _ColItem(Nothing, col.Name, q.TableName & "." & col.Name))
            Next
        End If
        For Each joinTable As Query.JoinTable In q.JoinTables
            If joinTable Is Setup.TableOrg Then
                Exit For
            End If
            Dim ts As DbSchema.TableSchema = Setup.QueryBuilder.FindTableSchema(joinTable.Alias)
            If ts Is Nothing Then
                Continue For
            End If
            For Each col As DbSchema.ColSchema In ts.Cols
                CmbRef.Items.Add(New _ColItem(joinTable.Alias, col.Name, joinTable.Alias & "." & col.Name))
            Next
        Next
        If CmbCol.Items.Count > 0 Then CmbCol.SelectedIndex = 0
        If CmbRef.Items.Count > 0 Then CmbRef.SelectedIndex = 0

        ' Conditions on columns the (possibly newly chosen) table lacks are dropped.
        For Each joinCol As Query.JoinCol In Setup.Table.JoinCols
            If table.ColMap.ContainsKey(joinCol.ColName) Then
                _JoinCols.Add(New Query.JoinCol(joinCol.ColName, joinCol.RefAlias, joinCol.RefColName))
            End If
        Next
        _UpdateList()
    End Sub

    Private Function _CondDisplay(joinCol As Query.JoinCol) As String
        Dim ref As String = IIf(joinCol.RefAlias Is Nothing, Setup.QueryBuilder.Query.TableName, joinCol.RefAlias)
        Return Setup.Table.Alias & "." & joinCol.ColName & " = " & ref & "." & joinCol.RefColName
    End Function

    Private Sub _UpdateList()
        LstConds.Items.Clear()
        For Each joinCol As Query.JoinCol In _JoinCols
            LstConds.Items.Add(_CondDisplay(joinCol))
        Next
    End Sub

    Private Sub _Store()
        Setup.Table.JoinType = IIf(RdoInner.Checked, Query.EJoinType.INNER, Query.EJoinType.OUTER)
        Setup.Table.JoinCols = New List(Of Query.JoinCol)(_JoinCols)
    End Sub

    Private Sub BtnAdd_Click(sender As Object, e As EventArgs) Handles BtnAdd.Click
        Dim col As _ColItem = CmbCol.SelectedItem
        Dim ref As _ColItem = CmbRef.SelectedItem
        If col Is Nothing OrElse ref Is Nothing Then
            Return
        End If
        ' A column of the joined table takes part in one condition only.
        For Each joinCol As Query.JoinCol In _JoinCols
            If joinCol.ColName.Equals(col.ColName) Then
                MessageBox.Show("列 " & col.ColName & " はすでに結合条件に使われています。")
                Return
            End If
        Next
        _JoinCols.Add(New Query.JoinCol(col.ColName, ref.Alias, ref.ColName))
        _UpdateList()
        LstConds.SelectedIndex = LstConds.Items.Count - 1
    End Sub

    Private Sub BtnRemove_Click(sender As Object, e As EventArgs) Handles BtnRemove.Click
        If LstConds.SelectedIndex < 0 Then
            Return
        End If
        _JoinCols.RemoveAt(LstConds.SelectedIndex)
        _UpdateList()
    End Sub

    ' 戻るボタンのクリック処理
    Private Sub BtnBack_Click(sender As Object, e As EventArgs) Handles BtnBack.Click
        _Store()
        Setup.Step = QueryBuilder.SetupJoinTable.EStep.TABLE
        Me.Close()
    End Sub

    ' 次へボタンのクリック処理
    Private Sub BtnNext_Click(sender As Object, e As EventArgs) Handles BtnNext.Click
        If _JoinCols.Count = 0 Then
            MessageBox.Show("結合条件を設定してください。")
            CmbCol.Select()
            Return
        End If
        _Store()
        Setup.Step = QueryBuilder.SetupJoinTable.EStep.COL
        Me.Close()
    End Sub

End Class
