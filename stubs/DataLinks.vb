' Stands in for MSDASC.DataLinks, the Windows COM data-link dialog (Microsoft OLE DB Service
' Component, ProgID "DataLinks"), which these machines lack. PromptNew asks for an OLE DB
' connection string typed in and returns an object whose ConnectionString holds it (the real
' dialog returns an ADODB connection), or Nothing when the dialog is cancelled.
Imports System.Runtime.InteropServices
Imports System.Windows.Forms
Imports System.Drawing

Namespace MSDASC

    <ProgId("DataLinks")>
    Public Class DataLinks

        ''' <summary>What PromptNew returns: only the connection string is carried.</summary>
        Public Class Connection
            Public Property ConnectionString As String
        End Class

        Public Function PromptNew() As Object
            Using fm As New Form()
                fm.Text = "データ リンク プロパティ"
                fm.FormBorderStyle = FormBorderStyle.FixedDialog
                fm.StartPosition = FormStartPosition.CenterScreen
                fm.MinimizeBox = False
                fm.MaximizeBox = False
                fm.ClientSize = New Size(480, 110)
                Dim lbl As New Label() With {.Text = "OLE DB 接続文字列", .Location = New Point(12, 12), .AutoSize = True}
                Dim txt As New TextBox() With {.Name = "TxtConString", .Location = New Point(12, 32), .Size = New Size(456, 19)}
                Dim ok As New Button() With {.Text = "OK", .DialogResult = DialogResult.OK, .Location = New Point(262, 72), .Size = New Size(100, 23)}
                Dim cancel As New Button() With {.Text = "キャンセル", .DialogResult = DialogResult.Cancel, .Location = New Point(368, 72), .Size = New Size(100, 23)}
                fm.Controls.AddRange(New Control() {lbl, txt, ok, cancel})
                fm.AcceptButton = ok
                fm.CancelButton = cancel
                If fm.ShowDialog() = DialogResult.OK AndAlso txt.Text.Length > 0 Then
                    Return New Connection() With {.ConnectionString = txt.Text}
                End If
                Return Nothing
            End Using
        End Function

    End Class

End Namespace
