''' <summary>
''' Dialog for choosing which database type a query targets. The QueryBuilder constructor shows the
''' connection name and pre-checks the radio button matching the existing query's DbType. The select
''' button turns the checked button into Result and closes the dialog. The caller reads Result
''' afterwards, where Nothing means the dialog was cancelled or closed.
''' </summary>
Public Class FmQueryBuilderDBType
    Inherits teltarix.common.UForm

    Public Sub New()

        ' この呼び出しはデザイナーで必要です。
        InitializeComponent()

        ' InitializeComponent() 呼び出しの後で初期化を追加します。

    End Sub

    Public Sub New(queryBuilder As QueryBuilder)

        ' この呼び出しはデザイナーで必要です。
        InitializeComponent()

        ' InitializeComponent() 呼び出しの後で初期化を追加します。

        Me.LblProviderInfo.Text = queryBuilder.SetupDB.DataSrc().GetConName()
        If queryBuilder.Query() IsNot Nothing Then
            Select Case queryBuilder.Query().DbType
                Case Query.EDBType.MYSQL
                    RadMySql.Checked = True
                Case Query.EDBType.POSTGRES
                    RadPostgres.Checked = True
                Case Query.EDBType.ORACLE
                    RadOracle.Checked = True
                Case Query.EDBType.SQLSERVER
                    RadSqlServer.Checked = True
            End Select
        End If
    End Sub

    Public Class ResultClass
        Public DbType As Query.EDBType = Query.EDBType.MYSQL
    End Class

    ''' <summary>
    ''' Stays Nothing unless the select button is clicked.
    ''' </summary>
    Public Result As ResultClass = Nothing

    Private Sub BtnSelect_Click(sender As Object, e As EventArgs) Handles BtnSelect.Click
        ' With no button checked, DbType keeps the MYSQL default.
        Result = New ResultClass()
        If RadMySql.Checked Then
            Result.DbType = Query.EDBType.MYSQL
        ElseIf RadPostgres.Checked Then
            Result.DbType = Query.EDBType.POSTGRES
        ElseIf RadOracle.Checked Then
            Result.DbType = Query.EDBType.ORACLE
        ElseIf RadSqlServer.Checked Then
            Result.DbType = Query.EDBType.SQLSERVER
        End If
        Me.Close()
    End Sub

    Private Sub BtnCancel_Click(sender As Object, e As EventArgs) Handles BtnCancel.Click
        Me.Close()
    End Sub
End Class
