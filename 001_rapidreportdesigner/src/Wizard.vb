''' <summary>
''' Builds an initial report design from the user's wizard choices and loads it into the designer's
''' Controller. Run shows the wizard dialogs in a loop driven by the shared Step field until a
''' dialog sets CANCEL, EXECUTE or IMPORT_XLSX. Before EXECUTE, SelectSetting must be filled,
''' CreateColsSetting must turn it into the ordered ColsSetting list, and UpdateLayout must pick the
''' SingleLayout or MultiLayout sizes. The chosen Exec method then nests Hashtables and ArrayLists
''' into a report description and passes it to Controller.Load inside a DESIGN_DATA update block.
''' </summary>
Public Class Wizard
  Public Runner As rapidreport.designer.Runner
  Public Controller As rapidreport.designer.Controller
  ''' <summary>
  ''' Preview data taken from the controller's environment; CreateColsSetting reads the column names
  ''' from Data("data")("[root]")("cols").
  ''' </summary>
  Public Data As System.Collections.Hashtable
  ''' <summary>
  ''' Keyed by column name, each value a Hashtable read for "show", "caption", "format", "align" and
  ''' "sum". It starts as Nothing, so it must be assigned before CreateColsSetting runs, or the
  ''' ContainsKey call there throws.
  ''' </summary>
  Public SelectSetting As System.Collections.Hashtable = Nothing
  ''' <summary>
  ''' Ordered list of per-column Hashtables built by CreateColsSetting and read by ExecSingle,
  ''' ExecMulti and ExecMultiExcelSheet; list position decides where each column is placed.
  ''' </summary>
  Public ColsSetting As System.Collections.ArrayList
  ''' <summary>
  ''' Run dispatches on these values. CANCEL, EXECUTE and an IMPORT_XLSX that succeeds end the loop;
  ''' the other values show a dialog.
  ''' </summary>
  Public Enum EStep
    START
    SETUP
    [SELECT]
    CANCEL
    EXECUTE
    IMPORT_XLSX
  End Enum
  Public Enum ETemplateType
    BLANK
    [SINGLE]
    MULTI
  End Enum
  ''' <summary>
  ''' Page size in points plus the column and row capacity for the MULTI template; ExecMulti reads
  ''' Width and MaxRows.
  ''' </summary>
  Public Class MultiLayoutClass
    Public Width As Integer
    Public Height As Integer
    Public MaxCols As Integer
    Public MaxRows As Integer
    Public Sub New( width As Integer , height As Integer , maxCols As Integer , maxRows As Integer )
      Me.Width = width
      Me.Height = height
      Me.MaxCols = maxCols
      Me.MaxRows = maxRows
    End Sub
  End Class
  ''' <summary>
  ''' Page size in points and a Cols by Rows grid of caption/field slots for the SINGLE template;
  ''' FieldWidth is the width of each field box in points.
  ''' </summary>
  Public Class SingleLayoutClass
    Public Width As Integer
    Public Height As Integer
    Public Cols As Integer
    Public Rows As Integer
    Public FieldWidth As Single
    Public Sub New( width As Integer , height As Integer , cols As Integer , rows As Integer , fieldWidth As Single )
      Me.Width = width
      Me.Height = height
      Me.Cols = cols
      Me.Rows = rows
      Me.FieldWidth = fieldWidth
    End Sub
  End Class
  ''' <summary>
  ''' Current wizard step; the dialogs opened by Run receive this Wizard and are expected to change
  ''' it, otherwise Run shows the same dialog again.
  ''' </summary>
  Public [Step] As EStep = EStep.START
  Public TemplateType As ETemplateType
  Public Title As String = "タイトル"
  ''' <summary>
  ''' UpdateLayout matches only the exact lowercase keys "a3", "a4", "a5", "b4" and "b5"; any other
  ''' value leaves both layouts Nothing.
  ''' </summary>
  Public PaperType As String = "a4"
  Public Landscape As Boolean = False
  Public ExcelSheetMode As Boolean = False
  Public SingleLayout As SingleLayoutClass = Nothing
  Public MultiLayout As MultiLayoutClass = Nothing
  ''' <summary>
  ''' Grid units are UNIT (5) points wide. _GetUnitWidth keeps each column's starting share between
  ''' MIN_UNIT and MAX_UNIT units, and the Excel-sheet column width uses MAX_UNIT as a 50-point
  ''' floor.
  ''' </summary>
  Private Const MAX_UNIT As Integer = 50
  Private Const MIN_UNIT As Integer = 6
  Private Const UNIT As Single = 5.0F
  ''' <summary>
  ''' Takes the controller and preview data from the runner, so Data reflects whatever preview data
  ''' the environment holds when the wizard is created.
  ''' </summary>
  Public Sub New( runner As Runner )
    Me.Runner = runner
    Me.Controller = runner.Controller
    Data = Me.Controller.Env.PreviewData
  End Sub
  ''' <summary>
  ''' Clears both layouts first, so that at most the one matching TemplateType is set afterward;
  ''' BLANK and unknown paper types leave both Nothing. Width and height are the paper size in
  ''' points, with A4 at 595 by 842, and landscape swaps them and changes the slot counts.
  ''' </summary>
  Public Sub UpdateLayout()
    Me.MultiLayout = Nothing
    Me.SingleLayout = Nothing
    Select Case TemplateType
    Case ETemplateType.SINGLE
      If Not Landscape Then
        Select Case PaperType
        Case "a3"
          '841.89
          Me.SingleLayout = New SingleLayoutClass ( 842 , 1192 , 2 , 34 , 295 )
        Case "a4"
          '595
          Me.SingleLayout = New SingleLayoutClass ( 595 , 842 , 2 , 22 , 175 )
        Case "a5"
          Me.SingleLayout = New SingleLayoutClass ( 420 , 595 , 1 , 14 , 280 )
        Case "b4"
          '728
          Me.SingleLayout = New SingleLayoutClass ( 728 , 1031 , 2 , 28 , 240 )
        Case "b5"
          '515
          Me.SingleLayout = New SingleLayoutClass ( 515 , 728 , 2 , 18 , 135 )
        End Select
      Else
        Select Case PaperType
        Case "a3"
          '841.89
          Me.SingleLayout = New SingleLayoutClass ( 1192 , 842 , 3 , 22 , 280 )
        Case "a4"
          '595
          Me.SingleLayout = New SingleLayoutClass ( 842 , 595 , 3 , 14 , 160 )
        Case "a5"
          Me.SingleLayout = New SingleLayoutClass ( 595 , 420 , 2 , 8 , 175 )
        Case "b4"
          '728
          Me.SingleLayout = New SingleLayoutClass ( 1031 , 728 , 3 , 18 , 225 )
        Case "b5"
          '515
          Me.SingleLayout = New SingleLayoutClass ( 728 , 515 , 3 , 11 , 125 )
        End Select
      End If
    Case ETemplateType.MULTI
      If Not Landscape Then
        Select Case PaperType
        Case "a3"
          '841.89
          Me.MultiLayout = New MultiLayoutClass ( 842 , 1192 , 15 , 32 )
        Case "a4"
          '595
          Me.MultiLayout = New MultiLayoutClass ( 595 , 842 , 10 , 20 )
        Case "a5"
          Me.MultiLayout = New MultiLayoutClass ( 420 , 595 , 7 , 13 )
        Case "b4"
          '728
          Me.MultiLayout = New MultiLayoutClass ( 728 , 1031 , 12 , 27 )
        Case "b5"
          '515
          Me.MultiLayout = New MultiLayoutClass ( 515 , 728 , 8 , 17 )
        End Select
      Else
        Select Case PaperType
        Case "a3"
          '841.89
          Me.MultiLayout = New MultiLayoutClass ( 1192 , 842 , 20 , 20 )
        Case "a4"
          '595
          Me.MultiLayout = New MultiLayoutClass ( 842 , 595 , 15 , 13 )
        Case "a5"
          Me.MultiLayout = New MultiLayoutClass ( 595 , 420 , 10 , 7 )
        Case "b4"
          '728
          Me.MultiLayout = New MultiLayoutClass ( 1031 , 728 , 20 , 17 )
        Case "b5"
          '515
          Me.MultiLayout = New MultiLayoutClass ( 728 , 515 , 12 , 10 )
        End Select
      End If
    End Select
  End Sub
  ''' <summary>
  ''' Each pass either shows one modal dialog or acts on the current step. EXECUTE dispatches on
  ''' TemplateType and ExcelSheetMode, runs exactly one generator and leaves the loop.
  ''' </summary>
  Public Sub Run()
    Do While True
      Select Case Me.Step
      Case EStep.CANCEL
        Exit Do
      Case EStep.START
        Dim fm As New FmWizardStart ( Me )
        fm.ShowDialog ( )
      Case EStep.SETUP
        Dim fm As New FmWizardSetUp ( Me )
        fm.ShowDialog ( )
      Case EStep.SELECT
        Dim fm As New FmWizardSelect ( Me )
        fm.ShowDialog ( )
      Case EStep.EXECUTE
        ' SINGLE has no Excel-sheet variant, so ExcelSheetMode is ignored for it.
        Select Case TemplateType
        Case ETemplateType.BLANK
          If ExcelSheetMode Then
            ExecBlankExcelSheet ( )
          Else
            ExecBlank ( )
          End If
        Case ETemplateType.SINGLE
          ExecSingle ( )
        Case ETemplateType.MULTI
          If ExcelSheetMode Then
            ExecMultiExcelSheet ( )
          Else
            ExecMulti ( )
          End If
        End Select
        Exit Do
      Case EStep.IMPORT_XLSX
        ' A successful import ends the wizard; a failed one sends the user back to the start
        ' dialog instead of quitting.
        If Me.Controller.ImportXlsx ( ) Then
          Exit Do
        Else
          Me.Step = EStep.START
        End If
      End Select
    Loop
  End Sub
  ''' <summary>
  ''' Rebuilds ColsSetting from scratch, keeping the order of the data's column list rather than
  ''' SelectSetting's order. Columns missing from SelectSetting or with "show" false are dropped.
  ''' </summary>
  Public Sub CreateColsSetting()
    Me.ColsSetting = New ArrayList ( )
    Dim cols As ArrayList = Data ( "data" ) ( "[root]" ) ( "cols" )
    For i As Integer = 0 To cols.Count - 1
      Dim colName As String = cols ( i )
      If SelectSetting.ContainsKey ( colName ) Then
        Dim colSetting = SelectSetting ( colName )
        If colSetting ( "show" ) Then
          Dim col = New Hashtable
          col.Add ( "col_name" , colName )
          col.Add ( "caption" , colSetting ( "caption" ) )
          ' "format" is copied only when present, so _SetUpElement's ContainsKey check can tell
          ' formatted columns apart. "align" and "sum" are always added, even when the setting
          ' lacks them.
          If colSetting.ContainsKey ( "format" ) Then
            col.Add ( "format" , colSetting ( "format"  ) )
          End If
          col.Add ( "align" , colSetting ( "align" ) )
          col.Add ( "sum" , colSetting ( "sum" ) )
          Me.ColsSetting.Add ( col )
        End If
      End If
    Next
  End Sub
  ''' <summary>
  ''' Loads the paper and margins from _GetInitialReportDesc and the default group, with no elements
  ''' added.
  ''' </summary>
  Public Sub ExecBlank()
    Using Me.Controller.UpdateBlock ( rapidreport.designer.Controller.EUpdateMode.DESIGN_DATA )
      Me.Controller.Load ( _GetInitialReportDesc ( ) )
    End Using
  End Sub
  ''' <summary>
  ''' Uses a fixed 4000 by 1000 point page in place of a paper type and landscape flag, giving wide
  ''' room for columns in sheet mode.
  ''' </summary>
  Public Sub ExecBlankExcelSheet()
    Dim reportDesc = New Hashtable
    reportDesc.Add ( "caption" , Title )
    reportDesc.Add ( "excel_sheet" , True )

    Dim paperDesc = New Hashtable
    Dim sizeDesc = New Hashtable
    paperDesc.Add ( "margin" , _GetMarginDesc ( ) )
    sizeDesc.Add ( "width" , 4000 )
    sizeDesc.Add ( "height" , 1000 )
    paperDesc.Add ( "size" , sizeDesc )
    reportDesc.Add ( "paper" , paperDesc )
    reportDesc.Add ( "group" , DesignerUtil.GetInitialGroupDesc ( )  )
    Using Me.Controller.UpdateBlock ( rapidreport.designer.Controller.EUpdateMode.DESIGN_DATA )
      Me.Controller.Load ( reportDesc )
    End Using
  End Sub
  ''' <summary>
  ''' Lays out one record per detail group as caption/field pairs in a grid, with a title above and
  ''' a page counter below. It needs SingleLayout set by UpdateLayout for the SINGLE type and
  ''' ColsSetting built beforehand.
  ''' </summary>
  Public Sub ExecSingle()
    Dim reportDesc = _GetInitialReportDesc ( )
    ' Assumes the initial group has at least one content entry. The following Add calls throw on
    ' keys that already exist, so they rely on the initial group and content lacking those keys.
    Dim groupDesc As Hashtable = reportDesc ( "group" )
    Dim bodyDesc As Hashtable = groupDesc ( "contents" ) ( 0 )
    Dim elements = New ArrayList
    groupDesc.Add ( "caption" , "明細グループ" )
    groupDesc.Add ( "detail" , True )
    groupDesc.Add ( "page_break" , True )
    bodyDesc.Add ( "caption" , "明細" )
    bodyDesc.Add ( "aggregate_src" , True )
    bodyDesc.Add ( "elements" , elements )
    Dim sizeDesc As New Hashtable
    sizeDesc.Add ( "initial" , 0 )
    sizeDesc.Add ( "rev_initial" , True )
    bodyDesc.Add ( "size" , sizeDesc )

    Dim titleDesc As New Hashtable
    Dim titleLayoutDesc As New Hashtable
    Dim titleFontDesc As New Hashtable

    titleDesc.Add ( "type" , "text" )
    titleDesc.Add ( "caption" , "タイトル" )
    titleLayoutDesc.Add ( "x1" , 0 )
    titleLayoutDesc.Add ( "y1" , 10 )
    titleLayoutDesc.Add ( "x2" , 0 )
    titleLayoutDesc.Add ( "rev_x2" , True )
    titleLayoutDesc.Add ( "y2" , 40 )
    titleDesc.Add ( "layout" , titleLayoutDesc )
    titleFontDesc.Add ( "size" , 20 )
    titleDesc.Add ( "font" , titleFontDesc )
    titleDesc.Add ( "halign" , "center" )
    titleDesc.Add ( "valign" , "center" )
    titleDesc.Add ( "text" , Title )
    elements.Add ( titleDesc )

    ' Fills every one of the Cols×Rows slots. Slots past the end of ColsSetting get an empty
    ' caption and a field without "exp", and columns beyond the slot count are not placed.
    For idx As Integer = 0 To Me.SingleLayout.Cols * Me.SingleLayout.Rows - 1
      ' Each slot is a 100-point caption plus a FieldWidth field, followed by a 5-point gap. For
      ' A4 portrait (2 columns, FieldWidth 175), idx 3 gives x = 1 × 280 = 280 and y = 100 + Fix(3
      ' / 2) × 30 = 130; its field ends at 555, which is the 595-point page minus both 20-point
      ' margins.
      Dim x As Single = ( idx Mod Me.SingleLayout.Cols ) * ( UNIT * 21 + Me.SingleLayout.FieldWidth )
      Dim y As Double = 100 + Fix ( idx / Me.SingleLayout.Cols ) * 30

      Dim col As Hashtable = Nothing
      If idx < Me.ColsSetting.Count Then
        col = Me.ColsSetting ( idx )
      End If

      Dim captionDesc As New Hashtable
      Dim captionLayoutDesc As New Hashtable
      Dim captionRectDesc As New Hashtable

      captionDesc.Add ( "type" , "text" )
      captionLayoutDesc.Add ( "x1" , x )
      captionLayoutDesc.Add ( "y1" , y )
      captionLayoutDesc.Add ( "x2" , x + UNIT * 20 )
      captionLayoutDesc.Add ( "y2" , y + 30 )
      captionDesc.Add ( "layout" , captionLayoutDesc )
      captionRectDesc.Add ( "fill_color" , "lightgray" )
      captionDesc.Add ( "valign" , "center" )
      captionDesc.Add ( "rect" , captionRectDesc )
      ' An empty or missing caption falls back to the raw column name.
      If Not col Is Nothing Then
        If Not String.IsNullOrEmpty ( col ( "caption" ) ) Then
          captionDesc.Add ( "text" , col ( "caption" ) )
        Else
          captionDesc.Add ( "text" , col ( "col_name" ) )
        End If
      End If
      elements.Add ( captionDesc )
      Dim fieldDesc As New Hashtable
      Dim fieldLayoutDesc As New Hashtable
      Dim fieldRectDesc As New Hashtable

      fieldDesc.Add ( "type" , "field" )
      fieldLayoutDesc.Add ( "x1" , x + UNIT * 20 )
      fieldLayoutDesc.Add ( "y1" , y )
      fieldLayoutDesc.Add ( "x2" , x + UNIT * 20 + Me.SingleLayout.FieldWidth )
      fieldLayoutDesc.Add ( "y2" , y + 30 )
      fieldDesc.Add ( "layout" , fieldLayoutDesc )
      fieldDesc.Add ( "rect" , fieldRectDesc )
      fieldDesc.Add ( "valign" , "center" )
      ' Only real columns get a data expression: "." plus the sanitized column name, along with
      ' any format and alignment.
      If Not col Is Nothing Then
        fieldDesc.Add ( "exp" , "." + DesignerUtil.SanitizeField ( col ( "col_name" ) ) )
        _SetUpElement ( fieldDesc , col )
      End If
      elements.Add ( fieldDesc )
    Next
    ' Uses indexer assignment rather than Add, so setting a key twice would overwrite instead of
    ' throwing.
    Dim pageCountDesc = New Hashtable
    Dim pageCountLayoutDesc = New Hashtable

    pageCountDesc ( "type" ) = "text"
    pageCountDesc ( "caption" ) = "ページ数"
    pageCountLayoutDesc ( "x1" ) = 0
    pageCountLayoutDesc ( "y1" ) = 30
    pageCountLayoutDesc ( "rev_y1" ) = True
    pageCountLayoutDesc ( "x2" ) = 0
    pageCountLayoutDesc ( "rev_x2" ) = True
    pageCountLayoutDesc ( "y2" ) = 0
    pageCountLayoutDesc ( "rev_y2" ) = True
    pageCountDesc ( "layout" ) = pageCountLayoutDesc
    pageCountDesc ( "halign" ) = "center"
    pageCountDesc ( "valign" ) = "center"
    pageCountDesc ( "text" ) = "#{page_count}/#{page_count.total}"
    elements.Add ( pageCountDesc )

    Using Me.Controller.UpdateBlock ( rapidreport.designer.Controller.EUpdateMode.DESIGN_DATA )
      Me.Controller.Load ( reportDesc )
    End Using
  End Sub
  ''' <summary>
  ''' Builds a header band of column captions and a detail band of fields, laid out side by side
  ''' from x = 0. Both loops compute each column's width the same way, so captions line up over
  ''' their fields.
  ''' </summary>
  Public Sub ExecMultiExcelSheet()
    Dim reportDesc = New Hashtable
    reportDesc.Add ( "caption" , Title )
    reportDesc.Add ( "excel_sheet" , True )
    Dim paperDesc = New Hashtable
    Dim sizeDesc = New Hashtable
    paperDesc.Add ( "margin" , _GetMarginDesc ( ) )
    sizeDesc.Add ( "width" , 4000 )
    sizeDesc.Add ( "height" , 1000 )
    paperDesc.Add ( "size" , sizeDesc )
    reportDesc.Add ( "paper" , paperDesc )
    reportDesc.Add ( "group" , DesignerUtil.GetInitialGroupDesc ( )  )
    ' Reuses the first content of the initial group as the header, then appends a new content
    ' holding the nested detail group.
    Dim contents As ArrayList = CType ( reportDesc ( "group" ) , Hashtable ) ( "contents" )
    Dim headerDesc As Hashtable = contents ( 0 )
    Dim headerElements = New ArrayList
    Dim groupDesc = New Hashtable
    Dim detailGroupDesc = New Hashtable
    Dim childrenDesc = New ArrayList
    Dim bodyDesc = New Hashtable
    Dim detailDesc = New ArrayList

    headerDesc.Add ( "elements" , headerElements )
    contents.Add ( groupDesc )
    groupDesc.Add ( "group" , detailGroupDesc )
    detailGroupDesc.Add ( "contents" , childrenDesc )
    childrenDesc.Add ( bodyDesc )
    bodyDesc.Add ( "elements" , detailDesc )
    headerDesc.Add ( "caption" , "ヘッダ" )
    headerDesc.Add ( "every_page" , True )
    Dim headerSizeDesc As New Hashtable
    headerSizeDesc.Add ( "initial" , 15 )
    headerDesc.Add ( "size" , headerSizeDesc )

    Dim left As Integer = 0
    For i As Integer = 0 To Me.ColsSetting.Count - 1
      Dim colDesc As Hashtable = Me.ColsSetting ( i )
      ' Width is (width + 1) × 5 points, raised to at least 50 and capped at 300; for example, a
      ' width of 20 gives 105 points and a width of 80 gives 300.
      Dim width As Integer = CInt ( Math.Min ( Math.Max ( ( colDesc ( "width" ) + 1) * 5 , MAX_UNIT ) , 300 ) )

      Dim itemCaptionDesc = New Hashtable
      Dim itemCaptionLayoutDesc = New Hashtable
      Dim itemCaptionRectDesc = New Hashtable

      itemCaptionDesc.Add ( "type" , "text" )
      itemCaptionLayoutDesc.Add ( "x1" , left )
      itemCaptionLayoutDesc.Add ( "y1" , 0 )
      itemCaptionLayoutDesc.Add ( "x2" , left + width )
      itemCaptionLayoutDesc.Add ( "y2" , 15 )
      itemCaptionDesc.Add ( "layout" , itemCaptionLayoutDesc )
      itemCaptionDesc.Add ( "valign" , "center" )
      If Not String.IsNullOrEmpty ( colDesc ( "caption" ) ) Then
        itemCaptionDesc.Add ( "text" , colDesc ( "caption" ) )
      Else
        itemCaptionDesc.Add ( "text" , colDesc ( "col_name" ) )
      End If
      itemCaptionDesc.Add ( "rect" , itemCaptionRectDesc )
      headerElements.Add ( itemCaptionDesc )
      left += width
    Next
    groupDesc.Add ( "caption" , "ボディ" )
    detailGroupDesc.Add ( "caption" , "明細グループ" )
    detailGroupDesc.Add ( "detail" , True )
    bodyDesc.Add ( "caption" , "明細" )
    Dim bodySizeDesc = New Hashtable
    bodySizeDesc.Add ( "initial" , 15 )
    bodyDesc.Add ( "size" , bodySizeDesc )
    left = 0
    For i As Integer = 0 To Me.ColsSetting.Count - 1
      Dim colDesc As Hashtable = Me.ColsSetting ( i )
      Dim width As Integer = CInt ( Math.Min ( Math.Max ( ( colDesc ( "width" ) + 1 ) * 5 , MAX_UNIT ) , 300 ) )

      Dim fieldDesc = New Hashtable
      Dim fieldLayoutDesc = New Hashtable
      Dim fieldRectDesc = New Hashtable

      fieldDesc.Add ( "type" , "field" )
      fieldLayoutDesc.Add ( "x1" , left )
      fieldLayoutDesc.Add ( "y1" , 0 )
      fieldLayoutDesc.Add ( "x2" , left + width )
      fieldLayoutDesc.Add ( "y2" , 15 )
      fieldDesc.Add ( "layout" , fieldLayoutDesc )
      fieldDesc.Add ( "valign" , "center" )
      fieldDesc.Add ( "exp" , "." + DesignerUtil.SanitizeField ( colDesc ( "col_name" ) ) )
      ' The three-argument overload is used here; its output is the same as the two-argument form
      ' used elsewhere.
      _SetUpElement ( fieldDesc , colDesc , True )
      fieldDesc.Add ( "rect" , fieldRectDesc )
      detailDesc.Add ( fieldDesc )
      left += width
    Next

    Using Me.Controller.UpdateBlock ( rapidreport.designer.Controller.EUpdateMode.DESIGN_DATA )
      Me.Controller.Load ( reportDesc )
    End Using

  End Sub

  ''' <summary>
  ''' Builds a paged table with a title and column captions in the header, one field row per record
  ''' in the body and per-column sums in the footer. The first content of the initial group becomes
  ''' a background that holds the nested header/body/footer group and the page counter. It needs
  ''' MultiLayout set by UpdateLayout for the MULTI type.
  ''' </summary>
  Public Sub ExecMulti()
    Dim reportDesc = _GetInitialReportDesc ( )
    ' Column widths in UNIT steps, computed once and shared by the header, body and footer loops
    ' so all three line up.
    Dim unitWidth As ArrayList = _GetUnitWidth ( )
    Dim backgroundDesc As Hashtable = CType ( reportDesc ( "group" ) , Hashtable ) ( "contents" ) ( 0 )
    Dim innerGroupDesc = New Hashtable
    Dim detailGroupDesc = New Hashtable
    Dim childrenDesc = New ArrayList
    Dim detailChildrenDesc = New ArrayList
    Dim headerDesc = New Hashtable
    Dim bodyContentDesc = New HashTable
    Dim footerDesc = New Hashtable
    Dim bodyDesc = New Hashtable
    Dim backgrounds = New ArrayList
    Dim headerElements = New ArrayList
    Dim detailElements = New ArrayList
    Dim footerElementsDesc = New ArrayList

    backgroundDesc.Add ( "group" , innerGroupDesc )
    backgroundDesc.Add ( "elements" , backgrounds )
    innerGroupDesc.Add ( "contents" , childrenDesc )
    childrenDesc.Add ( headerDesc )
    childrenDesc.Add ( bodyContentDesc )
    childrenDesc.Add ( footerDesc )
    headerDesc.Add ( "elements" , headerElements )
    bodyContentDesc.Add ( "group" , detailGroupDesc )
    detailGroupDesc.Add ( "contents" , detailChildrenDesc )
    detailChildrenDesc.Add ( bodyDesc )
    bodyDesc.Add ( "elements" , detailElements )
    footerDesc.Add ( "elements" , footerElementsDesc )
    backgroundDesc.Add ( "caption" , "背景" )
    Dim backgroundSizeDesc As New Hashtable
    backgroundSizeDesc.Add ( "initial" , 0 )
    backgroundSizeDesc.Add ( "rev_initial" , True )
    backgroundDesc.Add ( "size" , backgroundSizeDesc )
    Dim headerSizeDesc As New Hashtable
    ' The 100-point header holds the title at y 10–40 and the column captions at y 70–100.
    headerSizeDesc.Add ( "initial" , 100 )
    headerDesc.Add ( "size" , headerSizeDesc )
    headerDesc.Add ( "caption" , "ヘッダ" )
    headerDesc.Add ( "every_page" , True )

    Dim titleDesc As New Hashtable
    Dim titleLayoutDesc As New Hashtable
    Dim titleFontDesc As New Hashtable

    titleDesc.Add ( "type" , "text" )
    titleDesc.Add ( "caption" , "タイトル" )
    titleLayoutDesc.Add ( "x1" , 0 )
    titleLayoutDesc.Add ( "y1" , 10 )
    titleLayoutDesc.Add ( "x2" , 0 )
    titleLayoutDesc.Add ( "rev_x2" , True )
    titleLayoutDesc.Add ( "y2" , 40 )
    titleDesc.Add ( "layout" , titleLayoutDesc )
    titleFontDesc.Add ( "size" , 20 )
    titleDesc.Add ( "font" , titleFontDesc )
    titleDesc.Add ( "halign" , "center" )
    titleDesc.Add ( "valign" , "center" )
    titleDesc.Add ( "text" , Title )
    headerElements.Add ( titleDesc )

    Dim captionLeft As Integer = 0
    For idx As Integer = 0 To Me.ColsSetting.Count - 1
      Dim col As Hashtable = Me.ColsSetting ( idx )
      Dim colWidth As Integer = unitWidth ( idx )

      Dim captionDesc = New Hashtable
      Dim captionLayoutDesc = New Hashtable
      Dim captionRectDesc = New Hashtable

      captionDesc.Add ( "type" , "text" )
      ' Unit offsets are converted to points here: a 28-unit column starting at unit 28 spans x
      ' 140 to 280.
      captionLayoutDesc.Add ( "x1" , captionLeft * UNIT )
      captionLayoutDesc.Add ( "y1" , 70 )
      captionLayoutDesc.Add ( "x2" , ( captionLeft + colWidth ) * UNIT )
      captionLayoutDesc.Add ( "y2" , 100 )
      captionDesc.Add ( "layout" , captionLayoutDesc )
      captionDesc.Add ( "halign" , "center" )
      captionDesc.Add ( "valign" , "center" )
      If Not String.IsNullOrEmpty ( col ( "caption" ) ) Then
        captionDesc.Add ( "text" , col ( "caption" ) )
      Else
        captionDesc.Add ( "text" , col ( "col_name" ) )
      End If
      captionRectDesc.Add ( "fill_color" , "lightgray" )
      captionDesc.Add ( "rect" , captionRectDesc )
      headerElements.Add ( captionDesc )
      captionLeft += colWidth
    Next
    bodyContentDesc.Add ( "caption" , "ボディ" )
    detailGroupDesc.Add ( "caption" , "明細グループ" )
    detailGroupDesc.Add ( "detail" , True )
    ' Passes the layout's MaxRows (20 for A4 portrait) as the detail group's max_count.
    Dim detailGroupLayoutDesc As New HashTable
    detailGroupLayoutDesc.Add ( "max_count" , Me.MultiLayout.MaxRows )
    detailGroupDesc.Add ( "layout" , detailGroupLayoutDesc )
    bodyDesc.Add ( "caption" , "明細" )
    Dim bodySizeDesc = New Hashtable
    bodySizeDesc.Add ( "initial" , 30 )
    bodyDesc.Add ( "size" , bodySizeDesc )

    Dim fieldLeft As Integer = 0
    For idx As Integer = 0 To Me.ColsSetting.Count - 1
      Dim col As Hashtable = Me.ColsSetting ( idx )
      Dim colWidth As Integer = unitWidth ( idx )

      Dim fieldDesc = New Hashtable
      Dim fieldLayoutDesc = New Hashtable
      Dim fieldRectDesc = New Hashtable

      fieldDesc.Add ( "type" , "field" )
      fieldLayoutDesc.Add ( "x1" , fieldLeft * UNIT )
      fieldLayoutDesc.Add ( "y1" , 0 )
      fieldLayoutDesc.Add ( "x2" , ( fieldLeft + colWidth ) * UNIT )
      fieldLayoutDesc.Add ( "y2" , 30 )
      fieldDesc.Add ( "layout" , fieldLayoutDesc )
      fieldDesc.Add ( "valign" , "center" )
      fieldDesc.Add ( "exp" , "." + DesignerUtil.SanitizeField ( col ( "col_name" ) ) )
      _SetUpElement ( fieldDesc , col )
      fieldDesc.Add ( "rect" , fieldRectDesc )
      detailElements.Add ( fieldDesc )
      fieldLeft += colWidth
    Next
    footerDesc.Add ( "caption" , "フッタ" )
    Dim footerSizeDesc As New Hashtable
    footerSizeDesc.Add ( "initial" , 30 )
    footerDesc.Add ( "size" , footerSizeDesc )
    ' sumLeft advances for every column, not just summed ones, so each sum stays under its own
    ' column.
    Dim sumLeft As Integer = 0
    For idx As Integer = 0 To Me.ColsSetting.Count - 1
      Dim col As Hashtable = Me.ColsSetting ( idx )
      Dim colWidth As Integer = unitWidth ( idx )
      ' A summed column gets a background frame over its full width, a 15-point (3-unit) label on
      ' the left and the sum field filling the rest. A column narrower than 3 units would give the
      ' field an x2 smaller than its x1.
      If col ( "sum" ) Then
        Dim sumFrameDesc = New Hashtable
        Dim sumFrameLayoutDesc = New Hashtable

        sumFrameDesc.Add ( "type" , "rect" )
        sumFrameLayoutDesc.Add ( "x1" , sumLeft * UNIT )
        sumFrameLayoutDesc.Add ( "y1" , 0 )
        sumFrameLayoutDesc.Add ( "x2" , ( sumLeft + colWidth ) * UNIT )
        sumFrameLayoutDesc.Add ( "y2" , 30 )
        sumFrameDesc.Add ( "layout" , sumFrameLayoutDesc )
        sumFrameDesc.Add ( "background" , True )
        footerElementsDesc.Add ( sumFrameDesc )


        Dim labelDesc = New Hashtable
        Dim labelLayoutDesc = New Hashtable

        labelDesc.Add ( "type" , "text" )
        labelLayoutDesc.Add ( "x1" , sumLeft * UNIT )
        labelLayoutDesc.Add ( "y1" , 0 )
        labelLayoutDesc.Add ( "x2" , ( sumLeft + 3 ) * UNIT )
        labelLayoutDesc.Add ( "y2" , 30 )
        labelDesc.Add ( "layout" , labelLayoutDesc )
        labelDesc.Add ( "halign" , "center" )
        labelDesc.Add ( "valign" , "center" )
        labelDesc.Add ( "text" , "計" )
        footerElementsDesc.Add ( labelDesc )

        Dim fieldDesc = New Hashtable
        Dim fieldLayoutDesc = New Hashtable


        fieldDesc.Add ( "type" , "field" )
        fieldLayoutDesc.Add ( "x1" , ( sumLeft + 3 ) * UNIT )
        fieldLayoutDesc.Add ( "y1" , 0 )
        fieldLayoutDesc.Add ( "x2" , ( sumLeft + colWidth ) * UNIT )
        fieldLayoutDesc.Add ( "y2" , 30 )
        fieldDesc.Add ( "layout" , fieldLayoutDesc )
        fieldDesc.Add ( "valign" , "center" )
        ' The "sum." prefix selects the column's total rather than a single record's value.
        fieldDesc.Add ( "exp" , "sum." + DesignerUtil.SanitizeField ( col ( "col_name" ) ) )
        _SetUpElement ( fieldDesc , col )
        footerElementsDesc.Add ( fieldDesc )
      End If
      sumLeft += colWidth
    Next

    Dim pageCountDesc = New Hashtable
    Dim pageCountLayoutDesc = New Hashtable

    pageCountDesc ( "type" ) = "text"
    pageCountDesc ( "caption" ) = "ページ数"
    pageCountLayoutDesc ( "x1" ) = 0
    pageCountLayoutDesc ( "y1" ) = 30
    pageCountLayoutDesc ( "rev_y1" ) = True
    pageCountLayoutDesc ( "x2" ) = 0
    pageCountLayoutDesc ( "rev_x2" ) = True
    pageCountLayoutDesc ( "y2" ) = 0
    pageCountLayoutDesc ( "rev_y2" ) = True
    pageCountDesc ( "layout" ) = pageCountLayoutDesc
    pageCountDesc ( "halign" ) = "center"
    pageCountDesc ( "valign" ) = "center"
    pageCountDesc ( "text" ) = "#{page_count}/#{page_count.total}"
    ' The page counter goes into the background content, not the footer.
    backgrounds.Add ( pageCountDesc )

    ' Every generator loads through the same DESIGN_DATA update block.
    Using Me.Controller.UpdateBlock ( rapidreport.designer.Controller.EUpdateMode.DESIGN_DATA )
      Me.Controller.Load ( reportDesc )
    End Using
  End Sub

  ''' <summary>
  ''' Shared starting point for the non-sheet generators: caption, paper type, orientation, margins
  ''' and the default group from DesignerUtil.
  ''' </summary>
  Private Function _GetInitialReportDesc ( ) As Hashtable
    Dim reportDesc = New Hashtable ( ) From {
      { "caption" , Title }
    }
    Dim paperDesc = New Hashtable
    paperDesc.Add ( "type" , PaperType )
    paperDesc.Add ( "landscape" , Landscape )
    paperDesc.Add ( "margin" , _GetMarginDesc ( ) )
    reportDesc.Add ( "paper" , paperDesc )
    reportDesc.Add ( "group" , DesignerUtil.GetInitialGroupDesc ( )  )
    Return reportDesc
  End Function
  ''' <summary>
  ''' Twenty points per side. _GetUnitWidth subtracts 40 from the page width to match the left and
  ''' right margins.
  ''' </summary>
  Private Function _GetMarginDesc ( ) As Hashtable
    Return New Hashtable ( ) From {
      { "top" , 20 },
      { "left" , 20 },
      { "bottom" , 20 },
      { "right" , 20 }
    }
  End Function
  Private Sub _SetUpElement ( e As Hashtable , col As Hashtable )
    _SetUpElement ( e , col , False )
  End Sub
  ''' <summary>
  ''' Hashtable.Add throws on a key that already exists, so callers must not have set "formatter" or
  ''' "halign" on the element beforehand. Columns from CreateColsSetting always carry "align", so
  ''' halign is always added for them, possibly as Nothing.
  ''' </summary>
  Private Sub _SetUpElement ( e As Hashtable , col As Hashtable , xlsFormat As Boolean )
    If col.ContainsKey ( "format" ) Then
      Dim formatterDesc = New Hashtable
      formatterDesc.Add ( "type" , "default" )
      formatterDesc.Add ( "format" , col ( "format" ) )
      e.Add ( "formatter" , formatterDesc )
    End If
    If col.ContainsKey ( "align" ) Then
      e.Add ( "halign" , col ( "align" ) )
    End If
  End Sub
  ''' <summary>
  ''' Splits the printable width into per-column unit counts that add up to it when the limits
  ''' allow. For A4 portrait, totalWidth = Fix(555 / 5) = 111; four columns start at 27 each (sum
  ''' 108), and the balancing pass raises the first three to 28.
  ''' </summary>
  Private Function _GetUnitWidth( ) As ArrayList
    Dim ret As New ArrayList
    ' The 40 points removed match the 20-point left and right margins from _GetMarginDesc.
    Dim totalWidth As Integer = Fix ( ( Me.MultiLayout.Width - 40 ) / UNIT )
    For Each col As Hashtable In ColsSetting
      ' Even share per column, kept between MIN_UNIT and MAX_UNIT; the division runs only when
      ' there is at least one column, so an empty ColsSetting returns an empty list.
      ret.Add ( Math.Max ( Math.Min ( Fix ( totalWidth / ColsSetting.Count ) , MAX_UNIT ) , MIN_UNIT) )
    Next

    Dim sum As Integer = 0
    For Each unitValue As Integer In ret
      sum += unitValue
    Next

    ' Moves one unit at a time, from the first column on, until the total matches. Growth has no
    ' upper limit here, so a single column starts at 50 units and ends at all 111.
    Do While sum <> totalWidth
      Dim changed As Boolean = False
      For i As Integer = 0 To ret.Count - 1
        ' Columns are shrunk only while above MIN_UNIT. With 30 columns on A4 portrait each stays
        ' at 6 units (180 in total), nothing changes, and the result is wider than totalWidth.
        If sum > totalWidth And ret(i) > MIN_UNIT Then
          ret ( i ) -= 1
          sum -= 1
          changed = True
        ElseIf sum < totalWidth Then
          ret ( i ) += 1
          sum += 1
          changed = True
        End If
        If sum = totalWidth Then
          Exit Do
        End If
      Next
      ' Stops when no column could be adjusted, which keeps the loop from running forever when
      ' every column is already at MIN_UNIT.
      If Not changed Then
        Exit Do
      End If
    Loop

    Return ret
  End Function
End Class
