''' <summary>
''' Runs the file-source setup as a step loop. The constructor marks the runner as canceled and
''' starts at PATH. Run shows the dialog for the current step, passing it this object, and repeats
''' until Step becomes DONE, BACK or CANCEL. DONE sends the runner to DESIGN and BACK sends it to
''' SETUP_SELECT.
''' </summary>
Public Class SetupFile

    Public Runner As Runner
    Public [Step] As EStep


    Public Sub New(runner As Runner)
        Me.Runner = runner
        ' On a CANCEL exit, Run leaves the runner's step unchanged, so this value stays.
        Me.Runner.[Step] = Runner.EStep.CANCEL
        Me.[Step] = EStep.PATH
    End Sub


    Public Sub Run()
        Do

            Select Case Me.[Step]
                Case EStep.DONE
                    Me.Runner.[Step] = Runner.EStep.DESIGN
                    Exit Do
                Case EStep.BACK
                    Me.Runner.[Step] = Runner.EStep.SETUP_SELECT
                    Exit Do
                Case EStep.CANCEL
                    Exit Do
                Case EStep.PATH
                    Dim fm As New FmSetupFile(Me.Runner, Me)
                    fm.ShowDialog()
                    fm.Dispose()
                Case EStep.COLS
                    Dim fm As New FmSetupFileCols(Me.Runner, Me)
                    fm.ShowDialog()
                    fm.Dispose()
            End Select
        Loop

    End Sub


    Public Function DataSrc() As DataSrcFile
        Return Me.Runner.Instance.DataSrcFile
    End Function


    Public Enum EStep

        PATH
        COLS
        DONE
        BACK
        CANCEL
    End Enum
End Class
