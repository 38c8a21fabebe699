' Stand-in for the outside report engine library (jp.co.teltarix.report): the report design,
' its settings, the filled report and its pages. Only what the program calls is here.
Imports jp.co.teltarix.report.component
Imports jp.co.teltarix.report.data
Imports jp.co.teltarix.report.expression

Namespace jp.co.teltarix.report

    ''' <summary>
    ''' The maps of methods, operators, text formatters and element preprocessors that a report
    ''' evaluates with. A new setting holds the built-in entries.
    ''' </summary>
    Public Class ReportSetting
        Public MethodMap As Dictionary(Of String, Global.jp.co.teltarix.report.method.IMethod) = Global.jp.co.teltarix.report.method.BuiltinMethods.Create()
        Public OperatorMap As Dictionary(Of String, Global.jp.co.teltarix.report.[operator].IOperator) = Global.jp.co.teltarix.report.[operator].BuiltinOperators.Create()
        Public TextFormatterMap As New Dictionary(Of String, textformatter.ITextFormatter) From {
            {"default", New textformatter.DefaultTextFormatter()}
        }
        Public ElementPreprocessorMap As New Dictionary(Of String, elementpreprocessor.IElementPreprocessor)
    End Class

    ''' <summary>
    ''' A report definition (the Hashtable tree the designer writes) read into designs.
    ''' </summary>
    Public Class ReportDesign
        Public Desc As Hashtable
        Public Setting As ReportSetting
        Public GroupDesign As GroupDesign
        Public PaperDesign As PaperDesign

        Public Sub New(ByVal desc As Hashtable, ByVal setting As ReportSetting)
            Me.Desc = desc
            Me.Setting = setting
            Me.PaperDesign = New PaperDesign(desc("paper"))
            Dim g As Hashtable = desc("group")
            ' The definition is kept as it is; a report without a group lays out nothing.
            If g Is Nothing Then g = New Hashtable
            Me.GroupDesign = New GroupDesign(Me, g, Nothing)
        End Sub

        Public ReadOnly Property Memo As String
            Get
                Return Me.Desc("memo")
            End Get
        End Property

        Public ReadOnly Property Caption As String
            Get
                Return Me.Desc("caption")
            End Get
        End Property
    End Class

    ''' <summary>
    ''' A report design filled with data: Fill lays the records out into pages.
    ''' </summary>
    Public Class Report

        Public Enum EScaleUnit
            POINT
            MM
            INCH
        End Enum

        ''' <summary>Where a method may be used; 0 means anywhere.</summary>
        Public Enum EEvalContext
            CONTENT = 1
            PAGE = 2
        End Enum

        ''' <summary>Switches for older behaviour, kept as the settings file sets them.</summary>
        Public Class Compatibility
            Public Shared _4_6_PdfFontBold As Boolean = False
            Public Shared _4_13_2_AverageZero As Boolean = False
            Public Shared _4_32_BlankSubGroup As Boolean = False
            Public Shared _4_34_GdiTextNotMeasureTrailingSpaces As Boolean = False
            Public Shared _4_34_PdfWrapNoRule As Boolean = False
            Public Shared _4_37_EveryPageAllData As Boolean = False
            Public Shared _4_37_WrappedTextNoTrim As Boolean = False
            Public Shared _4_37_ImagePixelScale As Boolean = False
            Public Shared _4_37_Typeset As Boolean = False
        End Class

        Public Design As ReportDesign
        Public GlobalScope As New Dictionary(Of String, Object)
        Public DataSource As IReportDataSource
        Public Pages As List(Of ReportPage) = Nothing

        Public Sub New(ByVal design As ReportDesign)
            Me.Design = design
        End Sub

        Public Sub Fill(ByVal dataSource As IReportDataSource)
            Me.DataSource = New OrderedDataSource(dataSource)
            Me.Pages = (New Layouter(Me)).Run()
            ' Values are taken once every page is known, so totals of pages are right.
            For Each page As ReportPage In Me.Pages
                Me.EvaluatePage(page)
            Next
        End Sub

        ''' <summary>
        ''' Takes the values of a page's elements again; the renderers call it just before they draw
        ''' a page, so methods that answer by the moment (runner.format) are right in each output.
        ''' </summary>
        Public Sub EvaluatePage(ByVal page As ReportPage)
            For Each item As PageItem In page.Items
                item.Data = item.Evaluate(Me, page, Me.Pages.Count)
            Next
        End Sub

        Public Function GetPages() As ReportPages
            Return New ReportPages(Me)
        End Function
    End Class

    ''' <summary>One element placed on a page, with its region in the report's scale unit.</summary>
    Public Class PageItem
        Public Design As ElementDesign
        Public Region As Region
        Public Scope As Scope
        Public Data As Object
        ''' <summary>The value before formatting (exp elements only).</summary>
        Public Value As Object

        Public Function Evaluate(ByVal report As Report, ByVal page As ReportPage, ByVal pageTotal As Integer) As Object
            Dim ev As New Evaluator(report, Me.Scope, page.Index, pageTotal)
            Dim type As String = Me.Design.Get("type")
            Dim value As Object
            If Me.Design.Desc.ContainsKey("exp") Then
                value = ev.Eval(CStr(Me.Design.Get("exp")))
                Me.Value = value
            ElseIf Me.Design.Desc.ContainsKey("text") Then
                Return ev.EvalText(CStr(Me.Design.Get("text")))
            Else
                Return Nothing
            End If
            Return ev.Format(value, Me.Design.Get("formatter"))
        End Function
    End Class

    Public Class ReportPage
        Public Index As Integer
        Public Items As New List(Of PageItem)
        ''' <summary>Records laid out on this page (indexes into the data source).</summary>
        Public Records As New List(Of Integer)
    End Class

    ''' <summary>The pages of a filled report, handed to a renderer.</summary>
    Public Class ReportPages
        Inherits List(Of ReportPage)

        Public Report As Report

        Public Sub New(ByVal report As Report)
            MyBase.New(report.Pages)
            Me.Report = report
        End Sub

        Public Sub Render(ByVal r As Global.jp.co.teltarix.report.renderer.IRenderer)
            r.BeginReport(Me.Report)
            For Each page As ReportPage In Me
                Me.Report.EvaluatePage(page)
                r.RenderPage(Me.Report, page)
            Next
            r.EndReport(Me.Report)
        End Sub

        ''' <summary>Page numbers (0-based) whose values hold the text.</summary>
        Public Function Search(ByVal text As String) As List(Of Integer)
            Dim ret As New List(Of Integer)
            If String.IsNullOrEmpty(text) Then Return ret
            For Each page As ReportPage In Me
                For Each item As PageItem In page.Items
                    If item.Data IsNot Nothing AndAlso item.Data.ToString().IndexOf(text, StringComparison.OrdinalIgnoreCase) >= 0 Then
                        ret.Add(page.Index)
                        Exit For
                    End If
                Next
            Next
            Return ret
        End Function
    End Class

    Public Class ReportUtil
        ''' <summary>Rounds up (away from zero) at the given decimal digit: -3 keeps three decimals.</summary>
        Public Shared Function RoundUp2(ByVal v As Double, ByVal digit As Integer) As Double
            Dim s As Double = Math.Pow(10, -digit)
            Return Math.Sign(v) * Math.Ceiling(Math.Abs(v) * s - 0.0000001) / s
        End Function

        ''' <summary>Rounds down (towards zero) at the given decimal digit.</summary>
        Public Shared Function RoundDown(ByVal v As Double, ByVal digit As Integer) As Double
            Dim s As Double = Math.Pow(10, -digit)
            Return Math.Sign(v) * Math.Floor(Math.Abs(v) * s + 0.0000001) / s
        End Function

        Public Shared Function ToPoint(ByVal v As Single, ByVal unit As Report.EScaleUnit) As Single
            Select Case unit
                Case Report.EScaleUnit.MM
                    Return v * 72.0F / 25.4F
                Case Report.EScaleUnit.INCH
                    Return v * 72.0F
            End Select
            Return v
        End Function

        Public Shared Function ToSingle(ByVal v As Object, ByVal def As Single) As Single
            If v Is Nothing OrElse TypeOf v Is DBNull Then Return def
            Try
                Return CSng(v)
            Catch
                Return def
            End Try
        End Function
    End Class

End Namespace
