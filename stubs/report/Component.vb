' Stand-in for the outside report engine library (jp.co.teltarix.report.component): the designs
' of groups, contents and elements read from the report definition, the paper and regions.
Imports System.Runtime.CompilerServices

Namespace jp.co.teltarix.report.component

    ''' <summary>
    ''' A group: its contents are laid out once over all records, or once per record when
    ''' "detail" is set ("page_break" starts each record on a new page, layout.max_count limits
    ''' records per page).
    ''' </summary>
    Public Class GroupDesign
        Public Desc As Hashtable
        Public ReportDesign As ReportDesign
        Public ParentContentDesign As ContentDesign
        Public ContentDesigns As New List(Of ContentDesign)

        Public Sub New(ByVal reportDesign As ReportDesign, ByVal desc As Hashtable, ByVal parentContentDesign As ContentDesign)
            Me.ReportDesign = reportDesign
            Me.Desc = desc
            Me.ParentContentDesign = parentContentDesign
            If TypeOf desc("contents") Is ArrayList Then
                For Each c As Hashtable In desc("contents")
                    Me.ContentDesigns.Add(New ContentDesign(reportDesign, c, Me))
                Next
            End If
        End Sub

        Public ReadOnly Property Detail As Boolean
            Get
                Return CBool(If(Me.Desc("detail"), False))
            End Get
        End Property

        Public ReadOnly Property PageBreak As Boolean
            Get
                Return CBool(If(Me.Desc("page_break"), False))
            End Get
        End Property

        Public ReadOnly Property MaxCount As Integer
            Get
                Dim layout As Hashtable = Me.Desc("layout")
                If layout Is Nothing OrElse layout("max_count") Is Nothing Then Return 0
                Return CInt(layout("max_count"))
            End Get
        End Property

        ''' <summary>Designs of one definition are equal, so a rebuilt ReportDesign keeps map keys.</summary>
        Public Overrides Function Equals(ByVal obj As Object) As Boolean
            Return TypeOf obj Is GroupDesign AndAlso DirectCast(obj, GroupDesign).Desc Is Me.Desc
        End Function

        Public Overrides Function GetHashCode() As Integer
            Return RuntimeHelpers.GetHashCode(Me.Desc)
        End Function
    End Class

    ''' <summary>
    ''' A content: a band of elements with a height (size.initial; with size.rev_initial it
    ''' reaches down to that distance from the bottom), or a holder of a sub-group.
    ''' </summary>
    Public Class ContentDesign
        Public Desc As Hashtable
        Public ReportDesign As ReportDesign
        Public ParentGroupDesign As GroupDesign
        Public GroupDesign As GroupDesign = Nothing
        Public BaseContentDesign As ContentDesign = Nothing

        Public Sub New(ByVal reportDesign As ReportDesign, ByVal desc As Hashtable, ByVal parentGroupDesign As GroupDesign)
            Me.ReportDesign = reportDesign
            Me.Desc = desc
            Me.ParentGroupDesign = parentGroupDesign
            If TypeOf desc("group") Is Hashtable Then
                Me.GroupDesign = New GroupDesign(reportDesign, desc("group"), Me)
            End If
        End Sub

        Public Function GetElementDesigns() As List(Of ElementDesign)
            Dim ret As New List(Of ElementDesign)
            If TypeOf Me.Desc("elements") Is ArrayList Then
                For Each e As Hashtable In Me.Desc("elements")
                    ret.Add(New ElementDesign(e))
                Next
            End If
            Return ret
        End Function

        Public ReadOnly Property EveryPage As Boolean
            Get
                Return CBool(If(Me.Desc("every_page"), False))
            End Get
        End Property

        ''' <summary>
        ''' Height in the scale unit for a band starting at top in a frame ending at bottom.
        ''' Without a size, the lowest element's bottom edge.
        ''' </summary>
        Public Function GetHeight(ByVal top As Single, ByVal bottom As Single) As Single
            Dim size As Hashtable = Me.Desc("size")
            If size IsNot Nothing AndAlso size.ContainsKey("initial") Then
                Dim initial As Single = ReportUtil.ToSingle(size("initial"), 0)
                If CBool(If(size("rev_initial"), False)) Then
                    Return Math.Max(0, bottom - top - initial)
                End If
                Return initial
            End If
            Dim h As Single = 0
            For Each e As ElementDesign In Me.GetElementDesigns()
                Dim layout As Hashtable = e.Get("layout")
                If layout Is Nothing Then Continue For
                For Each k As String In {"y1", "y2"}
                    If Not CBool(If(layout("rev_" & k), False)) Then
                        h = Math.Max(h, ReportUtil.ToSingle(layout(k), 0))
                    End If
                Next
            Next
            Return h
        End Function

        ''' <summary>True when the height is fixed by size (not grown by a sub-group).</summary>
        Public ReadOnly Property HasSize As Boolean
            Get
                Dim size As Hashtable = Me.Desc("size")
                Return size IsNot Nothing AndAlso size.ContainsKey("initial")
            End Get
        End Property

        Public Overrides Function Equals(ByVal obj As Object) As Boolean
            Return TypeOf obj Is ContentDesign AndAlso DirectCast(obj, ContentDesign).Desc Is Me.Desc
        End Function

        Public Overrides Function GetHashCode() As Integer
            Return RuntimeHelpers.GetHashCode(Me.Desc)
        End Function
    End Class

    ''' <summary>An element of a content (type, layout, exp/text, font, rect, ...).</summary>
    Public Class ElementDesign
        Public Desc As Hashtable

        Public Sub New(ByVal desc As Hashtable)
            Me.Desc = desc
        End Sub

        ''' <summary>The value at key; "a.b" reaches into a nested table.</summary>
        Public Function [Get](ByVal key As String) As Object
            Dim o As Object = Me.Desc
            For Each k As String In key.Split("."c)
                If Not TypeOf o Is Hashtable Then Return Nothing
                o = DirectCast(o, Hashtable)(k)
            Next
            Return o
        End Function

        ''' <summary>
        ''' The element's region inside the content region: each edge counts from the left/top,
        ''' or from the right/bottom when its rev_ flag is set.
        ''' </summary>
        Public Function GetRegion(ByVal contentRegion As Region) As Region
            Dim layout As Hashtable = Me.Get("layout")
            If layout Is Nothing Then layout = New Hashtable
            Dim pos = Function(k As String, near As Single, far As Single) As Single
                          Dim v As Single = ReportUtil.ToSingle(layout(k), 0)
                          If CBool(If(layout("rev_" & k), False)) Then Return far - v
                          Return near + v
                      End Function
            Return New Region(pos("x1", contentRegion.Left, contentRegion.Right),
                              pos("y1", contentRegion.Top, contentRegion.Bottom),
                              pos("x2", contentRegion.Left, contentRegion.Right),
                              pos("y2", contentRegion.Top, contentRegion.Bottom))
        End Function
    End Class

    ''' <summary>The paper: type (a3, a4, a5, b4, b5) or size, landscape, margin, scale unit.</summary>
    Public Class PaperDesign
        Public Desc As Hashtable
        Public ScaleUnit As Report.EScaleUnit = Report.EScaleUnit.POINT
        Public Landscape As Boolean = False
        ''' <summary>Portrait size in the scale unit.</summary>
        Public Size As SizeF
        Public Margin As Region

        Private Shared ReadOnly _Sizes As New Dictionary(Of String, SizeF) From {
            {"a3", New SizeF(842, 1192)}, {"a4", New SizeF(595, 842)}, {"a5", New SizeF(420, 595)},
            {"b4", New SizeF(728, 1031)}, {"b5", New SizeF(515, 728)},
            {"letter", New SizeF(612, 792)}, {"legal", New SizeF(612, 1008)}}

        Public Sub New(ByVal desc As Hashtable)
            If desc Is Nothing Then desc = New Hashtable
            Me.Desc = desc
            Select Case CStr(If(desc("scale_unit"), "point")).ToLower()
                Case "mm"
                    Me.ScaleUnit = Report.EScaleUnit.MM
                Case "inch"
                    Me.ScaleUnit = Report.EScaleUnit.INCH
            End Select
            Me.Landscape = CBool(If(desc("landscape"), False))
            Dim sz As Hashtable = desc("size")
            If sz IsNot Nothing Then
                Me.Size = New SizeF(ReportUtil.ToSingle(sz("width"), 0), ReportUtil.ToSingle(sz("height"), 0))
            Else
                Dim pt As SizeF = _Sizes("a4")
                Dim type As String = If(desc("type"), "a4").ToString().ToLower()
                If _Sizes.ContainsKey(type) Then pt = _Sizes(type)
                Dim f As Single = ReportUtil.ToPoint(1, Me.ScaleUnit)
                Me.Size = New SizeF(pt.Width / f, pt.Height / f)
            End If
            Dim m As Hashtable = desc("margin")
            If m Is Nothing Then m = New Hashtable
            Me.Margin = New Region(ReportUtil.ToSingle(m("left"), 0), ReportUtil.ToSingle(m("top"), 0),
                                   ReportUtil.ToSingle(m("right"), 0), ReportUtil.ToSingle(m("bottom"), 0))
        End Sub

        ''' <summary>The page size as printed (landscape turns it), in the scale unit.</summary>
        Public Function GetPageSize() As SizeF
            If Me.Landscape Then Return New SizeF(Me.Size.Height, Me.Size.Width)
            Return Me.Size
        End Function

        ''' <summary>The page inside its margins, in the scale unit.</summary>
        Public Function GetContentRegion() As Region
            Dim s As SizeF = Me.GetPageSize()
            Return New Region(Me.Margin.Left, Me.Margin.Top, s.Width - Me.Margin.Right, s.Height - Me.Margin.Bottom)
        End Function
    End Class

    Public Class Region
        Public Left As Single
        Public Top As Single
        Public Right As Single
        Public Bottom As Single

        Public Sub New()
        End Sub

        Public Sub New(ByVal left As Single, ByVal top As Single, ByVal right As Single, ByVal bottom As Single)
            Me.Left = left
            Me.Top = top
            Me.Right = right
            Me.Bottom = bottom
        End Sub

        Public Function GetWidth() As Single
            Return Me.Right - Me.Left
        End Function

        Public Function GetHeight() As Single
            Return Me.Bottom - Me.Top
        End Function

        ''' <summary>This region with its coordinates turned from the report's scale unit into points.</summary>
        Public Function ToPointScale(ByVal reportDesign As ReportDesign) As Region
            Dim u As Report.EScaleUnit = reportDesign.PaperDesign.ScaleUnit
            Return New Region(ReportUtil.ToPoint(Me.Left, u), ReportUtil.ToPoint(Me.Top, u),
                              ReportUtil.ToPoint(Me.Right, u), ReportUtil.ToPoint(Me.Bottom, u))
        End Function

        Public Function ToRectangleF() As RectangleF
            Return RectangleF.FromLTRB(Math.Min(Me.Left, Me.Right), Math.Min(Me.Top, Me.Bottom),
                                       Math.Max(Me.Left, Me.Right), Math.Max(Me.Top, Me.Bottom))
        End Function
    End Class

End Namespace
