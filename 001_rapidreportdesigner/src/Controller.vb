' Coordinates the report designer's three views (design surface, component tree, property table)
' around one shared environment and undo buffer. Every edit is an IModifyTransaction: Commit
' applies it to the model and each view and then pushes it, while Undo, Redo and BufferSeek replay
' stored transactions. Redraws are batched through UpdateBlock, where nested requests merge into
' the outermost block, which refreshes once when disposed. DialogBlock drops the background form's
' always-on-top state while a dialog or external editor is open. SetDesigner must be called before
' any method that touches the views.
Imports jp.co.teltarix.common
Imports teltarix.common.Json
Imports jp.co.teltarix.tab
Imports jp.co.teltarix.report
Imports jp.co.teltarix.report.component
Imports jp.co.teltarix.table

Public Class Controller

  ''' <summary>
  ''' Lower values mean more thorough refreshes. UpdateBlock keeps the smallest mode requested, so
  ''' ordering matters: VIEW only re-renders, while DESIGN_DATA and DESIGN also rebuild the report
  ''' and buffer. NONE refreshes nothing.
  ''' </summary>
  Public Enum EUpdateMode
    DESIGN_DATA
    DESIGN
    BUFFER_BACKGROUND
    BUFFER
    VIEW
    NONE
  End Enum
  Public Class UpdateBlockClass
    Implements IDisposable

    Public Controller As Controller
    Public UpdateMode As EUpdateMode

    Public Sub New(controller As Controller, updateMode As EUpdateMode)
      Me.Controller = controller
      Me.UpdateMode = updateMode
    End Sub

    ''' <summary>
    ''' Runs the refresh for the merged mode once, then clears the controller's slot so the next
    ''' UpdateBlock call opens a fresh block. disposedValue keeps a second Dispose from refreshing
    ''' again.
    ''' </summary>
    Protected Overridable Sub Dispose(disposing As Boolean)
      If Not Me.disposedValue Then
        Select Case UpdateMode
          Case EUpdateMode.DESIGN_DATA
            Controller.Designer.UpdateReport()
            Controller.Designer.UpdateBuffer()
            Controller.Designer.Render()
            Controller.FmDesigner.UpdateInfo()
          Case EUpdateMode.DESIGN
            Controller.Designer.UpdateReport()
            Controller.Designer.UpdateBuffer()
            Controller.Designer.Render()
            Controller.FmDesigner.UpdateInfo()
          Case EUpdateMode.BUFFER_BACKGROUND
            Controller.Designer.UpdateBuffer()
            Controller.Designer.Render()
            Controller.FmDesigner.UpdateInfo()
          Case EUpdateMode.BUFFER
            Controller.Designer.UpdateBuffer()
            Controller.Designer.Render()
            Controller.FmDesigner.UpdateInfo()
          Case EUpdateMode.VIEW
            Controller.Designer.Render()
            Controller.FmDesigner.UpdateInfo()
        End Select
        Controller._UpdateBlock = Nothing
      End If
      Me.disposedValue = True
    End Sub

    Private disposedValue As Boolean = False
    Public Sub Dispose() Implements IDisposable.Dispose
      Dispose(True)
      GC.SuppressFinalize(Me)
    End Sub

  End Class
  Private _UpdateBlock As UpdateBlockClass = Nothing
  Public Function UpdateBlock() As UpdateBlockClass
    Return UpdateBlock(EUpdateMode.VIEW)
  End Function
  ''' <summary>
  ''' Only the outermost caller gets a block; nested callers get Nothing, which a Using statement
  ''' accepts without disposing. A nested request can still raise the outer block's thoroughness.
  ''' Example: outer VIEW (4), then inner DESIGN (1), and since 1 &lt; 4 the outer block now does
  ''' the full report, buffer and render refresh on dispose.
  ''' </summary>
  Public Function UpdateBlock(updateMode As EUpdateMode) As UpdateBlockClass
    If _UpdateBlock Is Nothing Then
      _UpdateBlock = New UpdateBlockClass(Me, updateMode)
      Return _UpdateBlock
    Else
      If updateMode < _UpdateBlock.UpdateMode Then
        _UpdateBlock.UpdateMode = updateMode
      End If
      Return Nothing
    End If
  End Function
  Public Class DialogBlockClass
    Implements IDisposable

    Public Controller As Controller
    Public Sub New(controller As Controller)
      Me.Controller = controller
      If Controller.FmBackground IsNot Nothing Then
        Controller.FmBackground.TopMost = False
      End If
    End Sub

    ''' <summary>
    ''' Restores always-on-top only when the outermost block is disposed, because nested DialogBlock
    ''' calls receive Nothing.
    ''' </summary>
    Protected Overridable Sub Dispose(disposing As Boolean)
      If Not Me.disposedValue Then
        If Controller.FmBackground IsNot Nothing Then
          Controller.FmBackground.TopMost = True
        End If
        Controller._DialogBlock = Nothing
      End If
      Me.disposedValue = True
    End Sub

    Private disposedValue As Boolean = False
    Public Sub Dispose() Implements IDisposable.Dispose
      Dispose(True)
      GC.SuppressFinalize(Me)
    End Sub

  End Class
  Private _DialogBlock As DialogBlockClass = Nothing
  Public Function DialogBlock() As DialogBlockClass
    If _DialogBlock Is Nothing Then
      _DialogBlock = New DialogBlockClass(Me)
      Return _DialogBlock
    Else
      Return Nothing
    End If
  End Function

  Public Env As Environment
  Public Designer As UDesigner
  Public ComponentTree As UComponentTree
  Public PropertyTable As UPropertyTable
  Public FmDesigner As FmDesigner
  Public FmBackground As FmBackground = Nothing
  Public UndoBuffer As New UndoBuffer
  Public Processing As Boolean = False
  Public Sub New(env As Environment)
    Me.Env = env
  End Sub
  Public Sub SetDesigner(fmDesigner As FmDesigner)
    Me.Designer = fmDesigner.UDesigner
    Me.ComponentTree = fmDesigner.UComponentTree
    Me.PropertyTable = fmDesigner.UPropertyTable
    Me.FmDesigner = fmDesigner
    Designer.Controller = Me
    ComponentTree.Controller = Me
    PropertyTable.Controller = Me
  End Sub

  Public Sub NewReport()
    Env.NewReport()
    Initialize()
  End Sub
  ''' <summary>
  ''' After loading, the memo pane is kept at least 120 pixels tall when the container allows it.
  ''' Example: height 500 and distance 450 leave 50 &lt; 120, so the distance becomes 380.
  ''' </summary>
  Public Sub Load(desc As Hashtable)
    Env.Load(desc)
    Initialize(True)
    If Env.ReportDesign.Memo IsNot Nothing Then
      FmDesigner.TxtMemo.Text = Env.ReportDesign.Memo
      Dim height = FmDesigner.SplitContainer3.Height
      Dim dist = FmDesigner.SplitContainer3.SplitterDistance
      If height > 120 AndAlso height - dist < 120 Then
        FmDesigner.SplitContainer3.SplitterDistance = Math.Max(0, height - 120)
      End If
    End If
  End Sub
  Public Sub Initialize()
    Initialize(False)
  End Sub
  ''' <summary>
  ''' baseModified makes the undo buffer's saved index -2, which never equals any index. The design
  ''' therefore counts as modified and has no save point until the next save.
  ''' </summary>
  Public Sub Initialize(baseModified As Boolean)
    Using UpdateBlock(EUpdateMode.DESIGN_DATA)
      UndoBuffer.Clear(Env.ReportDesign.Desc, baseModified)
      ComponentTree.Load()
      ComponentTree.GetReportNode().Select()
    End Using
    FmDesigner.UpdateStatus()
  End Sub
  ''' <summary>
  ''' Under trial licensing only the written description gets the trial element. The save point is
  ''' set after writing, so Modified is false until the next edit.
  ''' </summary>
  Public Sub ExportReport(path As String, desc As Hashtable)
    Dim d = desc
    If Env.Licensing() = Environment.ELicensing.TRIAL Then
      d = DesignerUtil.AddTrialElement(d)
    End If
    Using sw = New System.IO.StreamWriter(path)
      Using w = New Newtonsoft.Json.JsonTextWriter(sw)
        w.QuoteName = False
        WriteUtil.WriteReport(w, d)
      End Using
    End Using
    UndoBuffer.SetSavePoint()
    FmDesigner.UpdateStatus()
  End Sub
  ''' <summary>
  ''' Writes only the transactions up to the current undo index, plus preview data under "dt" when
  ''' present.
  ''' </summary>
  Public Sub SaveTour(path As String)
    Dim d = UndoBuffer.ToDesc()
    If Env.PreviewData IsNot Nothing Then
      d("dt") = Env.PreviewData
    End If
    MJson.WriteTree(d, path, False, True)
    Env.TourDirectory = IO.Path.GetDirectoryName(path)
  End Sub
  Public Function Editing() As Boolean
    Return ComponentTree.Editing Or PropertyTable.Editing Or Designer.Editing
  End Function
  Public Sub Commit(trans As IModifyTransaction)
    _Commit(trans)
    UndoBuffer.Push(trans)
    FmDesigner.UpdateStatus()
  End Sub
  ''' <summary>
  ''' Applies each modify in forward order to the model, the tree and the property table. Processing
  ''' is true throughout and reset even if a modify throws. Only the last modify's AfterCommit runs,
  ''' after the tree appearance is refreshed.
  ''' </summary>
  Private Sub _Commit(trans As IModifyTransaction)
    Using UpdateBlock(EUpdateMode.DESIGN)
      Using PropertyTable.RenderBlock()
        Try
          Processing = True
          For i = 0 To trans.Size() - 1
            Dim modify = trans.GetModify(i)
            modify.Commit(Me)
            modify.CommitComponent(ComponentTree)
            modify.CommitProperty(PropertyTable)
          Next
        Finally
          Processing = False
        End Try
        ComponentTree.UpdateAppearance()
        If trans.Size() > 0 Then
          trans.GetModify(trans.Size() - 1).AfterCommit(Me)
        End If
      End Using
    End Using
  End Sub
  ''' <summary>
  ''' Mirror of _Commit: modifies are reverted from last to first so later changes are undone before
  ''' the ones they build on. AfterRevert is still called on the last modify of the transaction.
  ''' </summary>
  Private Sub _Revert(trans As IModifyTransaction)
    Using UpdateBlock(EUpdateMode.DESIGN)
      Using PropertyTable.RenderBlock()
        Try
          Processing = True
          For i = trans.Size() - 1 To 0 Step -1
            Dim modify = trans.GetModify(i)
            modify.Revert(Me)
            modify.RevertComponent(ComponentTree)
            modify.RevertProperty(PropertyTable)
          Next
        Finally
          Processing = False
        End Try
        ComponentTree.UpdateAppearance()
        If trans.Size() > 0 Then
          trans.GetModify(trans.Size() - 1).AfterRevert(Me)
        End If
      End Using
    End Using
  End Sub
  ''' <summary>
  ''' Undo and Redo replay existing transactions without pushing, so the redo tail stays intact.
  ''' </summary>
  Public Sub Undo()
    If UndoBuffer.UndoEnabled() Then
      Dim trans = UndoBuffer.Undo()
      _Revert(trans)
      Designer.Focus()
      FmDesigner.UpdateStatus()
    End If
  End Sub
  Public Sub Redo()
    If UndoBuffer.RedoEnabled() Then
      Dim trans = UndoBuffer.Redo()
      _Commit(trans)
      Designer.Focus()
      FmDesigner.UpdateStatus()
    End If
  End Sub
  Public Sub ReturnToSavePoint()
    If UndoBuffer.ReturnToSavePointEnabled() Then
      BufferSeek(UndoBuffer.SavedIndex)
    End If
  End Sub
  Public Sub UndoAll()
    If UndoBuffer.UndoAllEnabled() Then
      BufferSeek(-1)
    End If
  End Sub
  Public Sub RedoAll()
    If UndoBuffer.RedoAllEnabled() Then
      BufferSeek(UndoBuffer.Buff.Count - 1)
    End If
  End Sub
  ''' <summary>
  ''' The outer DESIGN block absorbs BufferSeek's own block, so there is one refresh after both the
  ''' seek and the buffer splice. The seek stops just before the first diverged transaction, and
  ''' UndoBuffer.ReturnToTour then puts the tour's remaining steps back as the redo tail.
  ''' </summary>
  Public Sub ReturnToTour()
    If UndoBuffer.ReturnToTourEnabled() Then
      Using UpdateBlock(EUpdateMode.DESIGN)
        BufferSeek(UndoBuffer.TourHeadIndex - 1)
        UndoBuffer.ReturnToTour()
      End Using
    End If
  End Sub
  ''' <summary>
  ''' Moves the undo index to any position, from -1 (nothing applied) to Count - 1 (everything
  ''' applied). Stepping applies only the model-level Commit or Revert of each modify. The views are
  ''' then rebuilt wholesale: the tree reloads, the property table is cleared and the report node is
  ''' selected.
  ''' </summary>
  Public Sub BufferSeek(index As Integer)
    Try
      Processing = True
      If UndoBuffer.Index < index Then
        While UndoBuffer.Index < index
          Dim trans = UndoBuffer.Redo()
          For i = 0 To trans.Size - 1
            trans.GetModify(i).Commit(Me)
          Next
        End While
      ElseIf UndoBuffer.Index > index Then
        While UndoBuffer.Index > index
          Dim trans = UndoBuffer.Undo()
          For i = trans.Size - 1 To 0 Step -1
            trans.GetModify(i).Revert(Me)
          Next
        End While
      End If
    Finally
      Processing = False
    End Try
    Using UpdateBlock(EUpdateMode.DESIGN)
      ComponentTree.Load()
      PropertyTable.Properties = Nothing
      ComponentTree.GetReportNode.Select()
    End Using

    FmDesigner.UpdateStatus()
  End Sub
  Public Sub SelectReport()
    ComponentTree.SelectReport()
    PropertyTable.SelectReport()
    Designer.SelectReport()
  End Sub
  Public Sub SelectGroup(groupDesign As GroupDesign)
    UpdateAlternativeContent(groupDesign.ParentContentDesign)
    ComponentTree.SelectGroup(groupDesign)
    PropertyTable.SelectGroup(groupDesign)
    Designer.SelectGroup(groupDesign)
  End Sub
  Public Sub SelectContent(contentDesign As ContentDesign)
    SelectContent(contentDesign, False)
  End Sub
  Public Sub SelectContent(contentDesign As ContentDesign, preserve As Boolean)
    UpdateAlternativeContent(contentDesign)
    ComponentTree.SelectContent(contentDesign)
    PropertyTable.SelectContent(contentDesign, preserve)
    Designer.SelectContent(contentDesign)
  End Sub
  Public Sub SelectElement(contentDesign As ContentDesign, elementDesc As Hashtable)
    SelectContent(contentDesign)
    PropertyTable.SelectElement(contentDesign, elementDesc)
    Designer.SelectElement(contentDesign, elementDesc)
  End Sub
  Public Sub SelectElements(contentDesign As ContentDesign, elementDescs As List(Of Hashtable))
    SelectElements(contentDesign, elementDescs, False)
  End Sub
  ''' <summary>
  ''' Zero or one descriptions fall back to single selection, Nothing meaning no element. With
  ''' several, the list is rebuilt in the content's own "elements" order, and entries not found
  ''' there by Contains are dropped.
  ''' </summary>
  Public Sub SelectElements(contentDesign As ContentDesign, elementDescs As List(Of Hashtable), force As Boolean)
    If elementDescs.Count = 0 Then
      SelectElement(contentDesign, Nothing)
    ElseIf elementDescs.Count = 1 Then
      SelectElement(contentDesign, elementDescs(0))
    Else
      Dim newElementDescs As New List(Of Hashtable)
      For Each elementDesc As Hashtable In contentDesign.Desc("elements")
        If elementDescs.Contains(elementDesc) Then
          newElementDescs.Add(elementDesc)
        End If
      Next
      _SelectElements(contentDesign, newElementDescs, force)
    End If
  End Sub
  Private Sub _SelectElements(contentDesign As ContentDesign, elementDescs As List(Of Hashtable), force As Boolean)
    ComponentTree.SelectContent(contentDesign)
    PropertyTable.SelectElements(contentDesign, elementDescs, force)
    Designer.SelectElements(contentDesign, elementDescs)
  End Sub
  ''' <summary>
  ''' Walks up from the group, through parent content to that content's parent group, until a group
  ''' registered in the alternative-content map is found. Returns False at a group with no parent
  ''' content.
  ''' </summary>
  Public Function HasAlternativeContent(groupDesign As GroupDesign) As Boolean
    Dim gp = groupDesign
    Do
      If Env.AlternativeContentMap.ContainsKey(gp) Then
        Return True
      End If
      If gp.ParentContentDesign Is Nothing Then
        Return False
      End If
      gp = gp.ParentContentDesign.ParentGroupDesign
    Loop
  End Function
  ''' <summary>
  ''' For each ancestor group registered in the map, records the content on the path as that group's
  ''' current alternative, so the chosen branch is the one shown. Each content must have a parent
  ''' group, and the loop ends at the group with no parent content.
  ''' </summary>
  Public Sub UpdateAlternativeContent(contentDesign As ContentDesign)
    Dim cd = contentDesign
    While cd IsNot Nothing
      If Env.AlternativeContentMap.ContainsKey(cd.ParentGroupDesign) Then
        Env.AlternativeContentMap(cd.ParentGroupDesign) = cd
      End If
      cd = cd.ParentGroupDesign.ParentContentDesign
    End While
  End Sub
  Public Sub UpdateAppearance()
    ComponentTree.UpdateAppearance()
    PropertyTable.UpdateAppearance()
    Designer.UpdateAppearance()
  End Sub
  Public Sub OpenFmBackground()
    If FmBackground Is Nothing Then
      FmBackground = New FmBackground(Me)
    End If
    FmBackground.Show()
    FmBackground.Select()
  End Sub
  ''' <summary>
  ''' Round-trips the array through a UTF-8 temp file opened in notepad. The write time decides
  ''' whether anything was saved. A parse failure offers a retry, and cancelling returns the
  ''' original desc unchanged. The temp file is deleted in every case.
  ''' </summary>
  Public Function EditArrayDesc(desc As ArrayList) As ArrayList
    Using DialogBlock()
      Dim path = IO.Path.GetTempFileName()
      Try
        Using sw = New System.IO.StreamWriter(path, False, New System.Text.UTF8Encoding(True))
          WriteUtil.WriteArray(sw, desc)
        End Using
        Dim t = IO.File.GetLastWriteTime(path)
        Dim again As Boolean
        Do
          again = False
          Try
            Using p = New System.Diagnostics.Process()
              p.StartInfo.FileName = "notepad"
              p.StartInfo.Arguments = path
              p.Start()
              p.WaitForExit()
            End Using
            If IO.File.GetLastWriteTime(path) > t Then
              Dim read = MJson.MakeTree(path)
              If Not DesignerUtil.DescEq(desc, read) Then
                Return DesignerUtil.RegularizeArrayDesc(read)
              End If
            End If
          Catch ex As Exception
            Using DialogBlock()
              If MessageBox.Show("編集内容が不正です" & vbCrLf & ex.Message & vbCrLf & "もう一度編集しますか？", "エラー", MessageBoxButtons.OKCancel) = DialogResult.OK Then
                again = True
              End If
            End Using
          End Try
        Loop While again
        Return desc
      Finally
        IO.File.Delete(path)
      End Try
    End Using
  End Function
  ''' <summary>
  ''' Same editing loop as EditArrayDesc, but a changed, valid list is committed as one undoable
  ''' ModifyContent on "elements" instead of being returned.
  ''' </summary>
  Public Sub EditElements(contentDesign As ContentDesign)
    Using DialogBlock()
      Dim path = IO.Path.GetTempFileName()
      Try
        Dim desc = DirectCast(contentDesign.Desc("elements"), ArrayList)
        Using sw = New System.IO.StreamWriter(path, False, New System.Text.UTF8Encoding(True))
          WriteUtil.WriteElements(sw, desc)
        End Using
        Dim t = IO.File.GetLastWriteTime(path)
        Dim again As Boolean
        Do
          again = False
          Try
            Using p = New System.Diagnostics.Process()
              p.StartInfo.FileName = "notepad"
              p.StartInfo.Arguments = path
              p.Start()
              p.WaitForExit()
            End Using
            If IO.File.GetLastWriteTime(path) > t Then
              Dim read = MJson.MakeTree(path)
              If Not DesignerUtil.DescEq(desc, read) Then
                Commit(New ModifyContent(contentDesign, New Modify("elements", DesignerUtil.RegularizeElementsDesc(read))))
              End If
            End If
          Catch ex As Exception
            Using DialogBlock()
              If MessageBox.Show("編集内容が不正です" & vbCrLf & ex.Message & vbCrLf & "もう一度編集しますか？", "エラー", MessageBoxButtons.OKCancel) = DialogResult.OK Then
                again = True
              End If
            End Using
          End Try
        Loop While again
      Finally
        IO.File.Delete(path)
      End Try
    End Using
  End Sub
  ''' <summary>
  ''' A Nothing result means the dialog was cancelled, and then nothing is committed.
  ''' </summary>
  Public Sub EditComment(reportDesign As ReportDesign)
    Using dialog As New FrmEditComment(reportDesign.Desc("comment"), True)
      dialog.ShowDialog()
      If dialog.Result IsNot Nothing Then
        Commit(New ModifyReport(New Modify("comment", dialog.Result.Comment)))
      End If
    End Using
  End Sub
  Public Sub EditComment(groupDesign As GroupDesign)
    Using dialog As New FrmEditComment(groupDesign.Desc("comment"), True)
      dialog.ShowDialog()
      If dialog.Result IsNot Nothing Then
        Commit(New ModifyGroup(groupDesign, New Modify("comment", dialog.Result.Comment)))
      End If
    End Using
  End Sub
  Public Sub EditComment(contentDesign As ContentDesign)
    Using dialog As New FrmEditComment(contentDesign.Desc("comment"), True)
      dialog.ShowDialog()
      If dialog.Result IsNot Nothing Then
        Commit(New ModifyContent(contentDesign, New Modify("comment", dialog.Result.Comment)))
      End If
    End Using
  End Sub
  ''' <summary>
  ''' Reuses the property table's merged description when it already shows exactly these elements.
  ''' Otherwise it merges the property definitions of all the elements' types with their values.
  ''' </summary>
  Public Function GetMergedDesc(elementDescs As List(Of Hashtable)) As Hashtable
    If TypeOf PropertyTable.Properties Is ElementsProperties Then
      Dim ep = DirectCast(PropertyTable.Properties, ElementsProperties)
      If ep.DescsEq(elementDescs) Then
        Return ep.Desc
      End If
    End If
    Dim types = DesignerUtil.GetTypes(elementDescs)
    Return DesignerUtil.MergeDescs(DesignerUtil.MergePropertyDefs(Env, types), elementDescs)
  End Function
  Public Sub LeaveEdit()
    If FmDesigner IsNot Nothing AndAlso FmDesigner.UPropertyTable.Editor() IsNot Nothing Then
      FmDesigner.UPropertyTable.LeaveEdit()
    End If
  End Sub

  ''' <summary>
  ''' Each "&lt;%...%&gt;" token, with no percent sign inside, is replaced by one comma-separated
  ''' field of its body. Example: "&lt;%a,b%&gt;" gives "a", or "b" when the designer's Translate
  ''' setting is on.
  ''' </summary>
  Public Function Translate(text As String) As String
    If text IsNot Nothing Then
      Return System.Text.RegularExpressions.Regex.Replace(text, "<%[^%]*%>", New System.Text.RegularExpressions.MatchEvaluator(AddressOf _translate))
    Else
      Return Nothing
    End If
  End Function

  Private Function _translate(m As System.Text.RegularExpressions.Match) As String
    Dim text = m.Value
    ' Removes the two-character delimiters on each side before splitting.
    text = text.Substring(2, text.Length - 4)
    If Env.DesignerSetting.Translate Then
      Return text.Split(",")(1)
    Else
      Return text.Split(",")(0)
    End If
  End Function

  Public Function ImportXlsx() As Boolean
    Dim dialog As New OpenFileDialog
    Using DialogBlock()
      dialog.Title = "取り込むExcelファイルを選択してください"
      dialog.AddExtension = True
      dialog.Filter = "XLSXファイル(*.xlsx)|*.xlsx"
      dialog.InitialDirectory = Env.ImportDirectory
      If dialog.ShowDialog = DialogResult.OK Then
        Using UpdateBlock(EUpdateMode.DESIGN_DATA)
          Try
            Env.ImportDirectory = IO.Path.GetDirectoryName(dialog.FileName)
            ' FileShare.ReadWrite lets a workbook that another program holds open still be read.
            Using stream As IO.FileStream = New IO.FileStream(dialog.FileName,
                               System.IO.FileMode.Open, System.IO.FileAccess.Read,
                               System.IO.FileShare.ReadWrite)
              Dim xWorkBook = New NPOI.XSSF.UserModel.XSSFWorkbook(stream)
              Dim setupFileSheet As New FmSetupFileSheet(xWorkBook)
              setupFileSheet.ShowDialog()
              setupFileSheet.Dispose()
              ' A sheet is chosen only if the user confirmed the sheet dialog. Load's own update
              ' block merges into the DESIGN_DATA block above, so there is one refresh.
              If setupFileSheet.SelectedSheet IsNot Nothing Then
                Dim desc = (New rapidreport.importxlsx.ImportXlsx()).Import(xWorkBook, setupFileSheet.SelectedSheet)
                If desc IsNot Nothing Then
                  Load(desc)
                  Return True
                End If
              End If
            End Using
          Catch ex As Exception
            MessageBox.Show(dialog.FileName & "の読み込みに失敗しました" & vbCrLf & ex.Message, "確認")
          End Try
        End Using
      End If
    End Using
    dialog = Nothing
    Return False
  End Function

End Class
