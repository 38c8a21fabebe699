Imports teltarix.common
Imports jp.co.teltarix.report
Imports jp.co.teltarix.report.component

''' <summary>
''' The rest of DesignerUtil (DescUtil.vb holds the first part).
''' </summary>
Public Partial Module DesignerUtil

#Region "評価版要素"
    ''' <summary>評価版要素の印</summary>
    Public Const TRIAL_KEY As String = "trial"

    ''' <summary>
    ''' Returns a copy of the report with the trial mark added to the first content of the top
    ''' group. The given table is left as it is.
    ''' </summary>
    Public Function AddTrialElement(ByVal desc As Hashtable) As Hashtable
        Dim ret As Hashtable = DirectCast(CloneDesc(desc), Hashtable)
        RemoveTrialElement(ret)
        If Not TypeOf ret("group") Is Hashtable Then
            ret("group") = GetInitialGroupDesc()
        End If
        Dim group As Hashtable = ret("group")
        If Not TypeOf group("contents") Is ArrayList OrElse CType(group("contents"), ArrayList).Count = 0 Then
            group("contents") = New ArrayList From {GetInitialContentDesc()}
        End If
        Dim content As Hashtable = CType(group("contents"), ArrayList)(0)
        If Not TypeOf content("elements") Is ArrayList Then
            content("elements") = New ArrayList
        End If
        CType(content("elements"), ArrayList).Add(New Hashtable From {
            {"type", "text"},
            {TRIAL_KEY, True},
            {"layout", New Hashtable From {{"x1", 0}, {"y1", 0}, {"x2", 0}, {"rev_x2", True}, {"y2", 20}}},
            {"halign", "right"},
            {"valign", "center"},
            {"text", "評価版"}
        })
        Return ret
    End Function

    ''' <summary>
    ''' Removes every element marked as trial, at every depth of the report. The table is changed
    ''' in place.
    ''' </summary>
    Public Sub RemoveTrialElement(ByVal desc As Hashtable)
        If desc Is Nothing Then
            Return
        End If
        _RemoveTrialElement_Group(desc("group"))
    End Sub

    Private Sub _RemoveTrialElement_Group(ByVal group As Object)
        If Not TypeOf group Is Hashtable Then
            Return
        End If
        If Not TypeOf group("contents") Is ArrayList Then
            Return
        End If
        For Each content As Object In group("contents")
            If TypeOf content Is Hashtable Then
                Dim elements As Object = content("elements")
                If TypeOf elements Is ArrayList Then
                    For i As Integer = CType(elements, ArrayList).Count - 1 To 0 Step -1
                        Dim e As Object = elements(i)
                        If TypeOf e Is Hashtable AndAlso True.Equals(CType(e, Hashtable)(TRIAL_KEY)) Then
                            CType(elements, ArrayList).RemoveAt(i)
                        End If
                    Next
                End If
                _RemoveTrialElement_Group(content("group"))
            End If
        Next
    End Sub
#End Region

#Region "記述の操作"
    ''' <summary>
    ''' Deep copy of hashes and lists. Other values are shared.
    ''' </summary>
    Public Function CloneDesc(ByVal desc As Object) As Object
        If TypeOf desc Is Hashtable Then
            Dim ret As New Hashtable
            For Each key As Object In CType(desc, Hashtable).Keys
                ret.Add(key, CloneDesc(desc(key)))
            Next
            Return ret
        ElseIf TypeOf desc Is ArrayList Then
            Dim ret As New ArrayList
            For Each v As Object In CType(desc, ArrayList)
                ret.Add(CloneDesc(v))
            Next
            Return ret
        End If
        Return desc
    End Function

    ''' <summary>
    ''' Deep comparison of hashes and lists. Numbers compare by value whatever their type.
    ''' </summary>
    Public Function DescEq(ByVal a As Object, ByVal b As Object) As Boolean
        If a Is Nothing OrElse b Is Nothing Then
            Return a Is Nothing AndAlso b Is Nothing
        End If
        If TypeOf a Is Hashtable Then
            If Not TypeOf b Is Hashtable Then Return False
            Dim ha As Hashtable = a
            Dim hb As Hashtable = b
            If ha.Count <> hb.Count Then Return False
            For Each key As Object In ha.Keys
                If Not hb.ContainsKey(key) Then Return False
                If Not DescEq(ha(key), hb(key)) Then Return False
            Next
            Return True
        End If
        If TypeOf a Is ArrayList Then
            If Not TypeOf b Is ArrayList Then Return False
            Dim la As ArrayList = a
            Dim lb As ArrayList = b
            If la.Count <> lb.Count Then Return False
            For i As Integer = 0 To la.Count - 1
                If Not DescEq(la(i), lb(i)) Then Return False
            Next
            Return True
        End If
        If _IsNumber(a) AndAlso _IsNumber(b) Then
            Return CDec(a) = CDec(b)
        End If
        Return a.Equals(b)
    End Function

    Private Function _IsNumber(ByVal v As Object) As Boolean
        Select Case Type.GetTypeCode(v.GetType())
            Case TypeCode.Byte, TypeCode.SByte, TypeCode.Int16, TypeCode.UInt16, TypeCode.Int32, TypeCode.UInt32,
                 TypeCode.Int64, TypeCode.UInt64, TypeCode.Single, TypeCode.Double, TypeCode.Decimal
                Return True
        End Select
        Return False
    End Function

    ''' <summary>
    ''' An empty string becomes Nothing. Any other value is returned as it is.
    ''' </summary>
    Public Function EmptyToNull(ByVal s As String) As String
        If String.IsNullOrEmpty(s) Then
            Return Nothing
        End If
        Return s
    End Function
#End Region

#Region "複数要素のプロパティ"
    ''' <summary>
    ''' The element types of the given elements, each once, in the order first met.
    ''' </summary>
    Public Function GetTypes(ByVal elementDescs As List(Of Hashtable)) As List(Of String)
        Dim ret As New List(Of String)
        For Each desc As Hashtable In elementDescs
            Dim type As String = desc("type")
            If Not ret.Contains(type) Then
                ret.Add(type)
            End If
        Next
        Return ret
    End Function

    ''' <summary>
    ''' An element type definition holding only the properties every given type has, in the
    ''' order of the first type. Its "type" is set only when a single type is given.
    ''' </summary>
    Public Function MergePropertyDefs(ByVal env As Environment, ByVal types As List(Of String)) As Hashtable
        Dim defs As New List(Of Hashtable)
        For Each type As String In types
            defs.Add(env.GetElementType(type))
        Next
        Dim ret As New Hashtable
        If types.Count = 1 Then
            ret("type") = types(0)
        End If
        For Each listKey As String In New String() {"base_properties", "properties", "base_properties2"}
            Dim merged As New ArrayList
            If defs.Count > 0 AndAlso defs(0)(listKey) IsNot Nothing Then
                For Each prop As Hashtable In defs(0)(listKey)
                    Dim common As Boolean = True
                    For i As Integer = 1 To defs.Count - 1
                        If Not _HasProperty(defs(i), prop("key")) Then
                            common = False
                            Exit For
                        End If
                    Next
                    If common Then
                        merged.Add(prop)
                    End If
                Next
            End If
            ret(listKey) = merged
        Next
        Return ret
    End Function

    Private Function _HasProperty(ByVal def As Hashtable, ByVal key As String) As Boolean
        For Each listKey As String In New String() {"base_properties", "properties", "base_properties2"}
            If def(listKey) IsNot Nothing Then
                For Each prop As Hashtable In def(listKey)
                    If prop("key") = key Then
                        Return True
                    End If
                Next
            End If
        Next
        Return False
    End Function

    ''' <summary>
    ''' A description holding, for each property of the merged definition (a dotted key is a
    ''' path into nested hashes), the value all the elements share. A property whose values differ is left out. "type" is kept when every
    ''' element has the same type.
    ''' </summary>
    Public Function MergeDescs(ByVal def As Hashtable, ByVal elementDescs As List(Of Hashtable)) As Hashtable
        Dim ret As New Hashtable
        If elementDescs.Count = 0 Then
            Return ret
        End If
        Dim keys As New List(Of String)
        keys.Add("type")
        For Each prop As Hashtable In GetAllProperties(def)
            If Not keys.Contains(prop("key")) Then
                keys.Add(prop("key"))
            End If
        Next
        For Each key As String In keys
            Dim first As Object = Properties.GetPath(elementDescs(0), key)
            Dim same As Boolean = True
            For i As Integer = 1 To elementDescs.Count - 1
                If Not DescEq(first, Properties.GetPath(elementDescs(i), key)) Then
                    same = False
                    Exit For
                End If
            Next
            If same AndAlso first IsNot Nothing Then
                Properties.SetPath(ret, key, CloneDesc(first))
            End If
        Next
        Return ret
    End Function
#End Region

#Region "クリップボード"
    ''' <summary>
    ''' JSONテキストを要素に変換した結果
    ''' </summary>
    Public Class JsonToElementResult
        ''' <summary>要素として読めたかどうか</summary>
        Public Valid As Boolean = False
        ''' <summary>要素記述のリスト</summary>
        Public Elements As ArrayList = Nothing
        ''' <summary>貼り付け先の領域</summary>
        Public Region As jp.co.teltarix.report.component.Region = Nothing
    End Class

    ''' <summary>
    ''' Reads text copied from the designer: a list of elements, or one element. Any text that
    ''' is not such JSON gives a result that is not valid.
    ''' </summary>
    Public Function JsonToElement(ByVal text As String, ByVal region As jp.co.teltarix.report.component.Region) As JsonToElementResult
        Dim ret As New JsonToElementResult
        ret.Region = region
        Try
            Dim read As Object = Json.MJson.MakeTree(New IO.StringReader(text))
            If TypeOf read Is Hashtable Then
                read = New ArrayList From {read}
            End If
            Dim elements As ArrayList = RegularizeElementsDesc(read)
            If elements IsNot Nothing Then
                ret.Elements = elements
                ret.Valid = True
            End If
        Catch ex As Exception
        End Try
        Return ret
    End Function

    ''' <summary>
    ''' A column name as written after "." in an expression: a name holding a space, a bracket,
    ''' ":" or a quote (or an empty one) is quoted with ' (a ' inside doubled); other names stay
    ''' as they are.
    ''' </summary>
    Public Function SanitizeField(ByVal colName As String) As String
        If colName Is Nothing Then
            Return Nothing
        End If
        Dim quote As Boolean = (colName.Length = 0)
        For Each c As Char In colName
            If Char.IsWhiteSpace(c) OrElse "():'""".IndexOf(c) >= 0 Then
                quote = True
                Exit For
            End If
        Next
        If quote Then
            Return "'" & colName.Replace("'", "''") & "'"
        End If
        Return colName
    End Function
#End Region

#Region "単位の変換"
    ''' <summary>
    ''' A copy of the report with every length (paper size and margins, content sizes, element
    ''' layouts) converted from the report's scale unit to the given one.
    ''' </summary>
    Public Function TranslateScaleUnit(ByVal reportDesign As ReportDesign, ByVal unit As Report.EScaleUnit) As Hashtable
        Dim ret As Hashtable = DirectCast(CloneDesc(reportDesign.Desc), Hashtable)
        Dim rate As Double = _PointsPerUnit(reportDesign.PaperDesign.ScaleUnit) / _PointsPerUnit(unit)
        If Not TypeOf ret("paper") Is Hashtable Then
            ret("paper") = New Hashtable
        End If
        Dim paper As Hashtable = ret("paper")
        _TranslateKeys(paper("margin"), rate, "top", "left", "bottom", "right")
        _TranslateKeys(paper("size"), rate, "width", "height")
        Select Case unit
            Case Report.EScaleUnit.MM
                paper("scale_unit") = "mm"
            Case Report.EScaleUnit.INCH
                paper("scale_unit") = "inch"
            Case Else
                paper("scale_unit") = "point"
        End Select
        _TranslateGroup(ret("group"), rate)
        Return ret
    End Function

    Private Function _PointsPerUnit(ByVal unit As Report.EScaleUnit) As Double
        Select Case unit
            Case Report.EScaleUnit.MM
                Return 72 / 25.4
            Case Report.EScaleUnit.INCH
                Return 72
        End Select
        Return 1
    End Function

    Private Sub _TranslateKeys(ByVal desc As Object, ByVal rate As Double, ByVal ParamArray keys() As String)
        If Not TypeOf desc Is Hashtable Then
            Return
        End If
        For Each key As String In keys
            If desc(key) IsNot Nothing AndAlso _IsNumber(desc(key)) Then
                desc(key) = Math.Round(CDbl(desc(key)) * rate, 3)
            End If
        Next
    End Sub

    Private Sub _TranslateGroup(ByVal group As Object, ByVal rate As Double)
        If Not TypeOf group Is Hashtable Then
            Return
        End If
        If Not TypeOf group("contents") Is ArrayList Then
            Return
        End If
        For Each content As Object In group("contents")
            If TypeOf content Is Hashtable Then
                _TranslateKeys(content("size"), rate, "initial", "min", "max")
                If TypeOf content("elements") Is ArrayList Then
                    For Each e As Object In content("elements")
                        If TypeOf e Is Hashtable Then
                            _TranslateKeys(e("layout"), rate, "x1", "y1", "x2", "y2")
                        End If
                    Next
                End If
                _TranslateGroup(content("group"), rate)
            End If
        Next
    End Sub
#End Region

#Region "更新確認"
    ''' <summary>
    ''' 更新確認の結果
    ''' </summary>
    Public Class RequestUpdateResult
        ''' <summary>最新バージョン</summary>
        Public Version As String = Nothing
        ''' <summary>お知らせ</summary>
        Public Message As String = Nothing
        ''' <summary>更新されたライセンスキー</summary>
        Public LicenseKey As String = Nothing
    End Class

    ''' <summary>
    ''' Asks the update server for the newest version and a renewed key. Nothing means the
    ''' request failed or was refused.
    ''' </summary>
    Public Function RequestUpdate(ByVal controller As Controller) As RequestUpdateResult
        Try
            Dim version As String = GetType(DesignerUtil).Assembly.GetName().Version.ToString()
            Dim res As Hashtable = UpdateServer.Request(controller.Env.SerialNo, version, controller.Env.Enquete)
            If res Is Nothing Then
                Return Nothing
            End If
            Dim ret As New RequestUpdateResult
            ret.Version = res("version")
            ret.Message = res("message")
            ret.LicenseKey = res("license_key")
            Return ret
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Runs the update check in the background unless the setting skips it. When a newer
    ''' version or key comes back, FmUpdate is shown on the UI thread.
    ''' </summary>
    Public Sub RequestUpdateAsync(ByVal controller As Controller)
        If controller.Env.DesignerSetting.SkipVersionCheck Then
            Return
        End If
        Dim ui As Threading.SynchronizationContext = Threading.SynchronizationContext.Current
        If ui Is Nothing Then
            ui = New WindowsFormsSynchronizationContext()
        End If
        Dim th As New Threading.Thread(
            Sub()
                Dim ret As RequestUpdateResult = RequestUpdate(controller)
                If ret Is Nothing Then
                    Return
                End If
                Dim current As String = GetType(DesignerUtil).Assembly.GetName().Version.ToString()
                If ret.LicenseKey Is Nothing AndAlso (ret.Version Is Nothing OrElse ret.Version = current) Then
                    Return
                End If
                Dim show As Threading.SendOrPostCallback =
                    Sub(state)
                        Dim registResult As Environment.ERegistResult = Environment.ERegistResult.NOEFFECT
                        If ret.LicenseKey IsNot Nothing Then
                            registResult = controller.Env.Regist(ret.LicenseKey)
                            If registResult = Environment.ERegistResult.VALID Then
                                controller.Env.SaveLicense(ret.LicenseKey)
                            End If
                        End If
                        Dim fm As New FmUpdate(controller, ret, registResult)
                        fm.ShowDialog()
                    End Sub
                ui.Post(show, Nothing)
            End Sub)
        th.IsBackground = True
        th.Start()
    End Sub
#End Region

End Module
