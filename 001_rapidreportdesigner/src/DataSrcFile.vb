Imports System.IO
Imports System.Collections
Imports System.Xml.Serialization
Imports jp.co.teltarix.report.data
Imports jp.co.teltarix.report

''' <summary>
''' Holds the settings of a file data source: path, sheet name, start row and column, and the
''' parameter definitions it expects. Load and GetDesc mirror each other key for key. GetDataSource
''' itself reads runner.Instance.DataSrcFile rather than these fields.
''' </summary>
Public Class DataSrcFile
    Public Enum EFileType
        '-- 不明
        UNKNOWN
        'Excel
        XLSX
        'CSV
        CSV
    End Enum

    '-- ファイルパス
    Public Path As String = Nothing
    '-- Excelシート指定
    Public SheetName As String = Nothing
    '-- XLSX読み取り開始行
    Public PosRow As Integer = 0
    '-- XLSX読み取り開始列
    Public PosCol As Integer = 0
    '-- 与えられるパラメータ定義
    Public Required As ArrayList = New ArrayList

    '-----------------------------------------------------------------------------
    ' 機能     : プロパティを読み込む
    ' 戻り値   : なし
    ' 引き数   : ARG1 - 設定Hashtable
    ' 機能説明 : 
    ' 備考     : 
    '-----------------------------------------------------------------------------
    Public Sub Load(ByVal desc As Hashtable)
        '-- パス指定
        Me.Path = desc("path")
        '-- シート名
        Me.SheetName = desc("sheet_name")
        '-- 読み取り開始行
        Me.PosRow = desc("pos_row")
        '-- 読み取り開始列
        Me.PosCol = desc("pos_col")
        '-- 受け取るパラメータ定義
        Me.Required = desc("required")
    End Sub

    '-----------------------------------------------------------------------------
    ' 機能     : プロパティ情報を取得する
    ' 戻り値   : プロパティHashtable
    ' 引き数   : なし
    ' 機能説明 : 
    ' 備考     : 
    '-----------------------------------------------------------------------------
    Public Function GetDesc() As Hashtable
        ' Uses the same keys Load reads. Required is stored as the same ArrayList reference, not a
        ' copy.
        Dim desc As Hashtable = New Hashtable()
        '-- パス指定
        desc("path") = Me.Path
        '-- シート名
        desc("sheet_name") = Me.SheetName
        '-- 読み取り開始行
        desc("pos_row") = Me.PosRow
        '-- 読み取り開始列
        desc("pos_col") = Me.PosCol
        '-- 受け取るパラメータ定義
        desc("required") = Me.Required
        Return desc
    End Function

    '-----------------------------------------------------------------------------
    ' 機能     : ファイルタイプを取得する
    ' 戻り値   : ファイルタイプ
    ' 引き数   : ARG1 - パス
    ' 機能説明 : 
    ' 備考     : 
    '-----------------------------------------------------------------------------
    Public Shared Function GetFileType(ByVal path As String) As EFileType
        ' The extension is lower-cased first. For example, "Data.XLSX" gives ".xlsx" and so XLSX,
        ' while ".xls", ".txt" or a path without an extension give UNKNOWN.
        Dim ext As String = System.IO.Path.GetExtension(path).ToLower()
        If ext.Equals(".xlsx") Then
            Return EFileType.XLSX
        ElseIf ext.Equals(".csv") Then
            Return EFileType.CSV
        Else
            Return EFileType.UNKNOWN
        End If
    End Function

    '-----------------------------------------------------------------------------
    ' 機能     : データソースを生成する
    ' 戻り値   : データソース
    ' 引き数   : ARG1 - Runner
    ' 　       : ARG2 - パラメータ
    ' 　       : ARG3 - 実行メソッド用Runnerメソッド
    ' 機能説明 : 
    ' 備考     : 
    '-----------------------------------------------------------------------------
    Public Function GetDataSource(ByVal runner As Runner, ByVal param As Hashtable, ByVal runnerMethod As RunnerMethod) As IReportDataSource
        ' Any exception from building or reading the file source is rethrown as RunnerException
        ' with a fixed message.
        Try
            '-- データソース生成
            Dim dataSrc As FetchFile = New FetchFile(runner.Instance.DataSrcFile, param)

            '-- 実行メソッド用Runnerにファイル名を設定
            runnerMethod.Instance.FileName = System.IO.Path.GetFileName(dataSrc.Path)

            ' Before this read, the runner method has already received the file name, without its
            ' directory, taken from the path FetchFile resolved from the settings and param.
            Return dataSrc.GetDataSource()
        Catch e As Exception
            Throw New RunnerException("ファイルの読み込みに失敗しました")
        End Try
    End Function

End Class
