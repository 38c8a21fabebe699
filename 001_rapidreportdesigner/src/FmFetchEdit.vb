' Lets the user edit a table of fetched rows and hands them back as a parameter table. The
' constructor takes any earlier rows from the "edit" entry; SafeInit builds the table from the
' runner's columns and loads those rows. _FillParam writes the rows back under "edit" in the same
' shape: "cols", a list of column names, and "data", a list of row lists. The add button adds one
' record, or several when pressed on its right side.
Option Strict On
Imports teltarix.common
Imports teltarix.table
Partial Public Class FmFetchEdit
    Inherits FmFetch
    Public Sub New()
        ' この呼び出しは、Windows フォーム デザイナで必要です。
        InitializeComponent()

    End Sub
    Public Sub New(ByVal runner As Runner, ByVal param As Hashtable)
        MyBase.New(runner, param)

        ' この呼び出しは、Windows フォーム デザイナで必要です。
        InitializeComponent()
        LblCaption.Text = CStr(runner.Instance.ReportDesc.Item("caption"))
        ' Without an "edit" entry, no rows are preloaded.
        If param IsNot Nothing AndAlso param.ContainsKey("edit") Then
            _InitialData = CType(param.Item("edit"), Hashtable)
        End If
    End Sub
    ''' <summary>
    ''' Holds the incoming rows until SafeInit loads them, then is cleared so they load only once.
    ''' </summary>
    Private _InitialData As Hashtable = Nothing

    Private Sub FmFetchEdit_SafeInit(ByVal sender As UForm, ByRef cancel As Boolean) Handles Me.SafeInit
        TblData.Initialize(Runner.Instance.Cols.CreateDesignData())
        If _InitialData Is Nothing = False Then
            Dim cols As ArrayList = CType(_InitialData.Item("cols"), ArrayList)
            For Each rowData As ArrayList In CType(_InitialData.Item("data"), ArrayList)
                Dim rec As UTable.CRecord = TblData.AddRecord()
                ' Values are matched to names by position and unknown names are skipped: with cols
                ' {"a","x"}, row {1,2} and only field "a", a gets 1 and 2 is dropped.
                For i As Integer = 0 To rowData.Count - 1
                    Dim colName As Object = cols(i)
                    If rec.Fields.ContainsKey(colName) Then
                        rec.Fields(colName).Value = rowData(i)
                    End If
                Next
            Next
            _InitialData = Nothing
        End If
    End Sub

    '-------------------------------------------------
    ' データの取得
    ' 内容：パラメタの形式に合わせて値を返す。父クラスのFmFetchを継承する
    '-------------------------------------------------
    Protected Overrides Sub _FillParam(ByVal param As Hashtable)
        Dim data1 As New Hashtable

        Dim cols As New ArrayList
        For Each col As Fetch.Col In Runner.Instance.Cols
            cols.Add(col.Name)
        Next

        Dim data2 As New ArrayList
        For Each rec As UTable.CRecord In TblData.Content.Records
            Dim rowData As New ArrayList
            ' Values follow the same column order as the cols list, so positions line up on
            ' reload.
            For Each col As Fetch.Col In Runner.Instance.Cols
                rowData.Add(rec.Fields.Item(col.Name).Value)
            Next
            data2.Add(rowData)
        Next

        data1.Add("cols", cols)
        data1.Add("data", data2)
        param.Add("edit", data1)
    End Sub

    Private _addRecordSpecCount As Boolean = False
    Private Sub BtnAddRecord_MouseDown(sender As Object, e As System.Windows.Forms.MouseEventArgs) Handles BtnAddRecord.MouseDown
        ' Only a press right of X = 52 sets count mode; MouseUp clears the flag again.
        If e.Location.X > 52 Then _addRecordSpecCount = True
    End Sub

    Private Sub BtnAddRecord_MouseUp(sender As Object, e As System.Windows.Forms.MouseEventArgs) Handles BtnAddRecord.MouseUp
        _addRecordSpecCount = False
    End Sub

    Private Sub BtnAddRecord_Click(sender As System.Object, e As System.EventArgs) Handles BtnAddRecord.Click
        If _addRecordSpecCount Then
            Dim frm As New FmRecordCount
            ' Opens the count dialog just below the button, in screen coordinates.
            frm.Location = BtnAddRecord.Parent.PointToScreen(New Point(BtnAddRecord.Left, BtnAddRecord.Bottom))
            frm.ShowDialog()
            ' A missing or zero result adds no records.
            If frm.Result IsNot Nothing AndAlso frm.Result.Count > 0 Then
                TblData.AddRecord(frm.Result.Count)
            End If
            frm.Dispose()
            _addRecordSpecCount = False
        Else
            TblData.AddRecord()
        End If
    End Sub

    Private Sub BtnCopyRecord_Click(sender As System.Object, e As System.EventArgs) Handles BtnCopyRecord.Click
        TblData.CopyRecord()
    End Sub

    Private Sub BtnRemoveRecord_Click(sender As System.Object, e As System.EventArgs) Handles BtnRemoveRecord.Click
        TblData.RemoveRecord()
    End Sub
End Class
