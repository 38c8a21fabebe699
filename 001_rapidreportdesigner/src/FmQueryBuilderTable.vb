' Lists every table in the loaded database schema and lets the user pick the primary table for a
' SetupPrimaryTable wizard. The constructor marks the wizard step as CANCEL, so closing the form
' without choosing ends the wizard's step loop. Only the select button in a row moves the step on
' to COL. That button also stores the chosen table name, and it clears the column list when the
' table changes.
Imports teltarix.common
Imports teltarix.table

Public Class FmQueryBuilderTable
    Public Setup As QueryBuilder.SetupPrimaryTable

    Public Sub New()
        MyBase.New()

        ' この呼び出しは、Windows フォーム デザイナで必要です。
        InitializeComponent()

        ' InitializeComponent() 呼び出しの後で初期化を追加します。
    End Sub

    Public Sub New(setup As QueryBuilder.SetupPrimaryTable)
        MyBase.New()

        ' この呼び出しは、Windows フォーム デザイナで必要です。
        InitializeComponent()

        ' InitializeComponent() 呼び出しの後で初期化を追加します。
        Me.Setup = setup
        ' With CANCEL as the default, closing through BtnBack or the window frame makes
        ' SetupPrimaryTable.Run exit without committing.
        Me.Setup.Step = QueryBuilder.SetupPrimaryTable.EStep.CANCEL

    End Sub

    Private Sub FmSqlBuilderTable_SafeInit(sender As UForm, ByRef cancel As Boolean) Handles Me.SafeInit
        '----------------------------------------
        ' テーブル一覧
        ' レコードプロバイダ設定
        Dim rp As New UInputTable.InputRecordProvider
        Dim lb As New CLayoutBuilder
        ' Columns are placed in order by lb.Next, and the keys "table_name" and "btn_select" are
        ' read back by the load and click handlers.
        rp.AddField("table_name", New CCaptionFieldProvider("テーブル名"), lb.Next)
        rp.AddField("btn_select", New CButtonFieldProvider("選択", "選択"), lb.Next)
        lb = Nothing
        TblTableName.Content.SetRecordProvider(rp)
        '----------------------------------------
        ' キャプション
        TblTableName.CreateCaption()

        '----------------------------------------
        ' フィールドサイズ設定
        TblTableName.Cols.SetSize({380, 50})

        ' ヘッダースタイル設定
        TblTableName.HeaderContent.Setting = Style.MStyle.GetTableSetting("_table_header")
        ' ヘッダーボーダースタイル設定
        TblTableName.HeaderContent.BorderSetting = Style.MStyle.GetTableBorderSetting("_table_header_border")
        ' リストスタイル設定
        TblTableName.Content.Setting = Style.MStyle.GetTableSetting("_sqlbuilder_list")

    End Sub

    Private Sub FmSqlBuilderTable_SafeLoad(sender As UForm) Handles Me.SafeLoad
        Using TblTableName.RenderBlock
            For Each table In Setup.QueryBuilder.DbSchema.Tables
                With TblTableName.Content.AddRecord
                    .Fields("table_name").Value = table.Name
                    ' Focusing the current table's button puts a reopened dialog on the existing
                    ' choice; a Nothing Setup.TableName matches no row.
                    If table.Name.Equals(Setup.TableName) Then
                        .Fields("btn_select").Focus()
                    End If
                End With
            Next
        End Using
    End Sub

    Private Sub TblTableName_FieldButtonClick(field As UTable.CField) Handles TblTableName.FieldButtonClick
        If field.Key = "btn_select" Then
            Dim tableName As String = field.Record.Fields("table_name").Value
            ' Columns picked for another table are dropped by setting ColNames to Nothing, but
            ' choosing the same table again keeps them.
            If Not tableName.Equals(Setup.TableName) Then
                Setup.TableName = tableName
                Setup.ColNames = Nothing
            End If
            ' After Close, the Run loop sees COL and opens the column dialog.
            Setup.Step = QueryBuilder.SetupPrimaryTable.EStep.COL
            Close()
        End If
    End Sub

    Private Sub BtnClose_Click(sender As Object, e As EventArgs) Handles BtnBack.Click
        Close()
    End Sub

End Class
