Imports jp.co.teltarix.report
Imports jp.co.teltarix.report.component

''' <summary>
''' The report's structure as a tree: the report, its groups, their contents and each content's
''' elements. Selecting a node selects the same component through the controller (and so on the
''' canvas and in the property table); the controller's selections come back here without raising
''' a selection again.
''' </summary>
Public Class UComponentTree
  Inherits TreeView

  ''' <summary>The tag of an element node: the element and the content that holds it.</summary>
  Public Class ElementNode
    ''' <summary>
    ''' The holding content is kept with the descriptor because the controller selects an element by
    ''' content and descriptor together.
    ''' </summary>
    Public ContentDesign As ContentDesign
    Public Desc As Hashtable
    Public Sub New(contentDesign As ContentDesign, desc As Hashtable)
      Me.ContentDesign = contentDesign
      Me.Desc = desc
    End Sub
  End Class

  ''' <summary>
  ''' A node of the tree; Select makes it the tree's selection, and selects its component through
  ''' the controller even when it was selected already.
  ''' </summary>
  Public Class ComponentNode
    Inherits TreeNode
    Public Sub New(text As String)
      MyBase.New(text)
    End Sub
    Public Sub [Select]()
      ' A node that is not in a UComponentTree, including one not yet added to any tree, does
      ' nothing.
      Dim tree = TryCast(TreeView, UComponentTree)
      If tree Is Nothing Then
        Exit Sub
      End If
      ' Assigning the node that is already selected raises no AfterSelect, so the component is
      ' selected through _NodeSelected directly; this lets a click on the current node select its
      ' component again.
      If tree.SelectedNode Is Me Then
        tree._NodeSelected(Me)
      Else
        tree.SelectedNode = Me
      End If
    End Sub
  End Class

  Public Controller As Controller
  ''' <summary>
  ''' A counter, not a flag, so the nested suppressing calls in Load, _SelectNode and _NodeSelected
  ''' each undo only their own step; while it is above zero OnAfterSelect does not pass the
  ''' selection to the controller.
  ''' </summary>
  Private _Suppress As Integer = 0
  Private _ReportNode As ComponentNode = Nothing
  Private _Editing As Boolean = False
  Private _Menu As New ContextMenuStrip

  Public Sub New()
    MyBase.New()
    Me.HideSelection = False
  End Sub

  Public ReadOnly Property Editing As Boolean
    Get
      Return _Editing
    End Get
  End Property

#Region "captions"
  Public Shared Function ContentCaption(cd As ContentDesign) As String
    ' The caption falls back to the id and then to a fixed word; an empty string counts as
    ' missing, and TryCast turns a non-string value into Nothing, so it is skipped too.
    Dim c = TryCast(cd.Desc("caption"), String)
    If String.IsNullOrEmpty(c) Then
      c = TryCast(cd.Desc("id"), String)
    End If
    If String.IsNullOrEmpty(c) Then
      Return "コンテント"
    End If
    Return c
  End Function

  Public Shared Function GroupCaption(gd As GroupDesign) As String
    Dim c = TryCast(gd.Desc("caption"), String)
    If String.IsNullOrEmpty(c) Then
      c = TryCast(gd.Desc("id"), String)
    End If
    If String.IsNullOrEmpty(c) Then
      Return "グループ"
    End If
    Return c
  End Function

  ''' <summary>"type: caption", or the text or expression when there is no caption.</summary>
  Public Shared Function ElementCaption(desc As Hashtable) As String
    Dim type = CStr(desc("type"))
    Dim c = TryCast(desc("caption"), String)
    If String.IsNullOrEmpty(c) Then
      ' The expression is used only when text is Nothing; an empty text string is kept, then fails
      ' the next check, so the node shows the type alone.
      c = If(TryCast(desc("text"), String), TryCast(desc("exp"), String))
    End If
    If String.IsNullOrEmpty(c) Then
      Return type
    End If
    ' Line breaks become spaces so the caption fits one row; beyond 30 characters it is cut, e.g.
    ' a 45-character text shows its first 30 and an ellipsis.
    c = c.Replace(vbCr, " ").Replace(vbLf, " ")
    If c.Length > 30 Then
      c = c.Substring(0, 30) & "…"
    End If
    Return type & ": " & c
  End Function

  Public Shared Function ReportCaption(rd As ReportDesign) As String
    Dim c = TryCast(rd.Desc("caption"), String)
    If String.IsNullOrEmpty(c) Then
      Return "レポート"
    End If
    Return "レポート: " & c
  End Function
#End Region

  ''' <summary>Builds every node again from the current design; the report node is expanded.</summary>
  Public Sub Load()
    ' Rebuilding clears and re-adds nodes, which can change the selected node; the suppress keeps
    ' that from selecting components through the controller.
    _Suppress += 1
    Try
      BeginUpdate()
      Nodes.Clear()
      Dim rd = Controller.Env.ReportDesign
      _ReportNode = New ComponentNode(ReportCaption(rd))
      _ReportNode.Tag = rd
      Nodes.Add(_ReportNode)
      ' The report node has a single child, the report's top group, under which _GroupNode builds
      ' the rest recursively.
      _ReportNode.Nodes.Add(_GroupNode(rd.GroupDesign))
      ' Expands every level, not only the report node.
      ExpandAll()
      EndUpdate()
    Finally
      _Suppress -= 1
    End Try
  End Sub

  ''' <summary>
  ''' Recursive: each content node gets its sub-group's node first and then its element nodes, so a
  ''' content's children list the sub-group before the elements.
  ''' </summary>
  Private Function _GroupNode(gd As GroupDesign) As TreeNode
    Dim node As New ComponentNode(GroupCaption(gd))
    node.Tag = gd
    node.ForeColor = Color.DarkOrange
    For Each cd As ContentDesign In gd.ContentDesigns
      Dim cn As New ComponentNode(ContentCaption(cd))
      cn.Tag = cd
      cn.ForeColor = Color.Blue
      If cd.GroupDesign IsNot Nothing Then
        cn.Nodes.Add(_GroupNode(cd.GroupDesign))
      End If
      Dim elements = TryCast(cd.Desc("elements"), ArrayList)
      If elements IsNot Nothing Then
        For Each el In elements
          ' Entries of the elements list that are not Hashtables get no node.
          If TypeOf el Is Hashtable Then
            Dim en As New ComponentNode(ElementCaption(el))
            en.Tag = New ElementNode(cd, el)
            cn.Nodes.Add(en)
          End If
        Next
      End If
      node.Nodes.Add(cn)
    Next
    Return node
  End Function

  Public Function GetReportNode() As ComponentNode
    Return _ReportNode
  End Function

  ''' <summary>
  ''' Depth-first search comparing tags by reference, so equal-looking descriptors never match each
  ''' other; the first match in tree order wins, Nothing when none.
  ''' </summary>
  Private Function _Find(nodes As TreeNodeCollection, tag As Object) As TreeNode
    For Each n As TreeNode In nodes
      If n.Tag Is tag Then
        Return n
      End If
      Dim f = _Find(n.Nodes, tag)
      If f IsNot Nothing Then
        Return f
      End If
    Next
    Return Nothing
  End Function

  ''' <summary>
  ''' The content node is found anywhere in the tree, then only its direct children are searched, so
  ''' an element matches only by both its content and its descriptor.
  ''' </summary>
  Public Function FindElementNode(cd As ContentDesign, desc As Hashtable) As TreeNode
    Dim cn = _Find(Nodes, cd)
    If cn Is Nothing Then
      Return Nothing
    End If
    For Each n As TreeNode In cn.Nodes
      Dim en = TryCast(n.Tag, ElementNode)
      If en IsNot Nothing AndAlso en.Desc Is desc Then
        Return n
      End If
    Next
    Return Nothing
  End Function

  Private Sub _SelectNode(node As TreeNode)
    ' A missing node or the current node is ignored, which also means no AfterSelect is raised for
    ' it.
    If node Is Nothing OrElse SelectedNode Is node Then
      Exit Sub
    End If
    ' The selection comes from the controller side, so the suppress keeps OnAfterSelect from
    ' sending it back to the controller.
    _Suppress += 1
    Try
      SelectedNode = node
    Finally
      _Suppress -= 1
    End Try
  End Sub

  Public Sub SelectReport()
    _SelectNode(_ReportNode)
  End Sub

  Public Sub SelectGroup(groupDesign As GroupDesign)
    _SelectNode(_Find(Nodes, groupDesign))
  End Sub

  ''' <summary>
  ''' Selects the content's node; the canvas marks a single selected element's node afterwards
  ''' through SelectElement.
  ''' </summary>
  Public Sub SelectContent(contentDesign As ContentDesign)
    _SelectNode(_Find(Nodes, contentDesign))
  End Sub

  ''' <summary>Marks the node of a single selected element (called after the canvas selected it).</summary>
  Public Sub SelectElement(contentDesign As ContentDesign, desc As Hashtable)
    Dim n = FindElementNode(contentDesign, desc)
    If n IsNot Nothing Then
      _SelectNode(n)
    End If
  End Sub

  Public Sub UpdateAppearance()
    If _ReportNode IsNot Nothing AndAlso Controller IsNot Nothing Then
      _ReportNode.Text = ReportCaption(Controller.Env.ReportDesign)
    End If
    Invalidate()
  End Sub

  Protected Overrides Sub OnAfterSelect(e As TreeViewEventArgs)
    MyBase.OnAfterSelect(e)
    ' Ignored while suppressed, before a controller is set, or without a node.
    If _Suppress > 0 OrElse Controller Is Nothing OrElse e.Node Is Nothing Then
      Exit Sub
    End If
    _NodeSelected(e.Node)
  End Sub

  ''' <summary>Selects the node's component through the controller.</summary>
  Private Sub _NodeSelected(node As TreeNode)
    ' Raised before calling the controller, so if the controller moves the tree's selection in
    ' reply, OnAfterSelect does not pass it back again.
    _Suppress += 1
    Try
      ' Any edit in progress is ended before the selection moves.
      Controller.LeaveEdit()
      Dim tag = node.Tag
      If TypeOf tag Is ReportDesign Then
        Controller.SelectReport()
      ElseIf TypeOf tag Is GroupDesign Then
        Controller.SelectGroup(DirectCast(tag, GroupDesign))
      ElseIf TypeOf tag Is ContentDesign Then
        Controller.SelectContent(DirectCast(tag, ContentDesign))
      ElseIf TypeOf tag Is ElementNode Then
        Dim en = DirectCast(tag, ElementNode)
        Controller.SelectElement(en.ContentDesign, en.Desc)
      End If
    Finally
      _Suppress -= 1
    End Try
  End Sub

  Protected Overrides Sub OnNodeMouseClick(e As TreeNodeMouseClickEventArgs)
    MyBase.OnNodeMouseClick(e)
    If e.Button = MouseButtons.Right AndAlso Controller IsNot Nothing Then
      ' Right click first makes the node the selection, which through OnAfterSelect also selects
      ' its component, and only then builds the menu.
      SelectedNode = e.Node
      _Menu.Items.Clear()
      Dim tag = e.Node.Tag
      If TypeOf tag Is ReportDesign Then
        ' Each lambda captures this click's tag, so the command acts on the clicked component even
        ' if the selection changes before it is chosen.
        _Menu.Items.Add("コメントの編集", Nothing, Sub() Controller.EditComment(DirectCast(tag, ReportDesign)))
      ElseIf TypeOf tag Is GroupDesign Then
        _Menu.Items.Add("コメントの編集", Nothing, Sub() Controller.EditComment(DirectCast(tag, GroupDesign)))
      ElseIf TypeOf tag Is ContentDesign Then
        _Menu.Items.Add("要素をテキストで編集", Nothing, Sub() Controller.EditElements(DirectCast(tag, ContentDesign)))
        _Menu.Items.Add("コメントの編集", Nothing, Sub() Controller.EditComment(DirectCast(tag, ContentDesign)))
      End If
      ' Element nodes and unknown tags add no items, so no menu opens for them.
      If _Menu.Items.Count > 0 Then
        _Menu.Show(Me, e.Location)
      End If
    End If
  End Sub

End Class
