''' <summary>
''' Runs the database setup wizard as a state loop. Run shows the form for the current Step, and
''' each form (which receives this object) or the query builder moves Step on until DONE, BACK or
''' CANCEL ends the loop. Runner.Step is set to CANCEL up front and is replaced only on DONE
''' (design) or BACK (setup selection). The forms share the data source through DataSrc.
''' </summary>
Public Class SetupDB
    Public Runner As Runner
    Public [Step] As EStep

    Public Enum EStep
        SWITCH

        [SELECT]
        QUERYBUILDER
        QUERYEDIT
        COLS

        DONE

        BACK
        CANCEL
    End Enum

    Public Sub New(runner As Runner)
        Me.Runner = runner
        ' Leaving by any path other than DONE or BACK therefore reports cancel.
        Me.Runner.Step = rapidreport.designer.Runner.EStep.CANCEL
        Me.Step = EStep.SELECT
    End Sub

    Public Sub Run()
        While True
            Me.Runner.Controller.LeaveEdit()
            Select Case Me.Step
                Case EStep.DONE
                    Me.Runner.Step = rapidreport.designer.Runner.EStep.DESIGN
                    Return
                Case EStep.BACK
                    Me.Runner.Step = rapidreport.designer.Runner.EStep.SETUP_SELECT
                    Return
                Case EStep.CANCEL
                    Return
                Case EStep.SWITCH
                    ' SWITCH picks the next real step: with no connection string it goes to
                    ' selection, otherwise it follows the data source's build or edit mode.
                    If DataSrc.ConString Is Nothing Then
                        [Step] = EStep.SELECT
                    Else
                        Select Case DataSrc.Mode
                            Case DataSrcDB.EMode.BUILD
                                [Step] = EStep.QUERYBUILDER
                            Case DataSrcDB.EMode.EDIT
                                [Step] = EStep.QUERYEDIT
                        End Select
                    End If
                Case EStep.SELECT
                    Dim fm As New FmSetupDBSelect(Runner, Me)
                    fm.ShowDialog()
                    ' The loop dispatches again on whatever Step the form left.
                    Continue While
                Case EStep.QUERYBUILDER
                    _RunQueryBuilder()
                    Continue While
                Case EStep.QUERYEDIT
                    Dim fm As New FmSetupDBQueryEdit(Runner, Me)
                    fm.ShowDialog()
                    Continue While
                Case EStep.COLS
                    Dim fm As New FmSetupDBCols(Runner, Me)
                    fm.ShowDialog()
            End Select
        End While
    End Sub

    Public Function DataSrc() As DataSrcDB
        Return Runner.Instance.DataSrcDB
    End Function

    ''' <summary>
    ''' On OK, columns are fetched for the query built with the data source's provider and replace
    ''' Runner.Instance.Cols, then the wizard moves to column setup.
    ''' </summary>
    Private Sub _RunQueryBuilder()
        Dim builder As New QueryBuilder(Me)
        Try
            builder.Run()
            Select Case builder.Result
                Case QueryBuilder.EResult.OK
                    With DataSrc()
                        Dim provider As DataProvider = .GetDataProvider()
                        Dim cols As Fetch.Cols = Runner.Instance.Cols
                        Runner.Instance.Cols = provider.GetFetchCols(.Query.CreateQuery(Runner, provider, Nothing))
                        If cols IsNot Nothing Then
                            ' The previous column set, captured before replacement, is passed the
                            ' new one via Preserve.
                            cols.Preserve(Runner.Instance.Cols)
                        End If
                    End With
                    [Step] = EStep.COLS
                Case QueryBuilder.EResult.BACK
                    [Step] = EStep.SELECT
                Case Else
                    [Step] = EStep.CANCEL
            End Select
        Catch ex As Exception
            ' Any failure in building or fetching returns the user to source selection.
            [Step] = EStep.SELECT
        End Try
    End Sub

    ''' <summary>
    ''' Trims names, turns blanks into "_" and numbers repeats from 2, e.g. " a", "a", "", ""
    ''' becomes a, a_2, _, __2.
    ''' </summary>
    Private Function _NormalizeCols(cols As ArrayList) As ArrayList
        Dim newCols As New ArrayList()
        For Each col As String In cols
            Dim newCol As String = col.Trim()
            If newCol.Length = 0 Then newCol = "_"
            Dim baseCol As String = newCol
            Dim i As Integer = 2
            While newCols.Contains(newCol)
                newCol = baseCol + "_" + CStr(i)
                i += 1
            End While
            newCols.Add(newCol)
        Next
        Return newCols
    End Function

    ''' <summary>
    ''' Fits a row to the column count: equal lengths return the row itself, longer rows are cut,
    ''' and shorter ones are padded with "" on a copy, so 2 values for 4 columns gain two empty
    ''' strings.
    ''' </summary>
    Private Function _NormalizeDataRow(row As ArrayList, cols As ArrayList) As ArrayList
        If row.Count = cols.Count Then
            Return row
        ElseIf row.Count > cols.Count Then
            Return row.GetRange(0, cols.Count)
        End If
        Dim newRow As New ArrayList(row)
        While newRow.Count < cols.Count
            newRow.Add("")
        End While
        Return newRow
    End Function
End Class
