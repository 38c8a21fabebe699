' Builds and checks the nested Hashtable and ArrayList descriptions that make up a report design.
' New reports get default descs filled from designer settings, and element type definitions are
' loaded from JSON resources with the shared base property lists attached. Incoming element and
' array lists are validated and normalised to Nothing when empty, and an element definition's
' properties decide which custom editor applies. Font defaults are merged with the report's own
' font desc, and a walk up the group and content tree tells whether a design sits under a content
' that has a BaseContentDesign.
Imports teltarix.common
Imports jp.co.teltarix.report
Imports jp.co.teltarix.report.component

Module DesignerUtil
    ''' <summary>
    ''' The editing mode is chosen by GetCustomEdit from an element definition's properties.
    ''' </summary>
    Public Enum ECustomEdit
        NONE
        EXP_WITH_MOCK
        EXP
        TEXT
    End Enum

    Public Function GetInitialElementTypes() As ArrayList
        Dim arr As ArrayList = Json.MJson.MakeArray(New IO.StringReader(My.Resources.element_def))
        ' The base lists are parsed again for every element, so each definition gets its own
        ' ArrayList instances rather than one shared list.
        For Each elem As Hashtable In arr
            elem.Add("base_properties", Json.MJson.MakeArray(New IO.StringReader(My.Resources.element_base_def)))
            elem.Add("base_properties2", Json.MJson.MakeArray(New IO.StringReader(My.Resources.element_base2_def)))
        Next
        Return arr
    End Function

    ''' <summary>
    ''' Gives a type that has no definition the same key shape as the loaded definitions, with no
    ''' own properties and reversible set to True, so GetAllProperties and GetCustomEdit can still
    ''' read it.
    ''' </summary>
    Public Function GetDummyType(ByVal type As String)
        Return New Hashtable From {
            {"type", type},
            {"base_properties", Json.MJson.MakeArray(New IO.StringReader(My.Resources.element_base_def))},
            {"properties", New ArrayList},
            {"base_properties2", Json.MJson.MakeArray(New IO.StringReader(My.Resources.element_base2_def))},
            {"reversible", True}
        }
    End Function

    ''' <summary>
    ''' The paper is always a4, with scale unit and margins taken from the settings, plus one group
    ''' that holds one empty content.
    ''' </summary>
    Public Function GetInitialReportDesc(ByVal setting As Environment.DesignerSettingClass) As Hashtable
        Dim ht As New Hashtable
        Dim paper As New Hashtable
        paper.Add("type", "a4")
        paper.Add("scale_unit", setting.ScaleUnit)
        Dim margin As New Hashtable
        margin.Add("top", setting.MarginTop)
        margin.Add("left", setting.MarginLeft)
        margin.Add("bottom", setting.MarginBottom)
        margin.Add("right", setting.MarginRight)
        paper.Add("margin", margin)
        ht.Add("paper", paper)
        ht.Add("group", GetInitialGroupDesc())
        Return ht
    End Function

    Public Function GetInitialContentDesc() As Hashtable
        Return GetInitialContentDesc(Nothing)
    End Function

    Public Function GetInitialContentDesc(ByVal layout As Hashtable) As Hashtable
        Dim ht As New Hashtable
        ' A Nothing layout leaves the key out entirely rather than storing Nothing.
        If Not layout Is Nothing Then ht.Add("layout", layout)
        Return ht
    End Function

    Public Function GetInitialGroupDesc() As Hashtable
        Dim ht As New Hashtable
        Dim contents As New ArrayList
        contents.Add(GetInitialContentDesc())
        ht.Add("contents", contents)
        Return ht
    End Function

    Public Function GetInitialPageDesc() As Hashtable
        Return New Hashtable From {
            {"type", "a4"}
        }
    End Function

    Public Function GetInitialElementDesc() As Hashtable
        Return New Hashtable From {
            {"type", "field"}
        }
    End Function

    ''' <summary>
    ''' Merged order is base_properties, properties, base_properties2. A missing key yields Nothing,
    ''' and AddRange then throws ArgumentNullException.
    ''' </summary>
    Public Function GetAllProperties(ByVal def As Hashtable) As ArrayList
        Dim props As New ArrayList
        props.AddRange(def("base_properties"))
        props.AddRange(def("properties"))
        props.AddRange(def("base_properties2"))
        Return props
    End Function

    Public Function GetInitialFormatterDesc() As Hashtable
        Return New Hashtable From {
            {"type", "default"}
        }
    End Function

    Public Function GetDefaultFontDesc(ByVal reportDesign As ReportDesign) As Hashtable
        Dim fdesc As New Hashtable
        Dim orgfdesc As Hashtable = reportDesign.Desc("font")

        ' Defaults are gothic at size 10. The report-level font overrides them, and bold, italic
        ' and underline are copied only when present.
        fdesc.Add("name", "gothic")
        fdesc.Add("size", 10)
        If Not orgfdesc Is Nothing Then
            If orgfdesc.ContainsKey("name") Then fdesc("name") = orgfdesc("name")
            If orgfdesc.ContainsKey("size") Then fdesc("size") = orgfdesc("size")
            If orgfdesc.ContainsKey("bold") Then fdesc.Add("bold", orgfdesc("bold"))
            If orgfdesc.ContainsKey("italic") Then fdesc.Add("italic", orgfdesc("italic"))
            If orgfdesc.ContainsKey("underline") Then fdesc.Add("underline", orgfdesc("underline"))
        End If

        Return fdesc
    End Function

    Function GetInitialFontNames() As List(Of String)
        Return New List(Of String) From {
            "gothic", "mincho"
        }
    End Function

    ''' <summary>
    ''' Validation runs before the emptiness check, so an empty list passes and comes back as
    ''' Nothing, the same as a null input. A value that is not an ArrayList, a non-Hashtable item,
    ''' or an item without a String type throws.
    ''' </summary>
    Function RegularizeElementsDesc(ByVal descs As Object) As ArrayList
        If descs Is Nothing Then
            Return Nothing
        End If
        If Not TypeOf descs Is ArrayList Then Throw New Exception("リストではありません")
        For Each desc In descs
            If Not TypeOf desc Is Hashtable Then Throw New Exception("要素がハッシュではありません")
            With CType(desc, Hashtable)
                If Not .ContainsKey("type") Then Throw New Exception("要素がtypeを持っていません")
                If Not TypeOf .Item("type") Is String Then Throw New Exception("typeが文字列ではありません")
            End With
        Next
        If CType(descs, ArrayList).Count = 0 Then
            Return Nothing
        End If
        Return descs
    End Function

    ''' <summary>
    ''' Same as RegularizeElementsDesc, but items need only be Hashtables, with no type requirement.
    ''' </summary>
    Function RegularizeArrayDesc(ByVal descs As Object) As ArrayList
        If descs Is Nothing Then
            Return Nothing
        End If
        If Not TypeOf descs Is ArrayList Then Throw New Exception("リストではありません")
        For Each desc In descs
            If Not TypeOf desc Is Hashtable Then Throw New Exception("要素がハッシュではありません")
        Next
        If CType(descs, ArrayList).Count = 0 Then
            Return Nothing
        End If
        Return descs
    End Function

    Function GetCustomEdit(ByVal elementDef As Hashtable) As ECustomEdit
        Dim tgtText As Boolean = False
        Dim tgtExp As Boolean = False
        Dim tgtMock As Boolean = False

        For Each prop As Hashtable In elementDef("properties")
            If prop("key") = "text" And prop("type") = "text" Then
                tgtText = True
            End If
            If prop("key") = "exp" And prop("type") = "expression" Then
                tgtExp = True
            End If
            ' A mock with no type key counts as a string mock. The missing key reads as Nothing,
            ' so the non-short-circuit comparison is just False and does not fail.
            If prop("key") = "mock" And (Not prop.ContainsKey("type") Or prop("type") = "string") Then
                tgtMock = True
            End If
        Next
        ' exp takes precedence over text. For example, properties text/text plus exp/expression
        ' give EXP, and adding an untyped mock gives EXP_WITH_MOCK.
        If tgtExp And tgtMock Then
            Return ECustomEdit.EXP_WITH_MOCK
        ElseIf tgtExp Then
            Return ECustomEdit.EXP
        ElseIf tgtText Then
            Return ECustomEdit.TEXT
        End If
        Return ECustomEdit.NONE
    End Function

    ''' <summary>
    ''' A group with no parent content is top level and yields False. Otherwise the answer is that
    ''' of its parent content.
    ''' </summary>
    Public Function IsSubContentDescendant(ByVal groupDesign As GroupDesign) As Boolean
        If groupDesign.ParentContentDesign Is Nothing Then
            Return False
        Else
            Return IsSubContentDescendant(groupDesign.ParentContentDesign)
        End If
    End Function

    Public Function IsSubContentDescendant(ByVal contentDesign As ContentDesign) As Boolean
        Dim c = contentDesign
        ' Climbs from a content to its group's parent content until one has a BaseContentDesign or
        ' the top is reached. For example, if C1 sits in group G under C0 and C0 has a
        ' BaseContentDesign, the loop moves to C0, stops, and returns True.
        Do While c.BaseContentDesign Is Nothing AndAlso Not c.ParentGroupDesign.ParentContentDesign Is Nothing
            c = c.ParentGroupDesign.ParentContentDesign
        Loop
        If Not c.BaseContentDesign Is Nothing Then Return True
        Return False
    End Function
End Module
