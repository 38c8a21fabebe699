Imports NPOI.XSSF.UserModel

''' <summary>
''' Lists the sheets of a workbook in their order and returns the one chosen. Used for the file
''' source, for the fetch from a file and for the XLSX import.
''' </summary>
Public Class FmSetupFileSheet

    Private _Book As XSSFWorkbook
    Private _DefaultSheetName As String

    ''' <summary>
    ''' Stays Nothing when the dialog is left with Back or the window's close button.
    ''' </summary>
    Public SelectedSheet As XSSFSheet = Nothing

    Public Sub New()
        InitializeComponent()
    End Sub

    Public Sub New(book As XSSFWorkbook)
        Me.New(book, Nothing)
    End Sub

    ''' <summary>
    ''' sheetName, when a sheet of that name exists, is selected at first; otherwise the first sheet.
    ''' </summary>
    Public Sub New(book As XSSFWorkbook, sheetName As String)
        InitializeComponent()
        Me._Book = book
        Me._DefaultSheetName = sheetName
    End Sub

    Private Sub FmSetupFileSheet_SafeLoad(sender As teltarix.common.UForm) Handles Me.SafeLoad
        For i As Integer = 0 To Me._Book.NumberOfSheets - 1
            Me.LstSheets.Items.Add(Me._Book.GetSheetName(i))
        Next
        If Me.LstSheets.Items.Count > 0 Then
            Dim i As Integer = 0
            If Me._DefaultSheetName IsNot Nothing Then
                i = Math.Max(Me.LstSheets.Items.IndexOf(Me._DefaultSheetName), 0)
            End If
            Me.LstSheets.SelectedIndex = i
        End If
        Me.LstSheets.Select()
    End Sub

    Private Sub BtnSelect_Click(sender As Object, e As EventArgs) Handles BtnSelect.Click
        If Me.LstSheets.SelectedIndex < 0 Then
            MessageBox.Show("シートが選択されていません")
            Return
        End If
        Me.SelectedSheet = CType(Me._Book.GetSheetAt(Me.LstSheets.SelectedIndex), XSSFSheet)
        Me.Close()
    End Sub

    Private Sub LstSheets_DoubleClick(sender As Object, e As EventArgs) Handles LstSheets.DoubleClick
        If Me.LstSheets.SelectedIndex >= 0 Then
            BtnSelect_Click(sender, e)
        End If
    End Sub

    Private Sub BtnBack_Click(sender As Object, e As EventArgs) Handles BtnBack.Click
        Me.Close()
    End Sub

End Class
