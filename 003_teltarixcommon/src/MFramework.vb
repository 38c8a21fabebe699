' Holds a run-time flag that stays False until InitializeFramework is called. Also shows an
' exception's message, declaring class, method name and stack trace in a message box, one per
' line.
Imports System.Reflection
Imports System.Reflection.Assembly
Imports System.Security.Cryptography
Imports Newtonsoft
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq
Imports System.Data.OleDb
Imports NVelocity
Imports NVelocity.App
Imports NVelocity.Runtime
Imports System.Windows.Forms.DataFormats
Imports System.Web
Imports teltarix.table

Public Module MFramework
    Public RunTimeMode As Boolean = False

    Public Sub InitializeFramework()
        RunTimeMode = True
    End Sub
    Public Sub ExceptionHandler(ByVal ex As Exception)
        MessageBox.Show("【例外発生】" & vbCrLf & _
                            " メッセージ:" & ex.Message & vbCrLf & _
                            " 発生クラス:" & ex.TargetSite.DeclaringType.FullName & vbCrLf & _
                            " メソッド名:" & ex.TargetSite.Name & vbCrLf & _
                            " スタックトレース:" & ex.StackTrace)
    End Sub
End Module
