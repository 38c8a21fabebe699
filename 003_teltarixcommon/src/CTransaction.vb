' Wraps one database connection and its open transaction. The constructors take a connection from
' the factory and begin a transaction; when QueryRetry is set, a failure clears the pool and the
' whole attempt is retried once. Commit first lets an attached IExclude update its serial inside
' the transaction. Dispose rolls back anything not yet committed and always closes the connection.
' The merge fields are read by CSQLFactory.GetLastMergeId.
Imports System.Data
''' <summary>
''' 2009/12/07
''' CTransaction is a facade for an ADO.NET connection and its transaction.
''' </summary>
Public Class CTransaction
    Implements IDisposable

    Public con As IDbConnection
    Public trans As IDbTransaction
    ''' <summary>
    ''' Starts as NONE, so GetLastMergeId throws until a merge type is recorded here.
    ''' </summary>
    Public LastMergeType As MEnum.EMergeType = MEnum.EMergeType.NONE
    Public LastInsertID As Decimal
    Public LastUpdateID As Decimal
    Public Exclude As IExclude = Nothing

    ''' <summary>
    ''' True from a successful begin until Commit or RollBack, so a Dispose after Commit does not
    ''' attempt a rollback.
    ''' </summary>
    Private validTransaction As Boolean = False

    Friend Sub New(ByRef conFactory As CConnectionFactory, ByVal il As System.Data.IsolationLevel)
        ' With QueryRetry on there are at most two attempts; with it off, the first failure is
        ' rethrown.
        Dim retry As Boolean = FrameworkSettings.MFrameworkSettings.QueryRetry
        While True
            Try
                con = conFactory.GetConnection
                trans = con.BeginTransaction(il)
                validTransaction = True
                Exit While
            Catch ex As System.Exception
                ' A connection obtained before BeginTransaction failed is closed here, so the
                ' retry starts from a fresh connection.
                If con IsNot Nothing Then
                    con.Close()
                    con = Nothing
                End If
                '接続プールをクリアし再接続
                conFactory.ClearPool()
                If retry Then
                    retry = False
                Else
                    Throw ex
                End If
            End Try
        End While
    End Sub

    Friend Sub New(ByRef conFactory As CConnectionFactory)
        Dim retry As Boolean = FrameworkSettings.MFrameworkSettings.QueryRetry
        While True
            Try
                con = conFactory.GetConnection
                trans = con.BeginTransaction
                validTransaction = True
                Exit While
            Catch ex As Exception
                If con IsNot Nothing Then
                    con.Close()
                    con = Nothing
                End If
                '接続プールをクリアし再接続
                conFactory.ClearPool()
                If retry Then
                    retry = False
                Else
                    Throw ex
                End If
            End Try
        End While
    End Sub

    Public Sub Commit()
        If Exclude IsNot Nothing Then
            ' The serial update runs on this transaction before the commit, so it commits or fails
            ' together with the data.
            Exclude.UpdateSerial(Me)
        End If
        trans.Commit()
        validTransaction = False
    End Sub

    Public Sub RollBack()
        If validTransaction Then
            trans.Rollback()
            validTransaction = False
        End If
    End Sub

#Region "IDisposable Support"
    Private disposedValue As Boolean = False        ' To detect redundant calls

    ' This code added by Visual Basic to correctly implement the disposable pattern.
    Protected Overridable Sub Dispose(ByVal disposing As Boolean)
        ' RollBack sits inside Try so that con.Close still runs if the rollback throws.
        If Not Me.disposedValue Then
            Try
                RollBack()
            Finally
                con.Close()
                Me.disposedValue = True
            End Try
        End If
        Me.disposedValue = True
    End Sub

    ' This code added by Visual Basic to correctly implement the disposable pattern.
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Do not change this code.  Put cleanup code in Dispose(ByVal disposing As Boolean) above.
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
#End Region

End Class
