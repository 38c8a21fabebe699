''' <summary>
''' Exception type that carries only a caller-supplied message.
''' </summary>
Public Class RunnerException
    Inherits Exception
    Public Sub New(message As String)
        MyBase.New(message)
    End Sub

End Class
