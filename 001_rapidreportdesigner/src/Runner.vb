' Runner holds the current report-runner configuration, which combines a data source choice,
' column definitions and a report description. It loads and saves that configuration as a JSON
' tree and turns fetched data into pages for preview, PDF or Excel output. In interactive mode,
' _RunInteractive is a loop over Step: each pass shows the dialog or setup object for the current
' step, passing it this runner, and then reads Step again. Other modes hand the runner to a
' SilentRunner. LoadInstance parses into LoadingInstance and ApplyInstance commits it, so a parse
' failure leaves Instance as it was.
Option Strict Off
Imports jp.co.teltarix.report
Imports jp.co.teltarix.report.data
Imports jp.co.teltarix.report.renderer.pdf
Imports jp.co.teltarix.report.renderer.xlsx
Imports NPOI.XSSF.UserModel
Imports System.IO
Imports teltarix.common
Imports teltarix.table

Public Class Runner

	Public Controller As Controller
	Public ExecuteOptions As ExecuteOptions


	''' <summary>
	''' LOAD, SETUP and FETCH only choose the next step; each of the other steps except CANCEL shows
	''' a dialog or runs a setup object.
	''' </summary>
	Public Enum EStep
		LOAD
		SETUP_SELECT
		SETUP
		SETUP_DB
		SETUP_FILE
		SETUP_EDIT
		DESIGN
		FETCH
		FETCH_DB_BUILD
		FETCH_DB_EDIT
		FETCH_FILE
		FETCH_EDIT
		CANCEL
	End Enum


	Public Enum EDataSrcType
		DB
		FILE
		EDIT
	End Enum


	''' <summary>
	''' Because the DB enum value is zero, an instance built with the parameterless constructor has
	''' DataSrcType DB, with Cols and ReportDesc Nothing.
	''' </summary>
	Public Class InstanceClass
		Public DataSrcType As EDataSrcType
		Public DataSrcDB As New DataSrcDB
		Public DataSrcFile As New DataSrcFile
		Public DataSrcEdit As New DataSrcEdit
		Public Cols As Fetch.Cols = Nothing
		Public ReportDesc As Hashtable = Nothing


		Public Sub New()
			' キャンセル用
		End Sub


		''' <summary>
		''' Reads the layout written by Runner.GetDesc. datasrc_type selects which one
		''' sub-description is loaded, and the other two data source objects stay freshly
		''' constructed. An unknown type loads none of them and leaves DataSrcType at DB.
		''' </summary>
		Public Sub New(desc As Hashtable)
			Select Case desc("datasrc_type")
				Case "db"
					Me.DataSrcType = EDataSrcType.DB
					Me.DataSrcDB.Load(CType(desc("datasrc_db"), Hashtable))
				Case "file"
					Me.DataSrcType = EDataSrcType.FILE
					Me.DataSrcFile.Load(CType(desc("datasrc_file"), Hashtable))
				Case "edit"
					Me.DataSrcType = EDataSrcType.EDIT
					Me.DataSrcEdit.Load(CType(desc("datasrc_edit"), Hashtable))
			End Select

			Me.Cols = New Fetch.Cols(desc("cols"))

			Me.ReportDesc = desc("report")

		End Sub


		''' <summary>
		''' Any type other than FILE or EDIT falls through to DB. The EDIT source is built without
		''' the runner method.
		''' </summary>
		Public Function GetDataSource(runner As Runner, param As Hashtable, runnerMethod As RunnerMethod) As IReportDataSource
			Select Case Me.DataSrcType
				Case EDataSrcType.FILE
					Return Me.DataSrcFile.GetDataSource(runner, param, runnerMethod)
				Case EDataSrcType.EDIT
					Return Me.DataSrcEdit.GetDataSource(runner, param)
				Case Else
					Return Me.DataSrcDB.GetDataSource(runner, param, runnerMethod)
			End Select
		End Function

	End Class


	''' <summary>
	''' Keeps the file path with the parsed instance so that ApplyInstance records the path only
	''' when the instance is committed.
	''' </summary>
	Public Class LoadingInstanceClass
		Public Instance As InstanceClass
		Public Path As String


		Public Sub New(instance As InstanceClass, path As String)
			Me.Instance = instance
			Me.Path = path
		End Sub

	End Class


	''' <summary>
	''' With no file to load, the interactive loop starts at the setup selection dialog.
	''' </summary>
	Public [Step] As EStep = EStep.SETUP_SELECT
	Public Instance As InstanceClass = Nothing
	Public LoadingInstance As LoadingInstanceClass = Nothing


	Public Sub New(controller As Controller, executeOptions As ExecuteOptions)
		Me.Controller = controller
		Me.ExecuteOptions = executeOptions
	End Sub


	Public Sub NewInstance()
		Me.Instance = New InstanceClass
	End Sub


	''' <summary>
	''' The tree is parsed before any field is assigned, so if MakeTree throws, LoadingInstance and
	''' Step keep their old values.
	''' </summary>
	Public Sub LoadInstance(path As String)
		Me.LoadingInstance = New LoadingInstanceClass(New InstanceClass(Json.MJson.MakeTree(path)), path)
		Me.Step = EStep.LOAD
	End Sub


	''' <summary>
	''' Requires a successful LoadInstance first. LoadingInstance is cleared afterwards, so a second
	''' call would fail on Nothing.
	''' </summary>
	Public Sub ApplyInstance()
		Me.Instance = Me.LoadingInstance.Instance
		Me.Controller.Env.SetReportRunnerFilePath(Me.LoadingInstance.Path)
		Me.LoadingInstance = Nothing
	End Sub


	''' <summary>
	''' The runner method object comes from Env and is cleared before each data source is built from
	''' it.
	''' </summary>
	Public Function GetDataSource(param As Hashtable) As IReportDataSource
		Dim runnerMethod As RunnerMethod = Me.Controller.Env.GetRunnerMethod
		runnerMethod.Clear()
		Return Me.Instance.GetDataSource(Me, param, runnerMethod)
	End Function


	''' <summary>
	''' Writes the same tree that InstanceClass.New(desc) reads back. It then records the path and
	''' sets the undo save point.
	''' </summary>
	Public Sub Save(path As String)
		Dim desc As Hashtable = GetDesc()
		Json.MJson.WriteTree(desc, path, False, True)

		Me.Controller.Env.SetReportRunnerFilePath(path)
		Me.Controller.UndoBuffer.SetSavePoint()
	End Sub


	''' <summary>
	''' A mode not listed here returns the Integer default of 0.
	''' </summary>
	Public Function Run() As Integer
		Select Case Me.ExecuteOptions.Mode
			Case ExecuteOptions.EMode.INTERACTIVE
				Return _RunInteractive()
			Case ExecuteOptions.EMode.PREVIEW
				Return SilentRunner.Preview().Run(Me)
			Case ExecuteOptions.EMode.PRINT
				Return SilentRunner.Print().Run(Me)
			Case ExecuteOptions.EMode.PRINT_NODIALOG
				Return SilentRunner.PrintNoDialog().Run(Me)
			Case ExecuteOptions.EMode.OUTPUT_PDF
				Return SilentRunner.OutputPdf().Run(Me)
			Case ExecuteOptions.EMode.OUTPUT_EXCEL
				Return SilentRunner.OutputExcel().Run(Me)
		End Select
	End Function


	Private Function _RunInteractive() As Integer
		If Me.ExecuteOptions.ReportRunnerFilePath IsNot Nothing Then
			Try
				Me.LoadInstance(Me.ExecuteOptions.ReportRunnerFilePath)
			Catch ex As Exception
				MessageBox.Show(Me.ExecuteOptions.ReportRunnerFilePath + "の読み込みに失敗しました")
			End Try
		End If

		' The loop leaves only on CANCEL or an unrecognised data source type. A dialog that closes
		' without changing Step is shown again.
		While True
			Select Case Me.Step
				Case EStep.CANCEL
					Exit While
				Case EStep.LOAD
					Me.ApplyInstance()
					Me.Step = EStep.FETCH

				Case EStep.SETUP_SELECT
					Dim fmSetupSelect As New FmSetupSelect(Me)
					fmSetupSelect.ShowDialog()

				Case EStep.SETUP
					Select Case Me.Instance.DataSrcType
						Case EDataSrcType.DB
							Me.Step = EStep.SETUP_DB
						Case EDataSrcType.FILE
							Me.Step = EStep.SETUP_FILE
						Case EDataSrcType.EDIT
							Me.Step = EStep.SETUP_EDIT
						Case Else
							' Leaving the loop here still returns RETURNCODE_OK.
							Exit While
					End Select

				Case EStep.SETUP_DB
					Dim setupDB As New SetupDB(Me)
					setupDB.Run()

				Case EStep.SETUP_FILE
					Dim setupFile As New SetupFile(Me)
					setupFile.Run()

				Case EStep.SETUP_EDIT
					Dim setupEdit As New SetupEdit(Me)
					setupEdit.Run()

				Case EStep.DESIGN
					Me.Controller.Env.PreviewData = CreateDesignData()
					Dim fm As New FmDesigner(Me)
					fm.ShowDialog()

				Case EStep.FETCH
					Select Case Me.Instance.DataSrcType
						Case EDataSrcType.DB
							Select Case Me.Instance.DataSrcDB.Mode
								Case DataSrcDB.EMode.BUILD
									Me.Step = EStep.FETCH_DB_BUILD
								Case DataSrcDB.EMode.EDIT
									Me.Step = EStep.FETCH_DB_EDIT
							End Select
						Case EDataSrcType.FILE
							Me.Step = EStep.FETCH_FILE
						Case EDataSrcType.EDIT
							Me.Step = EStep.FETCH_EDIT
						Case Else
							Exit While
					End Select


				Case EStep.FETCH_DB_BUILD
					' LoadParam passes the parameters saved next to the runner file, or Nothing
					' when that file is missing or unreadable.
					Dim fm As New FmFetchDBBuild(Me, Me.LoadParam)
					fm.ShowDialog()

				Case EStep.FETCH_DB_EDIT
					Dim fm As New FmFetchDBEdit(Me, Me.LoadParam)
					fm.ShowDialog()

				Case EStep.FETCH_FILE
					Dim fm As New FmFetchFile(Me, Me.LoadParam)
					fm.ShowDialog()

				Case EStep.FETCH_EDIT
					Dim fm As New FmFetchEdit(Me, Me.LoadParam)
					fm.ShowDialog()

			End Select
		End While

		Return RETURNCODE_OK
	End Function


	''' <summary>
	''' With TRIAL licensing, the design is built from the description returned by AddTrialElement
	''' instead of the stored one.
	''' </summary>
	Public Function GetReportDesign() As ReportDesign
		Dim desc As Hashtable = Me.Instance.ReportDesc
		If Me.Controller.Env.Licensing = Environment.ELicensing.TRIAL Then
			desc = DesignerUtil.AddTrialElement(Me.Instance.ReportDesc)
		End If

		Dim setting As ReportSetting = Me.Controller.Env.ReportSetting
		Return New ReportDesign(desc, setting)
	End Function


	Public Function GetPages(dc As DataCompound) As ReportPages
		Return GetPages(GetReportDesign(), dc)
	End Function


	''' <summary>
	''' Global scope entries are key/value tables whose values are parsed with Fetch.ParseValue. A
	''' repeated key, or a key the report already has, is overwritten, so the last entry wins.
	''' </summary>
	Public Function GetPages(reportDesign As ReportDesign, dc As DataCompound) As ReportPages
		Dim report As New Report(reportDesign)

		For Each ht As Hashtable In dc.GlobalScope
			Dim key As String = ht("key")
			Dim value = Fetch.ParseValue(ht("value"))

			If Not report.GlobalScope.ContainsKey(key) Then
				report.GlobalScope.Add(key, value)
			Else
				report.GlobalScope(key) = value
			End If
		Next

		report.Fill(dc.DataSource)

		Return report.GetPages
	End Function


	Public Sub ExecutePreview(dc As DataCompound)
		Dim fm As New FmPrintPreview(Me, Me.GetReportDesign(), dc)
		fm.ShowDialog()
	End Sub


	''' <summary>
	''' Format is set on the shared runner method only while rendering. Finally resets it to Nothing
	''' even when rendering throws. FileMode.Create overwrites an existing file.
	''' </summary>
	Public Sub ExecuteOutputPdf(pages As ReportPages, filePath As String)
		Try
			Me.Controller.Env.GetRunnerMethod().Instance.Format = "pdf"
			Using fout As New FileStream(filePath, FileMode.Create)
				Dim pdfRendererSetting As New PdfRendererSetting
				pdfRendererSetting.ElementRendererMap = Me.Controller.Env.PdfElementRendererMap


				Dim renderer As New PdfRenderer(fout, pdfRendererSetting)
				pages.Render(renderer)
			End Using
		Finally
			Me.Controller.Env.GetRunnerMethod().Instance.Format = Nothing
		End Try
	End Sub


	''' <summary>
	''' Uses the same Format set-and-reset pattern as the PDF output, with "excel".
	''' </summary>
	Public Sub ExecuteOutputExcel(pages As ReportPages, filePath As String)
		Try
			Me.Controller.Env.GetRunnerMethod().Instance.Format = "excel"
			Using fout As New FileStream(filePath, FileMode.Create)
				Dim workbook As New XSSFWorkbook
				Dim renderer As New XlsxRenderer(workbook)
				renderer.Setting.ElementRendererMap = Me.Controller.Env.XlsxElementRendererMap
				renderer.NewSheet("report")
				' When excel_sheet is true, the whole report is rendered onto the single sheet
				' "report". A missing key gives CBool(Nothing) = False, so the pages are rendered
				' one by one instead.
				If CBool(pages.Report.Design.Desc("excel_sheet")) Then
					renderer.RenderSheet(pages.Report)
				Else
					pages.Render(renderer)
				End If
				workbook.Write(fout)
			End Using
		Finally
			Me.Controller.Env.GetRunnerMethod().Instance.Format = Nothing
		End Try
	End Sub


	''' <summary>
	''' Designer preview data has empty global and page lists, and the column-derived data sits
	''' under the "[root]" key.
	''' </summary>
	Public Function CreateDesignData() As Hashtable
		Dim designData As New Hashtable
		designData("global") = New ArrayList
		designData("page") = New ArrayList
		designData("data") = New Hashtable

		designData("data")("[root]") = Me.Instance.Cols.CreateDesignData
		Return designData
	End Function


	Public Function GetDesc() As Hashtable
		Dim desc As New Hashtable
		Select Case Me.Instance.DataSrcType
			Case EDataSrcType.DB
				desc("datasrc_type") = "db"
				desc("datasrc_db") = Me.Instance.DataSrcDB.GetDesc
			Case EDataSrcType.FILE
				desc("datasrc_type") = "file"
				desc("datasrc_file") = Me.Instance.DataSrcFile.GetDesc
			Case EDataSrcType.EDIT
				desc("datasrc_type") = "edit"
				desc("datasrc_edit") = Me.Instance.DataSrcEdit.GetDesc
		End Select

		desc("cols") = Me.Instance.Cols.GetDesc
		desc("report") = Me.Instance.ReportDesc
		Return desc
	End Function


	''' <summary>
	''' The parameter file path is derived from the current runner file path in Env.
	''' </summary>
	Public Function LoadParam() As Hashtable
		Return LoadParam(GetParamFilePath(Me.Controller.Env.ReportRunnerFilePath))
	End Function


	''' <summary>
	''' A missing file, or any error while reading or parsing it, gives Nothing.
	''' </summary>
	Public Function LoadParam(path As String) As Hashtable
		Try
			If File.Exists(path) Then
				Return Json.MJson.MakeTree(path)
			End If
		Catch ex As Exception
		End Try
		Return Nothing
	End Function


	''' <summary>
	''' Write errors are swallowed, so a failed save is not reported to the caller.
	''' </summary>
	Public Sub SaveParam(desc As Hashtable)
		Try
			Json.MJson.WriteTree(desc, GetParamFilePath(Me.Controller.Env.ReportRunnerFilePath), True, True)
		Catch ex As Exception
		End Try
	End Sub


	''' <summary>
	''' The base is the runner file name, or the new-file label when there is no path, with a trial
	''' suffix under TRIAL licensing.
	''' </summary>
	Public Function GetTitle() As String
		Dim fileName As String = ""
		If Me.Controller.Env.ReportRunnerFilePath IsNot Nothing Then
			fileName = Path.GetFileName(Me.Controller.Env.ReportRunnerFilePath)
		Else
			fileName = "(新規)"
		End If

		If Me.Controller.Env.Licensing = Environment.ELicensing.TRIAL Then
			Return fileName + " - RapidReportRunner[評価版]"
		Else
			Return fileName + " - RapidReportRunner"
		End If
	End Function


	Public Shared Function ClosingConfirm() As Boolean
		' Button2 (Cancel) is the default. Any result other than Cancel returns True.
		Dim ret As DialogResult = MessageBox.Show("設定内容を保存せずに閉じます。よろしいですか？", "確認", MessageBoxButtons.OKCancel, MessageBoxIcon.None, MessageBoxDefaultButton.Button2)
		If ret = DialogResult.Cancel Then
			Return False
		Else
			Return True
		End If
	End Function


	''' <summary>
	''' The parameter file is the runner file's name with a .json extension in the same folder, e.g.
	''' C:\work\a.rrn becomes C:\work\a.json.
	''' </summary>
	Public Shared Function GetParamFilePath(reportRunnerFilePath As String) As String
		Return Path.Combine(Path.GetDirectoryName(reportRunnerFilePath), Path.GetFileNameWithoutExtension(reportRunnerFilePath) + ".json")
	End Function

End Class
