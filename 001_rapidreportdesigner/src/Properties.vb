Imports jp.co.teltarix.report
Imports jp.co.teltarix.report.component
Imports teltarix.common

''' <summary>
''' The properties the property table shows for one selection: their definitions, in the order
''' shown, and a working copy of the descriptor. A key with dots names an entry of a nested hash,
''' so "font.size" is Desc("font")("size"). Commit writes one key back into the design through
''' the controller, so undo and redo cover it.
''' </summary>
Public MustInherit Class Properties

    Public Controller As Controller
    ''' <summary>作業用の記述（選択対象の記述の複製）</summary>
    Public Desc As Hashtable
    ''' <summary>表示するプロパティ定義</summary>
    Public Defs As ArrayList
    ''' <summary>
    ''' Prefix of the typed help keys: "report", "group", "content" or the element type.
    ''' </summary>
    Public HelpType As String

    Public Sub New(ByVal controller As Controller, ByVal helpType As String)
        Me.Controller = controller
        Me.HelpType = helpType
    End Sub

    Default Public Property Item(ByVal key As String) As Object
        Get
            Return GetPath(Me.Desc, key)
        End Get
        Set(ByVal value As Object)
            SetPath(Me.Desc, key, value)
        End Set
    End Property

    ''' <summary>
    ''' The value in the design itself, for this selection.
    ''' </summary>
    Public MustOverride Function SourceValue(ByVal key As String) As Object

    ''' <summary>
    ''' Writes the top-level entry that holds key from the working copy into the design. Nothing
    ''' is committed when the design already holds the same value.
    ''' </summary>
    Public Sub Commit(ByVal key As String)
        Dim top As String = TopKey(key)
        If Not Changed(top) Then
            Exit Sub
        End If
        Dim value As Object = DesignerUtil.CloneDesc(Me.Desc(top))
        ' An emptied nested hash is removed with its key rather than written as {}.
        If TypeOf value Is Hashtable AndAlso DirectCast(value, Hashtable).Count = 0 Then
            value = Nothing
        End If
        Me.Controller.Commit(CreateTransaction(top, value))
    End Sub

    Protected Overridable Function Changed(ByVal key As String) As Boolean
        Return Not DesignerUtil.DescEq(Me.Desc(key), SourceValue(key))
    End Function

    Protected MustOverride Function CreateTransaction(ByVal key As String, ByVal value As Object) As IModifyTransaction

    ''' <summary>
    ''' True when this shows the same target as other, so the table may keep its rows.
    ''' </summary>
    Public MustOverride Function SameTarget(ByVal other As Properties) As Boolean

    ''' <summary>
    ''' The context an expression of this selection is evaluated in.
    ''' </summary>
    Public Overridable Function CreateEditContext() As EditContext
        Return New EditContext(Me.Controller)
    End Function

    ''' <summary>
    ''' The working copy holds copies of the top-level entries the definitions reach, so the
    ''' elements or sub-groups of a descriptor are not copied.
    ''' </summary>
    Protected Sub LoadDesc(ByVal source As Hashtable)
        Me.Desc = New Hashtable
        For Each def As Hashtable In Me.Defs
            Dim top As String = TopKey(def("key"))
            If source.ContainsKey(top) AndAlso Not Me.Desc.ContainsKey(top) Then
                Me.Desc(top) = DesignerUtil.CloneDesc(source(top))
            End If
        Next
    End Sub

    Public Shared Function TopKey(ByVal key As String) As String
        Dim i As Integer = key.IndexOf("."c)
        If i < 0 Then
            Return key
        End If
        Return key.Substring(0, i)
    End Function

    Public Shared Function GetPath(ByVal desc As Hashtable, ByVal key As String) As Object
        Dim d As Object = desc
        For Each k As String In key.Split("."c)
            If Not TypeOf d Is Hashtable Then
                Return Nothing
            End If
            d = DirectCast(d, Hashtable)(k)
        Next
        Return d
    End Function

    ''' <summary>
    ''' Nested hashes are made as needed. Nothing removes the entry, and a nested hash left empty is
    ''' removed too.
    ''' </summary>
    Public Shared Sub SetPath(ByVal desc As Hashtable, ByVal key As String, ByVal value As Object)
        Dim keys() As String = key.Split("."c)
        Dim chain As New List(Of Hashtable)
        Dim d As Hashtable = desc
        chain.Add(d)
        For i As Integer = 0 To keys.Length - 2
            If Not TypeOf d(keys(i)) Is Hashtable Then
                If value Is Nothing Then
                    Exit Sub
                End If
                d(keys(i)) = New Hashtable
            End If
            d = DirectCast(d(keys(i)), Hashtable)
            chain.Add(d)
        Next
        If value Is Nothing Then
            d.Remove(keys(keys.Length - 1))
            For i As Integer = chain.Count - 1 To 1 Step -1
                If chain(i).Count = 0 Then
                    chain(i - 1).Remove(keys(i - 1))
                End If
            Next
        Else
            d(keys(keys.Length - 1)) = value
        End If
    End Sub

    ''' <summary>
    ''' The definitions parsed from JSON text, in the format of the element definition resources.
    ''' </summary>
    Protected Shared Function ParseDefs(ByVal text As String) As ArrayList
        Return Json.MJson.MakeArray(New IO.StringReader(text))
    End Function

    ''' <summary>
    ''' The element's own definitions with those of its formatter: the formatter type itself, then
    ''' the properties of the formatter type the descriptor holds, as "formatter.key".
    ''' </summary>
    Public Shared Function ExpandFormatter(ByVal env As Environment, ByVal defs As ArrayList, ByVal desc As Hashtable) As ArrayList
        Dim ret As New ArrayList
        For Each def As Hashtable In defs
            ret.Add(def)
            If def("type") = "formatter" Then
                Dim f As Object = GetPath(desc, def("key") & ".type")
                If f IsNot Nothing AndAlso env.FormatterTypeMap IsNot Nothing AndAlso env.FormatterTypeMap.ContainsKey(f) Then
                    Dim ft As Hashtable = env.FormatterTypeMap(f)
                    If TypeOf ft("properties") Is ArrayList Then
                        For Each p As Hashtable In ft("properties")
                            Dim sub_ As Hashtable = DirectCast(p.Clone(), Hashtable)
                            sub_("key") = def("key") & "." & p("key")
                            ret.Add(sub_)
                        Next
                    End If
                End If
            End If
        Next
        Return ret
    End Function

End Class

''' <summary>
''' The report's own properties: title, paper, default font and comment.
''' </summary>
Public Class ReportProperties
    Inherits Properties

    Private Const DEF_JSON As String = "[" & _
        "{key:'caption', ja:'タイトル', ime:true}," & _
        "{key:'paper.type', ja:'用紙', values:['a3','a4','a5','b4','b5']}," & _
        "{key:'paper.landscape', ja:'横向き', type:'bool'}," & _
        "{key:'paper.margin.top', ja:'上余白', type:'number'}," & _
        "{key:'paper.margin.bottom', ja:'下余白', type:'number'}," & _
        "{key:'paper.margin.left', ja:'左余白', type:'number'}," & _
        "{key:'paper.margin.right', ja:'右余白', type:'number'}," & _
        "{key:'font.name', ja:'フォント', type:'font'}," & _
        "{key:'font.size', ja:'文字サイズ', type:'number'}," & _
        "{key:'font.bold', ja:'太字', type:'bool'}," & _
        "{key:'font.italic', ja:'斜体', type:'bool'}," & _
        "{key:'font.underline', ja:'下線', type:'bool'}," & _
        "{key:'comment', ja:'コメント', type:'comment'}]"

    Public Sub New(ByVal controller As Controller)
        MyBase.New(controller, "report")
        Me.Defs = ParseDefs(DEF_JSON)
        LoadDesc(controller.Env.ReportDesign.Desc)
    End Sub

    Public Overrides Function SourceValue(ByVal key As String) As Object
        Return GetPath(Me.Controller.Env.ReportDesign.Desc, key)
    End Function

    Protected Overrides Function CreateTransaction(ByVal key As String, ByVal value As Object) As IModifyTransaction
        Return New ModifyReport(New Modify(key, value))
    End Function

    Public Overrides Function SameTarget(ByVal other As Properties) As Boolean
        Return TypeOf other Is ReportProperties
    End Function

End Class

''' <summary>
''' A group: caption, break keys, sort keys, detail and page break.
''' </summary>
Public Class GroupProperties
    Inherits Properties

    Private Const DEF_JSON As String = "[" & _
        "{key:'caption', ja:'名前', ime:true}," & _
        "{key:'keys', ja:'グループキー', type:'sort_keys'}," & _
        "{key:'sort_keys', ja:'ソートキー', type:'sort_keys'}," & _
        "{key:'detail', ja:'明細', type:'bool'}," & _
        "{key:'page_break', ja:'改ページ', type:'bool'}," & _
        "{key:'layout.max_count', ja:'最大件数', type:'number'}," & _
        "{key:'alternative_content', ja:'代替コンテンツ', type:'bool'}," & _
        "{key:'comment', ja:'コメント', type:'comment'}]"

    Public GroupDesign As GroupDesign

    Public Sub New(ByVal controller As Controller, ByVal groupDesign As GroupDesign)
        MyBase.New(controller, "group")
        Me.GroupDesign = groupDesign
        Me.Defs = ParseDefs(DEF_JSON)
        LoadDesc(groupDesign.Desc)
    End Sub

    Public Overrides Function SourceValue(ByVal key As String) As Object
        Return GetPath(Me.GroupDesign.Desc, key)
    End Function

    Protected Overrides Function CreateTransaction(ByVal key As String, ByVal value As Object) As IModifyTransaction
        Return New ModifyGroup(Me.GroupDesign, New Modify(key, value))
    End Function

    Public Overrides Function SameTarget(ByVal other As Properties) As Boolean
        Return TypeOf other Is GroupProperties AndAlso DirectCast(other, GroupProperties).GroupDesign.Desc Is Me.GroupDesign.Desc
    End Function

End Class

''' <summary>
''' A content: caption, height and the flags that place it.
''' </summary>
Public Class ContentProperties
    Inherits Properties

    Private Const DEF_JSON As String = "[" & _
        "{key:'caption', ja:'名前', ime:true}," & _
        "{key:'size.initial', ja:'高さ', type:'number'}," & _
        "{key:'size.rev_initial', ja:'高さ(下から)', type:'bool'}," & _
        "{key:'every_page', ja:'毎ページ', type:'bool'}," & _
        "{key:'aggregate_src', ja:'集計元', type:'bool'}," & _
        "{key:'comment', ja:'コメント', type:'comment'}]"

    Public ContentDesign As ContentDesign

    Public Sub New(ByVal controller As Controller, ByVal contentDesign As ContentDesign)
        MyBase.New(controller, "content")
        Me.ContentDesign = contentDesign
        Me.Defs = ParseDefs(DEF_JSON)
        LoadDesc(contentDesign.Desc)
    End Sub

    Public Overrides Function SourceValue(ByVal key As String) As Object
        Return GetPath(Me.ContentDesign.Desc, key)
    End Function

    Protected Overrides Function CreateTransaction(ByVal key As String, ByVal value As Object) As IModifyTransaction
        Return New ModifyContent(Me.ContentDesign, New Modify(key, value))
    End Function

    Public Overrides Function SameTarget(ByVal other As Properties) As Boolean
        Return TypeOf other Is ContentProperties AndAlso DirectCast(other, ContentProperties).ContentDesign.Desc Is Me.ContentDesign.Desc
    End Function

End Class

''' <summary>
''' One or more elements of one content. With several, Desc is their merged descriptor: an entry
''' all of them share with one value holds it, any other is absent. A commit writes the edited
''' entry into every one of them, and the content's element list is replaced by a list holding
''' the edited copies, so one undo step covers them all.
''' </summary>
Public Class ElementsProperties
    Inherits Properties

    Public ContentDesign As ContentDesign
    Public ElementDescs As List(Of Hashtable)
    ''' <summary>
    ''' Positions of the elements in the content's list when selected.
    ''' </summary>
    Public Indexes As New List(Of Integer)

    Public Sub New(ByVal controller As Controller, ByVal contentDesign As ContentDesign, ByVal elementDescs As List(Of Hashtable))
        MyBase.New(controller, Nothing)
        Me.ContentDesign = contentDesign
        Me.ElementDescs = New List(Of Hashtable)(elementDescs)
        Dim elements As ArrayList = contentDesign.Desc("elements")
        For Each e As Hashtable In Me.ElementDescs
            Me.Indexes.Add(If(elements Is Nothing, -1, elements.IndexOf(e)))
        Next
        Dim types As List(Of String) = DesignerUtil.GetTypes(Me.ElementDescs)
        Dim def As Hashtable = DesignerUtil.MergePropertyDefs(controller.Env, types)
        If types.Count = 1 Then
            Me.HelpType = types(0)
        End If
        Dim defs As ArrayList = GetAllProperties(def)
        ' Merged by path, so entries of nested hashes ("font.size") are merged one by one.
        Me.Desc = New Hashtable
        If types.Count = 1 Then
            Me.Desc("type") = types(0)
        End If
        For Each d As Hashtable In defs
            Dim v As Object = SourceValue(d("key"))
            If v IsNot Nothing Then
                SetPath(Me.Desc, d("key"), DesignerUtil.CloneDesc(v))
            End If
        Next
        Me.Defs = ExpandFormatter(controller.Env, defs, Me.Desc)
        For Each d As Hashtable In Me.Defs
            If Not defs.Contains(d) Then
                Dim v As Object = SourceValue(d("key"))
                If v IsNot Nothing Then
                    SetPath(Me.Desc, d("key"), DesignerUtil.CloneDesc(v))
                End If
            End If
        Next
    End Sub

    ''' <summary>
    ''' True when descs are the shown elements, in the same order.
    ''' </summary>
    Public Function DescsEq(ByVal descs As List(Of Hashtable)) As Boolean
        If descs Is Nothing OrElse descs.Count <> Me.ElementDescs.Count Then
            Return False
        End If
        For i As Integer = 0 To descs.Count - 1
            If descs(i) IsNot Me.ElementDescs(i) Then
                Return False
            End If
        Next
        Return True
    End Function

    ''' <summary>
    ''' The value all elements share, else Nothing.
    ''' </summary>
    Public Overrides Function SourceValue(ByVal key As String) As Object
        Dim ret As Object = GetPath(Me.ElementDescs(0), key)
        For i As Integer = 1 To Me.ElementDescs.Count - 1
            If Not DesignerUtil.DescEq(ret, GetPath(Me.ElementDescs(i), key)) Then
                Return Nothing
            End If
        Next
        Return ret
    End Function

    ''' <summary>
    ''' The shown entries under the top-level key whose working value differs from what the
    ''' elements share.
    ''' </summary>
    Private Function _ChangedKeys(ByVal key As String) As List(Of String)
        Dim ret As New List(Of String)
        For Each def As Hashtable In Me.Defs
            Dim k As String = def("key")
            If TopKey(k) = key AndAlso Not DesignerUtil.DescEq(GetPath(Me.Desc, k), SourceValue(k)) Then
                ret.Add(k)
            End If
        Next
        Return ret
    End Function

    Protected Overrides Function Changed(ByVal key As String) As Boolean
        Return _ChangedKeys(key).Count > 0
    End Function

    ''' <summary>
    ''' key is a top-level key here; the changed entries under it are written into each element's
    ''' own value, so the entries they do not share stay as they were.
    ''' </summary>
    Protected Overrides Function CreateTransaction(ByVal key As String, ByVal value As Object) As IModifyTransaction
        Dim elements As ArrayList = Me.ContentDesign.Desc("elements")
        Dim newElements As New ArrayList(elements)
        Dim indexes As New ArrayList
        Dim changedKeys As List(Of String) = _ChangedKeys(key)
        For Each e As Hashtable In Me.ElementDescs
            Dim i As Integer = elements.IndexOf(e)
            If i < 0 Then
                Continue For
            End If
            Dim ne As Hashtable = DesignerUtil.CloneDesc(e)
            For Each k As String In changedKeys
                SetPath(ne, k, DesignerUtil.CloneDesc(GetPath(Me.Desc, k)))
            Next
            newElements(i) = ne
            indexes.Add(i)
        Next
        Return New ModifyContent(Me.ContentDesign, New Modify("elements", newElements), indexes)
    End Function

    ''' <summary>
    ''' The same content and the same positions in it: a commit puts edited copies of the elements
    ''' at the places the old ones had.
    ''' </summary>
    Public Overrides Function SameTarget(ByVal other As Properties) As Boolean
        If Not TypeOf other Is ElementsProperties Then Return False
        Dim o As ElementsProperties = DirectCast(other, ElementsProperties)
        If o.ContentDesign.Desc IsNot Me.ContentDesign.Desc Then Return False
        If o.Indexes.Count <> Me.Indexes.Count Then Return False
        For i As Integer = 0 To Me.Indexes.Count - 1
            If o.Indexes(i) <> Me.Indexes(i) Then Return False
        Next
        Return True
    End Function

End Class
