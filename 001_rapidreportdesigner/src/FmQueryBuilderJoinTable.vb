' Lists every table in the schema and lets the user pick the table to join. SafeInit defines a
' grid with a table-name caption, a select button and a hidden table name. SafeLoad adds one row
' per table and focuses the button of the table already held in Setup.Table. A select click
' updates Setup.Table, sets Step to COND and closes. Back closes and leaves Step at the CANCEL
' value set by the constructor.
Imports System.Windows.Forms
Imports teltarix.common.Common
Imports teltarix.common.Control
Imports teltarix.common.Widget
Imports teltarix.table
Imports teltarix.common.Style
Imports teltarix.common


Public Class FmQueryBuilderJoinTable

    Public Sub New()
        MyBase.New
        Me.InitializeComponent()
    End Sub

    ''' <summary>
    ''' Step starts as CANCEL, so only a select click moves the wizard on.
    ''' </summary>
    Public Sub New(wizard As QueryBuilder.SetupJoinTable)
        MyBase.New
        Me.InitializeComponent()
        Me.Setup = wizard

        Setup.Step = QueryBuilder.SetupJoinTable.EStep.CANCEL
    End Sub


#Region "初期処理"

    Public Setup As QueryBuilder.SetupJoinTable

    '===================================================================
    ' FmSqlBuilderJoinTable_SafeInit
    ' 事前処理
    '===================================================================
    Private Sub FmSqlBuilderJoinTable_SafeInit(sender As UForm,ByRef cancel As Boolean) Handles Me.SafeInit

        '入力テーブルのカラム生成
        Dim recdef As New UInputTable.InputRecordProvider
        Dim labeldef As CLayoutBuilder = New CLayoutBuilder

        recdef.AddField("display", New CCaptionFieldProvider("テーブル名"), labeldef.Next)
        recdef.AddField("btn_select", New CButtonFieldProvider("選択", "選択"), labeldef.Next)
        ' table_name has no layout position, so it is a hidden field. The button handler reads the
        ' chosen name from it.
        recdef.AddField("table_name", New CFieldProvider)
       
        labeldef=nothing
        TblTableName.Content.SetRecordProvider(recdef)

        '固定列設定
        TblTableName.CreateCaption

        '- COL-SIZE -'
        '列幅
        TblTableName.Cols.SetSize( 380,50 )

        '列ヘッダー
            TblTableName.HeaderContent.Setting = MStyle.GetTableSetting("_table_header")
            TblTableName.HeaderContent.BorderSetting = MStyle.GetTableBorderSetting("_table_header_border")

        '本体行
        TblTableName.Content.Setting = MStyle.GetTableSetting("_sqlbuilder_list")

    End Sub

    '===================================================================
    ' FmSqlBuilderJoinTable_SafeLoad
    ' 事後処理
    '===================================================================
    Private Sub FmSqlBuilderJoinTable_SafeLoad(sender As UForm) Handles Me.SafeLoad
        Using TblTableName.RenderBlock
            For each table As DbSchema.TableSchema In Setup.QueryBuilder.DbSchema.Tables
                With TblTableName.Content.AddRecord
                    .Fields("table_name").Value=table.Name
                    .Fields("display").Value=table.Name
                    ' table.Name is the receiver of Equals, so a Nothing TableName matches no row
                    ' and no button gets focus.
                    If table.Name.Equals(Setup.Table.TableName) Then
                        .Fields("btn_select").Focus
                    End If
                End With
            Next
        End Using

    End Sub

#End Region

#Region "データ操作"

#End Region

#Region "イベント処理"

    Private Sub TblTableName_FieldButtonClick(field As UTable.CField) Handles TblTableName.FieldButtonClick
        ' Any button field in the grid raises this event, so the key check limits it to select
        ' buttons.
        If field.Key = "btn_select" Then
            Dim  tname As String = CType(field.Record.Fields("table_name").Value, String)

            ' Alias and columns are reset only when a different table is picked. ColNames =
            ' Nothing makes the column dialog start with every column checked. Picking the same
            ' table keeps the earlier alias and column choices.
            If Not tname.Equals(Setup.Table.TableName) Then
                Setup.Table.TableName = tname
                Setup.Table.Alias = Setup.GetAlias(tname)
                Setup.Table.ColNames = Nothing
            End If

            ' Step is set to COND whether or not the table changed.
            Setup.Step = QueryBuilder.SetupJoinTable.EStep.COND
            Me.Close
        End If
    End Sub

    ' 戻るボタンのクリック処理
    Private Sub BtnBack_Click(sender As System.Object, e As System.EventArgs) Handles BtnBack.Click
        ' Step is not touched, so it stays CANCEL.
        Me.Close
    End Sub


#End Region

End Class
