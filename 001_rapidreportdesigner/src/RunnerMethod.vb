Imports jp.co.teltarix.report
Imports jp.co.teltarix.report.expression
Imports jp.co.teltarix.report.method

''' <summary>
''' 式の中で実行時の情報を返すメソッド（キー "runner"）
''' runner("format") : 出力形式（"preview", "print", "pdf", "excel"。描画中のみ）
''' runner("cond")   : データベースの抽出条件の文章
''' runner("file_name") : 取り込んだファイルの名前
''' </summary>
Public Class RunnerMethod
    Implements IMethod

    ''' <summary>
    ''' 実行時の情報
    ''' </summary>
    Public Class InstanceClass
        ''' <summary>出力形式</summary>
        Public Format As String = Nothing
        ''' <summary>抽出条件</summary>
        Public Cond As String = Nothing
        ''' <summary>ファイル名</summary>
        Public FileName As String = Nothing
    End Class

    ''' <summary>
    ''' 実行時の情報
    ''' </summary>
    Public Instance As New InstanceClass

    Public Sub New()
    End Sub

    ''' <summary>
    ''' 実行時の情報をすべて消去する
    ''' </summary>
    Public Sub Clear()
        ' Replaces the whole holder instead of resetting its fields, so every key reads as Nothing
        ' until set again; code that kept a reference to the old Instance still sees the old
        ' values.
        Me.Instance = New InstanceClass
    End Sub

    Public Function Exec(ByVal evaluator As Evaluator, ByVal param As String, ByVal scope As String, ByVal unit As String) As Object Implements IMethod.Exec
        ' Any other key, Nothing included, falls through to Nothing, the same result as a known
        ' key whose value was never set.
        Select Case param
            Case "format"
                Return Me.Instance.Format
            Case "cond"
                Return Me.Instance.Cond
            Case "file_name"
                Return Me.Instance.FileName
        End Select
        Return Nothing
    End Function

    ''' <summary>
    ''' どの文脈でも使える
    ''' </summary>
    Public Function GetAvaliableContext() As Report.EEvalContext Implements IMethod.GetAvaliableContext
        ' The zero value of EEvalContext, which the summary above reads as usable in every
        ' context.
        Return 0
    End Function

End Class
