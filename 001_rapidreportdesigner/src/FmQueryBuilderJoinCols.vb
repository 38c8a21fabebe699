' Lets the user choose which columns of the chosen join table to fetch, and set the join name that
' prefixes them. The results are written back into the shared SetupJoinTable object. SafeInit
' builds a grid with a check box, a caption and a hidden column name. SafeLoad adds one row for
' each schema column that FindJoinCol returns Nothing for. After loading, alias edits and the
' select-all box rewrite the rows. The outcome is reported through Setup.Step: CANCEL from the
' constructor, COND from Back, or COMMIT from OK once the alias passes its checks.
Imports System.Windows.Forms
Imports teltarix.common.Common
Imports teltarix.common.Control
Imports teltarix.common.Widget
Imports teltarix.table
Imports teltarix.common.Style
Imports teltarix.common
Imports System.Collections.Generic

Public Class FmQueryBuilderJoinCols

    Public Sub New()
        MyBase.New
        Me.InitializeComponent()
    End Sub

    ''' <summary>
    ''' Step starts as CANCEL, so closing the window any way other than Back or OK reports a cancel.
    ''' </summary>
    Public Sub New(setup as QueryBuilder.SetupJoinTable)
        MyBase.New
        Me.InitializeComponent()
        Me.Setup = setup

        Setup.Step = QueryBuilder.SetupJoinTable.EStep.CANCEL
    End Sub


#Region "初期処理"

    Public Setup As QueryBuilder.SetupJoinTable

    '===================================================================
    ' FmSqlBuilderJoinCols_SafeInit
    ' 事前処理
    '===================================================================
    Private Sub FmSqlBuilderJoinCols_SafeInit(sender As UForm,ByRef cancel As Boolean) Handles Me.SafeInit

        '入力テーブルのカラム生成
        Dim recdef As New UInputTable.InputRecordProvider
        ' labeldef.Next gives each visible field its layout position in turn. col_name is added
        ' without one, so it is a hidden field.
        Dim labeldef As CLayoutBuilder = New CLayoutBuilder

        With recdef.AddField("chk_select",New CCheckFieldProvider("取得"),labeldef.Next)
            .Setting.HorizontalAlignment=UTable.EHAlign.CENTER
        End With
        recdef.AddField("display",New CCaptionFieldProvider("列名"),labeldef.Next)
        ' col_name keeps the bare column name, because display carries the alias prefix. _Update
        ' and _UpdateDisplay read this field.
        recdef.AddField("col_name",New CFieldProvider)
       
        labeldef=nothing
        TblColNames.Content.SetRecordProvider(recdef)

        '固定列設定
        TblColNames.CreateCaption

        '- COL-SIZE -'
        '列幅
        TblColNames.Cols.SetSize(50,380)

        '列ヘッダー
            TblColNames.HeaderContent.Setting = MStyle.GetTableSetting("_table_header")
            TblColNames.HeaderContent.BorderSetting = MStyle.GetTableBorderSetting("_table_header_border")

        '本体行
        TblColNames.Content.Setting = MStyle.GetTableSetting("_sqlbuilder_list")

        LblCaption.Text="結合テーブル""" & Setup.Table.TableName & """から取得する列を選択してください。" & vbCrLf & _
                        "クエリ内で重複しないよう結合名を設定する必要があります。" & vbCrLf & _
                        "結合テーブルの列は ""(結合名)_"" を先頭に付けた名前で取得されます。"

    End Sub

    '===================================================================
    ' FmSqlBuilderJoinCols_SafeLoad
    ' 事後処理
    '===================================================================
    Private Sub FmSqlBuilderJoinCols_SafeLoad(sender As UForm) Handles Me.SafeLoad
        ' Stays True only if every added row was checked. With ColNames Nothing, every row is
        ' checked, so ChkAll starts ticked.
        Dim chk_all As Boolean=True

        TxtAlias.Text = Setup.Table.Alias

        Using TblColNames.RenderBlock
            For Each col As DbSchema.ColSchema In Setup.QueryBuilder.DbSchema.TableMap(Setup.Table.TableName).Cols
                If Setup.FindJoinCol(col.Name)Is nothing Then
                    With TblColNames.Content.AddRecord
                        .Fields("col_name").Value=col.Name
                        .Fields("display").Value=Setup.Table.Alias & "_" & col.Name
                        ' A Nothing ColNames means no selection has been stored yet, for example
                        ' after the table dialog picks a new table, so every column starts
                        ' checked. Otherwise only the stored names are checked.
                        If (Setup.Table.ColNames Is Nothing) OrElse Setup.Table.ColNames.Contains(col.Name) Then
                            .Fields("chk_select").Value=True
                        Else
                            chk_all=False
                        End If

                    End With
                End If
            Next
        End Using

        ' ChkAll is only set to True, when every row is already checked, so a CheckedChanged run
        ' here would change no row.
        If chk_all Then
            ChkAll.Checked=True
        End If
    End Sub

#End Region

#Region "データ操作"

    ' データ更新
    Private Sub _Update
        ' The alias is trimmed before it is stored, so an alias of only spaces becomes empty and
        ' OK rejects it.
        Setup.Table.Alias = TxtAlias.Text.Trim
        ' A fresh list replaces ColNames on each call, so afterwards it is never Nothing. It holds
        ' the checked names in row order, or is empty when nothing is checked.
        Setup.Table.ColNames = New List(Of String)
        
        For Each rec As UTable.CRecord In TblColNames.Content.Records
            If CType(rec.Fields("chk_select").Value, Boolean) Then
                Setup.Table.ColNames.Add( CType(rec.Fields("col_name").Value, string) )
            End If
        Next

    End Sub

    ''' <summary>
    ''' Rebuilds every caption from the current alias text. For example, alias "c" and column "id"
    ''' give "c_id".
    ''' </summary>
    Private Sub _UpdateDisplay
        Using TblColNames.RenderBlock
            Dim als As String= TxtAlias.Text.Trim
            
            For Each rec As UTable.CRecord In TblColNames.Content.Records
                rec.Fields("display").Value = als & "_" & rec.Fields("col_name").Value
            Next
        End Using
    End Sub

#End Region

#Region "イベント処理"

    Private Sub TxtAlias_TextChanged(sender As System.Object, e As System.EventArgs) Handles TxtAlias.TextChanged
        ' The IsLoaded guard skips updates before SafeLoad has added the rows. SafeLoad sets the
        ' alias text and the first captions itself.
        If IsLoaded Then
            _UpdateDisplay
        End If
    End Sub

    ' 戻るボタンのクリック処理
    Private Sub BtnBack_Click(sender As System.Object, e As System.EventArgs) Handles BtnBack.Click
        ' Back stores the choices without checking the alias, so reopening this step shows them
        ' again.
        _Update()

        Setup.Step = QueryBuilder.SetupJoinTable.EStep.COND
        Me.Close
    End Sub

    ' OKボタンのクリック処理
    Private Sub BtnOk_Click(sender As System.Object, e As System.EventArgs) Handles BtnOk.Click
        _Update

        ' _Update has already run, so Setup.Table keeps the edits even when this check fails and
        ' the dialog stays open.
        If String.IsNullOrEmpty(Setup.Table.Alias) Then
            MessageBox.Show("結合名は必ず入力してください。")
            TxtAlias.Select
            Return
        End If

        If Setup.IsAliasExist(Setup.Table.Alias) Then
            MessageBox.Show("すでに存在する結合名です。")
            TxtAlias.Select
            Return
        End If

        Setup.Step = QueryBuilder.SetupJoinTable.EStep.COMMIT
        Me.Close
    End Sub

    ''' <summary>
    ''' Overwrites the check box of every row, so unticking ChkAll clears all rows.
    ''' </summary>
    Private Sub ChkAll_CheckedChanged(sender As System.Object, e As System.EventArgs) Handles ChkAll.CheckedChanged
        If IsLoaded Then
            Using TblColNames.RenderBlock
                For each rec As UTable.CRecord In TblColNames.Content.Records
                    rec.Fields("chk_select").Value = ChkAll.Checked
                Next
            End Using
        End If
    End Sub
#End Region

End Class
