' Base form that runs a fixed load sequence over all nested controls and offers clearing,
' validation, messaging and wait-cursor helpers. In run-time mode, Load first collects initialize
' blocks from the controls and calls Initialize on each of them. SafeInit handlers may then
' cancel, which disposes the form. Otherwise the form marks itself initialized, applies its style,
' then updates the controls' schema, style and load state, clears, and raises SafeLoad. The blocks
' are disposed in Finally whether the sequence succeeds or throws. IsInitialized decides whether
' StyleClass setters restyle at once, and IsClearing keeps Clear from re-entering itself.
Option Strict Off

Imports System.Collections.Generic
Imports System.ComponentModel
Imports System.Linq
Imports System.Windows.Forms
Imports teltarix.table
Imports log4net
Imports teltarix.common.Map
Imports teltarix.common.Closure
<DefaultEvent("SafeInit")> _
Public Class UForm
	Inherits Form
	Implements IDynamicStyle
    ''' <summary>
    ''' The logger is typed as Object, so with Option Strict Off the Error call in the Load handler
    ''' binds late.
    ''' </summary>
    Private Shared _Logger As Object = log4net.LogManager.GetLogger("teltarix.common.UForm")

	''' <summary>
	''' cancel is passed ByRef, so any handler can set it to True to stop the load.
	''' </summary>
	Public Event SafeInit(ByVal sender As UForm, ByRef cancel As Boolean)
	Public Event SafeLoad(ByVal sender As UForm)
	Public Event Clearing(ByVal sender As UForm)

    Public IsInitialized As Boolean = False
    Public IsLoaded As Boolean = False
	Public IsClearing As Boolean = False
	Public IsFormClosing As Boolean = False
    Public FunctionControl As Control = Nothing

	Private Sub UForm_Load(sender As Object, e As EventArgs) Handles Me.Load
		If RunTimeMode Then
			' Blocks are taken before any control is initialized and stay open until Finally,
			' covering the whole sequence.
			makeInitializeBlocks()
			Try
				MMap.Apply(RecursiveControls, MClosure.Initialize)
				Dim cancel As Boolean = False
				RaiseEvent SafeInit(Me, cancel)
				If cancel Then
					' Disposing here closes the form; IsInitialized and IsLoaded stay False.
					Me.Dispose()
				Else
					' Setting the flag before ApplyStyle means StyleClass setters on this form and
					' its controls restyle immediately from now on.
					IsInitialized = True
					ApplyStyle()

					Dim ctrls = RecursiveControls()
					' Layout is suspended while every control is updated, and ResumeLayout(False)
					' resumes it without forcing a layout pass.
					SuspendLayout()
					MMap.Apply(ctrls, MClosure.UpdateSchema)
					MMap.Apply(ctrls, MClosure.ApplyStyle(Style.MStyle.Style))
					MMap.Apply(ctrls, MClosure.Load)
					ResumeLayout(False)

					' Clear runs after the controls are loaded, so FormClear and Clearing handlers
					' see loaded controls. IsLoaded becomes True only after the SafeLoad handlers
					' return.
					Clear()
					RaiseEvent SafeLoad(Me)
					IsLoaded = True
                End If
            Catch ex As Exception
                _Logger.Error(ex.Message + vbCrLf + ex.StackTrace)
                ' The error is logged and then rethrown, so the caller of Load still sees the
                ' failure.
                Throw ex
			Finally
				disposeInitializeBlocks()
			End Try
		End If
	End Sub

	Private Sub UForm_FormClosed(sender As Object, e As FormClosedEventArgs) Handles Me.FormClosed
		MMap.Apply(RecursiveControls(), MClosure.UnLoad)
	End Sub

	Private Sub UForm_KeyDown(sender As Object, e As KeyEventArgs) Handles Me.KeyDown
		Select Case e.KeyCode
            Case Keys.F10
                e.Handled = True
        End Select
	End Sub

#Region "initialize"
	''' <summary>
	''' Nothing outside the load sequence, so Initialize records blocks only while a load is
	''' running.
	''' </summary>
	Private initializeBlock As List(Of IDisposable) = Nothing
	''' <summary>
	''' During a load, an object that offers an initialize block has that block added so it is
	''' disposed with the others. Every IInitializable object is initialized whether or not a load
	''' is running.
	''' </summary>
	Sub Initialize(ByVal obj As Object)
        If initializeBlock IsNot Nothing AndAlso TypeOf obj Is IInitializeBlock Then
            initializeBlock.Add(DirectCast(obj, IInitializeBlock).GetInitializeBlock())
		End If
		If TypeOf obj Is IInitializable Then
            DirectCast(obj, IInitializable).Initialize()
        End If
	End Sub

	Private Sub makeInitializeBlocks()
		initializeBlock = New List(Of IDisposable)
		For Each ctrl In RecursiveControls()
            If TypeOf ctrl Is IInitializeBlock Then
                Dim b As IDisposable = DirectCast(ctrl, IInitializeBlock).GetInitializeBlock()
                ' Nothing blocks are left out, so disposeInitializeBlocks can dispose each entry
                ' without a null check.
                If b IsNot Nothing Then
                    initializeBlock.Add(b)
                End If
            End If
		Next
	End Sub
	Private Sub disposeInitializeBlocks()
		For Each disp In initializeBlock
			disp.Dispose()
		Next
		initializeBlock = Nothing
	End Sub
#End Region

    Private _FormCloseCauseValidation As Boolean = True
    <DefaultValue(True)> _
    Public Property FormCloseCauseValidation As Boolean
        Get
            Return Me._FormCloseCauseValidation
        End Get
        Set(value As Boolean)
            Me._FormCloseCauseValidation = value
        End Set
    End Property

#Region "applyStyle"
    Private _StyleClass As String = Nothing
    Property StyleClass As String
        Get
            Return _StyleClass
        End Get
        Set(value As String)
            _StyleClass = value
            ' Before the hosting UForm is initialized, the value is only stored; the load
            ' sequence's ApplyStyle picks it up later.
            If TypeOf TopLevelControl Is UForm AndAlso CType(TopLevelControl, UForm).IsInitialized Then
                ApplyStyle()
            End If
        End Set
    End Property

	Function RecursiveControls() As List(Of Control)
		Return teltarix.common.RecursiveControls(Me.Controls)
    End Function

    Function DefaultControl() As Control
        Return defaultControl_aux(Me.Controls)
    End Function
    ''' <summary>
    ''' Picks the enabled control with the lowest TabIndex among tab stops and container types, and
    ''' keeps the first one found on ties. If the pick is a container other than IInput or UTable
    ''' with children, the search descends into it. Example: a Panel at TabIndex 0 holding a
    ''' TextBox, next to a Button at TabIndex 2, yields the TextBox. A level with no candidate
    ''' returns the form itself.
    ''' </summary>
    Private Function defaultControl_aux(controls As System.Windows.Forms.Control.ControlCollection) As Control
        Dim r As Control = Nothing
        For Each c As Control In controls
            If c.Enabled = True Then
                If c.TabStop OrElse TypeOf c Is GroupBox OrElse TypeOf c Is Panel OrElse TypeOf c Is SplitContainer OrElse TypeOf c Is SplitterPanel Then
                    If r Is Nothing OrElse c.TabIndex < r.TabIndex Then
                        r = c
                    End If
                End If
            End If
        Next
        If r Is Nothing Then
            Return Me
        Else
            If Not (TypeOf r Is IInput OrElse TypeOf r Is UTable) AndAlso r.Controls.Count > 0 Then
                r = defaultControl_aux(r.Controls)
            End If
            Return r
        End If
    End Function

    ''' <summary>
    ''' 使用Style时，自動執行
    ''' </summary>
    Sub ApplyStyle() Implements IDynamicStyle.ApplyStyle
        _applyStyle_aux(Style.MStyle.GetEntry("all", "form", Me.StyleClass))
    End Sub
    Private Sub _applyStyle_aux(entry As Hashtable)
        If Style.MStyle.HasSetting(entry, "backcolor") Then
            ' Without a backcolor setting the color reverts to SystemColors.Control, so removing
            ' the setting undoes an earlier style.
            Me.BackColor = Style.MStyle.ToColor(entry("backcolor"))
		Else
			Me.BackColor = SystemColors.Control
		End If
	End Sub
#End Region

#Region "clearMessage"
	Sub Clear()
		' Re-entry guard: a FormClear or Clearing handler that calls Clear returns at once.
		' Finally resets the flag even when a step throws.
		If IsClearing Then
			Return
		End If
		IsClearing = True
		Try
            ClearMessage()
            MMap.Apply(RecursiveControls(), MClosure.FormClear)
			RaiseEvent Clearing(Me)
		Finally
			IsClearing = False
		End Try
    End Sub
#End Region

#Region "message"
    ''' <summary>
    ''' The input that caused the error is selected before the message is shown, so the user lands
    ''' on it.
    ''' </summary>
    Overridable Sub HandleValidateException(ex As CValidateException)
        If ex.CauseInput IsNot Nothing Then
            ex.CauseInput.Select()
        End If
        ShowMessage(ex.MessageId, ex.MessageParam)
    End Sub
	''' <summary>
	''' Empty hooks; a subclass supplies the actual message display and clearing.
	''' </summary>
	Overridable Sub ShowMessage(messageId As Object, Optional messageParams As List(Of String) = Nothing)
	End Sub
	Overridable Sub ClearMessage()
    End Sub
#End Region

    ''' <summary>
    ''' Stops at the first control, in RecursiveControls order, whose check fails, selects it and
    ''' returns False. Returns True when every check passes or none apply.
    ''' </summary>
    Function RaiseEditedValidate() As Boolean
        For Each ctrl In RecursiveControls()
            If TypeOf ctrl Is IEditedValidatable Then
                If Not DirectCast(ctrl, IEditedValidatable).RaiseEditedValidate() Then
                    ctrl.Select()
                    Return False
                End If
            End If
        Next
        Return True
    End Function

	Protected Overrides Sub WndProc(ByRef m As Message)
		' IsFormClosing stays True from the arrival of message &H10 until the next message, and
		' every other message resets it.
		If m.Msg = &H10 Then
			IsFormClosing = True
		Else
			IsFormClosing = False
		End If
        MyBase.WndProc(m)
	End Sub

#Region "WaitCursor"
    Public WaitCursor As Boolean = False

    Function WaitCursorBlock() As CWaitCursorBlock
        Return New CWaitCursorBlock(Me)
    End Function
    ''' <summary>
    ''' Meant for a Using block. A nested block sees WaitCursor already True and saves that, so only
    ''' the outermost block restores the default cursor.
    ''' </summary>
    Class CWaitCursorBlock
        Implements IDisposable
        Private disposedValue As Boolean = False

        Private waitCursorBackup As Boolean
        Private form As UForm
        Sub New(form As UForm)
            Me.form = form
            waitCursorBackup = Me.form.WaitCursor
            Me.form.WaitCursor = True
            Me.form.Cursor = Cursors.WaitCursor
        End Sub

        Protected Overridable Sub Dispose(disposing As Boolean)
            If Not Me.disposedValue Then
                If Not Me.waitCursorBackup Then
                    form.Cursor = Cursors.Default
                    form.WaitCursor = False
                End If
            End If
            ' Marked disposed unconditionally, so a second Dispose does nothing.
            Me.disposedValue = True
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            Dispose(True)
            GC.SuppressFinalize(Me)
        End Sub
    End Class
#End Region

#Region "exterior clicked"
    Private Sub UForm_Click(sender As Object, e As EventArgs) Handles Me.Click
        InvokeExteriorClicked()
    End Sub
    ''' <summary>
    ''' A click on the form's own surface is passed to the active control when it is an input, so
    ''' the input can react to a click outside it.
    ''' </summary>
    Sub InvokeExteriorClicked()
        If TypeOf ActiveControl Is UInputBase Then
            DirectCast(ActiveControl(), UInputBase).ExteriorClicked()
        ElseIf TypeOf ActiveControl Is IInputEditor Then
            DirectCast(ActiveControl(), IInnerControl).ExteriorClicked()
        End If
    End Sub
#End Region
End Class
