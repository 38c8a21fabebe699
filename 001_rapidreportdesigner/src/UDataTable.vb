Imports teltarix.table
Imports teltarix.common
Imports teltarix.common.SCM
Imports teltarix.common.Style

''' <summary>
''' 帳票に渡すデータを直接入力する表（FmFetchEdit）。
''' 列は帳票の列名、値は文字列で持つ（取得時に Fetch.ParseValue で変換される）。
''' </summary>
Public Class UDataTable
    Inherits UDataTableBase

    ''' <summary>
    ''' 行番号列のキー
    ''' </summary>
    Private Const FLD_NO As String = "_"

    ''' <summary>
    ''' 画面用データ（Fetch.Cols.CreateDesignData の形：cols は列名の一覧、data は行ごとの値の一覧）から表を作る
    ''' </summary>
    Public Sub Initialize(ByVal designData As Hashtable)
        ' All setup happens inside one RenderBlock, disposed by the Using even when an exception
        ' is thrown.
        Using Me.RenderBlock()
            Dim p As New UInputTable.InputRecordProvider
            Dim layout As New CLayoutBuilder
            ' The row-number column takes the first layout slot; the data columns follow in cols
            ' order, which is what lets the rows below be matched by index.
            p.AddField(FLD_NO, New CCaptionFieldProvider("No", True), layout.Next).Setting.HorizontalAlignment = UTable.EHAlign.CENTER
            Dim cols As ArrayList = designData("cols")
            For Each name As String In cols
                ' Each column is a string field keyed and captioned by its column name, so values
                ' are stored and read back as text.
                p.AddField(MSCM.String(1000, ImeMode.NoControl).KeyIs(name).CaptionIs(name), layout.Next)
            Next
            layout = Nothing
            Me.Content.SetRecordProvider(p)
            ' The row-number column is filled by auto numbering, which is why CopyRecord skips it.
            Me.SetAutoNumber(FLD_NO)
            Me.CreateCaption()
            ' Column 0 is the row-number column at 40; every data column gets 120.
            Me.Cols(0).Size = 40
            For i As Integer = 1 To Me.Cols.Count - 1
                Me.Cols(i).Size = 120
            Next
            ' Keeps the row-number column out of selection; UDataTableBase also skips it when
            ' choosing a field to focus.
            Me.NotSelectableCols = 1
            Me.HeaderContent.Setting = MStyle.GetTableSetting("_table_header")
            Me.HeaderContent.BorderSetting = MStyle.GetTableBorderSetting("_table_header_border")
            Me.Content.Setting = MStyle.GetTableSetting("_schema_table")

            For Each row As ArrayList In designData("data")
                Dim rec As UTable.CRecord = Me.Content.AddRecord()
                ' Values are paired with columns by position: a row shorter than cols leaves its
                ' last fields empty, and a longer one drops the extra values, e.g. 3 columns and a
                ' 5-value row set 3 fields.
                For i As Integer = 0 To Math.Min(row.Count, cols.Count) - 1
                    rec.Fields(cols(i)).Value = row(i)
                Next
            Next
        End Using
    End Sub

    ''' <summary>
    ''' 指定した数だけ行を追加する
    ''' </summary>
    Public Overloads Sub AddRecord(ByVal count As Integer)
        Using Me.RenderBlock()
            ' A count of zero or less adds nothing; each inherited AddRecord inserts after the
            ' focused record and focuses the new one, so the rows appear in order below the
            ' starting record.
            For i As Integer = 1 To count
                Me.AddRecord()
            Next
        End Using
    End Sub

    ''' <summary>
    ''' フォーカスのある行を複製して、その次に挿入する。フォーカスが無ければ何もしない。
    ''' </summary>
    Public Sub CopyRecord()
        Dim src As UTable.CRecord = Me.FocusRecord
        ' A focused record in another part of the table, such as the header, does not count.
        If src Is Nothing OrElse src.Content IsNot Me.Content Then Return
        ' The open editor is closed before the source values are read.
        If Me.Editor IsNot Nothing Then Me.LeaveEdit()
        Using Me.RenderBlock()
            ' The copy goes right below its source, shifting later records down.
            Dim rec As UTable.CRecord = Me.Content.InsertRecord(src.Index + 1)
            For Each key As Object In src.Fields.Keys
                ' The row number is not copied, since auto numbering supplies it; keys the new
                ' record lacks are skipped.
                If Not FLD_NO.Equals(key) AndAlso rec.Fields.ContainsKey(key) Then
                    rec.Fields(key).Value = src.Fields(key).Value
                End If
            Next
            ' The focus moves to the same column of the copy.
            If Me.FocusField IsNot Nothing AndAlso rec.Fields.ContainsKey(Me.FocusField.Key) Then
                rec.Fields(Me.FocusField.Key).Focus()
            End If
        End Using
    End Sub

End Class
