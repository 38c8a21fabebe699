''' <summary>
''' 最近使ったファイルのメニュー項目。表示はファイル名、Pathにフルパスを持ちます。
''' </summary>
Public Class RecentFileMenu
    Inherits ToolStripMenuItem

    ''' <summary>ファイルパス</summary>
    Public Path As String

    ''' <summary>
    ''' The menu shows only the file name; the tooltip shows the full path.
    ''' </summary>
    Public Sub New(ByVal path As String)
        MyBase.New(IO.Path.GetFileName(path))
        Me.Path = path
        Me.ToolTipText = path
    End Sub
End Class
