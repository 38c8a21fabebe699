Imports System.Data.Odbc

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' The pieces a program hands the library (as 001's Main.vb does): a provider factory, a table
''' provider, an input table, an input control, a form with a function-key bar, and a connection
''' factory over ODBC.
''' </summary>
Public Class TestProviderFactory
    Implements IInputProviderFactory
    ''' <summary>With ClassicCombo a COMBO gets the plain combo box instead of the table one.</summary>
    Public ClassicCombo As Boolean = False

    ''' <summary>
    ''' Maps each control type to a provider; any type not listed gets the default provider. COMBO,
    ''' NUMBER and TEXT each get a new TestTableProvider for the tables they open. COMBO and LABEL
    ''' get this factory itself, so fields they nest keep the same ClassicCombo choice.
    ''' </summary>
    Public Function [Get](schema As CInputSchema, controlType As MEnum.EControlType, Optional nested As Boolean = False) As IInputProvider Implements IInputProviderFactory.Get
        Select Case controlType
            Case MEnum.EControlType.CHECK : Return New CCheckInputProvider(schema, nested)
            Case MEnum.EControlType.COMBO
                If ClassicCombo Then Return New CComboInputProvider(schema, Me, New TestTableProvider, nested)
                Return New CRichComboInputProvider(schema, Me, New TestTableProvider, nested)
            Case MEnum.EControlType.DATE : Return New CDateInputProvider(schema, nested)
            Case MEnum.EControlType.LABEL : Return New CLabelInputProvider(schema, Me, nested)
            Case MEnum.EControlType.NUMBER : Return New CNumberInputProvider(schema, New TestTableProvider, nested)
            Case MEnum.EControlType.POSTAL : Return New CPostalInputProvider(schema, nested)
            Case MEnum.EControlType.TEXT : Return New CTextInputProvider(schema, New TestTableProvider, nested)
            Case Else : Return New CDefaultInputProvider(schema, nested)
        End Select
    End Function
End Class

''' <summary>
''' Tables opened by providers are TestInputTable, and their fields are built through
''' TestFieldProvider.
''' </summary>
Public Class TestTableProvider
    Implements ITableProvider
    Public Function CreateTable() As UInputTableBase Implements ITableProvider.CreateTable
        Return New TestInputTable
    End Function
    Public Function CreateFieldProvider(schema As CInputSchema) As CInputFieldProviderBase Implements ITableProvider.CreateFieldProvider
        Return New TestFieldProvider(schema)
    End Function
End Class

Public Class TestFieldProvider
    Inherits CInputFieldProviderBase
    Public Sub New(schema As CInputSchema)
        MyBase.New(schema)
    End Sub
    ''' <summary>
    ''' Each call returns a fresh factory with ClassicCombo left False. Fields inside tables
    ''' therefore always get the table combo, whatever the outer TestInput asked for.
    ''' </summary>
    Public Overrides Function GetProviderFactory() As IInputProviderFactory
        Return New TestProviderFactory
    End Function
End Class

Public Class TestInputTable
    Inherits UInputTableBase
    ''' <summary>
    ''' Every record's fields resolve to TestProviderFactory through TestFieldProvider, the same way
    ''' the table provider's fields do.
    ''' </summary>
    Public Class RecordProvider
        Inherits CInputRecordProviderBase
        Protected Overrides Function GetInputFieldProvider(schema As CInputSchema) As CInputFieldProviderBase
            Return New TestFieldProvider(schema)
        End Function
    End Class
End Class

Public Class TestInput
    Inherits UInputBase
    Public ClassicCombo As Boolean
    ''' <summary>
    ''' The shared constructor initialises the framework once, before the first TestInput is built.
    ''' </summary>
    Shared Sub New()
        MFramework.InitializeFramework()
    End Sub
    Public Overrides Function GetProviderFactory() As IInputProviderFactory
        ' ClassicCombo is copied into each new factory. A later change affects only providers
        ' obtained after it.
        Return New TestProviderFactory With {.ClassicCombo = ClassicCombo}
    End Function
End Class

Public Class TestFunctionKey
    Inherits UFunctionKey
    Public Overrides Sub CreateButtons()
        ' Two 60 by 30 buttons sit side by side, F1 at x 0 and F2 at x 60.
        addButton(Keys.F1, New Size(60, 30), New Point(0, 0))
        addButton(Keys.F2, New Size(60, 30), New Point(60, 0))
    End Sub
End Class

Public Class TestProc
    Inherits CFunctionProc
    ''' <summary>
    ''' Counts how many times Proc runs, so a test can check that a key or button reached it. The
    ''' process validates first and cannot be selected.
    ''' </summary>
    Public Calls As Integer
    Public Overrides ReadOnly Property Caption As String
        Get
            Return "Run"
        End Get
    End Property
    Public Overrides ReadOnly Property CauseValidation As Boolean
        Get
            Return True
        End Get
    End Property
    Public Overrides ReadOnly Property Selectable As Boolean
        Get
            Return False
        End Get
    End Property
    Public Overrides Sub Proc(form As UForm)
        Calls += 1
    End Sub
End Class

Public Class TestForm
    Inherits UForm
    ''' <summary>
    ''' Message ids are collected instead of being shown, so a test can assert on them, for example
    ''' through Messages.Last.
    ''' </summary>
    Public Messages As New List(Of Object)
    Public Overrides Sub ShowMessage(messageId As Object, Optional messageParams As List(Of String) = Nothing)
        Messages.Add(messageId)
    End Sub

    ''' <summary>Shows the form with the given controls stacked, so UForm's load runs.</summary>
    ''' <summary>Runs the message loop for the given time (timers, queued closes).</summary>
    Public Shared Sub Pump(ms As Integer)
        ' Calls DoEvents with 10 ms sleeps until ms have passed. A value of zero or less returns
        ' at once.
        Dim sw = Stopwatch.StartNew
        Do While sw.ElapsedMilliseconds < ms
            Application.DoEvents()
            Threading.Thread.Sleep(10)
        Loop
    End Sub

    Public Shared Function Open(ParamArray controls() As Control) As TestForm
        ' The framework is initialised here too, because controls other than TestInput skip
        ' TestInput's shared constructor.
        MFramework.InitializeFramework()
        Dim f As New TestForm With {.Width = 640, .Height = 480, .StartPosition = FormStartPosition.Manual}
        Dim y As Integer = 4
        For Each c In controls
            ' Controls are stacked at x 4, starting at y 4 and going 30 pixels lower each time,
            ' whatever their height.
            c.Location = New Point(4, y)
            y += 30
            f.Controls.Add(c)
        Next
        ' Show followed by DoEvents lets the form's load run before the caller uses it. The caller
        ' disposes the form, through Using in these tests.
        f.Show()
        Application.DoEvents()
        Return f
    End Function
End Class

''' <summary>The library's caller hands in the connection factory; this one is over ODBC.</summary>
Public Class OdbcConnectionFactory
    Inherits CConnectionFactory
    Public Sub New(cs As String)
        ' connectionString is the base class's field, which the base presumably uses when it opens
        ' connections made by createConnection.
        connectionString = cs
    End Sub
    Protected Overrides Function createConnection() As IDbConnection
        Return New OdbcConnection
    End Function
    Protected Overrides Function createCommand() As IDbCommand
        Return New OdbcCommand
    End Function
    Protected Overrides Function createDataAdapter() As IDbDataAdapter
        Return New OdbcDataAdapter
    End Function
    ''' <summary>
    ''' Releases the ODBC driver manager's pooled connections.
    ''' </summary>
    Public Overrides Sub ClearPool()
        OdbcConnection.ReleaseObjectPool()
    End Sub
End Class
