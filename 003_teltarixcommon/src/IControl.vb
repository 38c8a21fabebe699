' Provides a function-key bar docked at the bottom of a form, with its procedure base class. A
' subclass's CreateButtons adds one button per key through addButton. Procedures are registered in
' DefaultProcs, or for a held modifier in the set that Shift returns. ApplyProcs copies one set
' onto the buttons and into Procs, the active table. Key down on the owning form switches to that
' key's set, and releasing it or deactivating the form restores the defaults. Key presses and
' button clicks both end in InvokeProc. Initialize hooks the form and creates the buttons, which
' Load then fills through UpdateButtons.
Imports System.Windows.Forms
Public MustInherit Class UFunctionKey
    Inherits Panel
    Implements IInitializable
    Implements ILoadable
    Implements IFunctionControl

    '実行時オブジェクト作成部
    Public Class CProcs
        Inherits Dictionary(Of Keys, IFunctionProc)

        Public Sub New()
            MyBase.New()
        End Sub

        Public Overloads Sub Assign(ByVal key As Keys, ByVal proc As IFunctionProc)
            Me.Add(key, proc)
        End Sub
    End Class

    ''' <summary>
    ''' Buttons holds one button per key from addButton, and Procs holds only the procedures
    ''' currently active on those buttons.
    ''' </summary>
    Public Buttons As New Dictionary(Of Keys, UButtonBase)
    Public Procs As New Dictionary(Of Keys, IFunctionProc)

    Public DefaultProcs As New CProcs
    ''' <summary>
    ''' Keyed by the modifier key that must be held for that set to apply.
    ''' </summary>
    Public ShiftProcs As New Dictionary(Of Keys, CProcs)

    '処理設定部
    Public MustOverride Sub CreateButtons()

    Public Delegate Sub ShiftedEventHandler(ByVal sender As UFunctionKey, ByVal shiftKeyCode As Keys)
    Public Event Shifted As ShiftedEventHandler
    ''' <summary>
    ''' Holds the shift key whose set is applied; Keys.None means DefaultProcs is active.
    ''' </summary>
    Private shiftKeyCode As Keys = Keys.None

    ''' <summary>
    ''' Declared WithEvents so the Handles Form.KeyDown, KeyUp and Deactivate handlers attach when
    ''' Initialize assigns the owning form.
    ''' </summary>
    Private WithEvents Form As UForm
    Public Sub New()
        MyBase.New()

        CausesValidation = False
        Height = 48
        BackColor = Nothing
        Dock = DockStyle.Bottom
    End Sub

    Public Overloads Sub Assign(ByVal key As Keys, ByVal proc As IFunctionProc)
        DefaultProcs.Assign(key, proc)
    End Sub

    ''' <summary>
    ''' Creates an empty set on first request, so callers can chain, e.g.
    ''' Shift(Keys.ShiftKey).Assign(Keys.F1, proc).
    ''' </summary>
    Public Function Shift(ByVal key As Keys) As CProcs
        If Not ShiftProcs.ContainsKey(key) Then
            ShiftProcs.Add(key, New CProcs())
        End If
        Return ShiftProcs(key)
    End Function

    ''' <summary>
    ''' Only keys that have a button are walked, so a procedure for a key without a button never
    ''' enters Procs and cannot be invoked from the keyboard either.
    ''' </summary>
    Public Sub ApplyProcs(ByVal targetProcs As CProcs)
        Procs.Clear()

        For Each key As Keys In Buttons.Keys
            Dim button As UButtonBase = Buttons(key)

            If targetProcs.ContainsKey(key) Then
                button.Text = targetProcs.Item(key).Caption
                button.CausesValidation = targetProcs.Item(key).CauseValidation
                button.SetSelectable(targetProcs.Item(key).Selectable)
                button.StyleClass = targetProcs.Item(key).StyleClass
                button.TabStop = targetProcs.Item(key).TabStop
                button.Enabled = targetProcs.Item(key).Enabled

                Procs.Add(key, targetProcs.Item(key))

            Else
                clearButton(button)

            End If
        Next
    End Sub

    Public Sub ClearProcs()
        Procs.Clear()

        For Each button As UButtonBase In Buttons.Values
            clearButton(button)
        Next
    End Sub

    ''' <summary>
    ''' A disabled button makes InvokeProc skip the key even if a procedure were still present.
    ''' </summary>
    Private Sub clearButton(ByVal button As UButtonBase)
        button.Enabled = False
        button.Text = Nothing
        button.CausesValidation = False
        button.StyleClass = Nothing
    End Sub

    Public Sub Initialize() Implements IInitializable.Initialize
        ' TryCast yields Nothing when the top-level control is not a UForm, so the handlers stay
        ' unhooked; only the first bar on a form claims FunctionControl.
        Form = TryCast(Me.TopLevelControl, UForm)

        If TypeOf Form Is UForm Then
            Dim ownerForm As UForm = Form
            If ownerForm.FunctionControl Is Nothing Then
                ownerForm.FunctionControl = Me
            End If
        End If
        CreateButtons()
    End Sub

    Public Sub Load() Implements ILoadable.Load
        UpdateButtons()
    End Sub

    Private _ButtonTabIndex As Integer = 0
    ''' <summary>
    ''' TabIndex grows in creation order, which Select uses to pick the first-created usable button;
    ''' Tag stores the key that _click reads back.
    ''' </summary>
    Protected Sub addButton(ByVal key As Keys, ByVal size As Size, ByVal location As Point)
        Dim button As New UButtonBase

        button.Visible = True
        button.Enabled = False
        button.Size = size
        button.Location = location
        button.Tag = key
        button.TabIndex = _ButtonTabIndex
        _ButtonTabIndex += 1
        AddHandler button.Click, AddressOf _click

        Controls.Add(button)
        Buttons.Add(key, button)
    End Sub

    Protected Sub addCaption(ByVal caption As String, ByVal size As Size, ByVal location As Point)
        Dim l As New UCaptionBase

        l.Text = caption
        l.AutoSize = False
        l.StyleClass = "_function_caption"
        l.Size = size
        l.Location = location
        Controls.Add(l)
    End Sub

    ''' <summary>
    ''' The key first tries to switch shift sets, then is looked up in the now active Procs.
    ''' e.Handled is set whenever the key is active, even if InvokeProc ends up not running it.
    ''' </summary>
    Private Sub _keyDown(ByVal sender As Object, ByVal e As KeyEventArgs) Handles Form.KeyDown
        _shift(e.KeyCode)

        If Procs.ContainsKey(e.KeyCode) Then
            InvokeProc(e.KeyCode)
            e.Handled = True
        End If
    End Sub

    Private Sub _KeyUp(ByVal sender As Object, ByVal e As KeyEventArgs) Handles Form.KeyUp
        ' Only releasing the same key that started the shift restores the defaults; other key-ups
        ' are ignored.
        If Not shiftKeyCode = Keys.None AndAlso e.KeyCode = shiftKeyCode Then
            _shift(Keys.None)
        End If
    End Sub

    Private Sub _Deactivate(ByVal sender As Object, ByVal e As EventArgs) Handles Form.Deactivate
        If Not shiftKeyCode = Keys.None Then
            _shift(Keys.None)
        End If
    End Sub

    ''' <summary>
    ''' The bar is disabled during the refresh and re-enabled in Finally even if ApplyProcs throws.
    ''' While a shift set is active, _shift ignores the same key, so only the default state is
    ''' reapplied.
    ''' </summary>
    Public Sub UpdateButtons()
        Try
            Enabled = False
            _shift(shiftKeyCode)
        Finally
            Enabled = True
        End Try
    End Sub

    ''' <summary>
    ''' Keys.None always reapplies DefaultProcs and raises Shifted. Another key takes effect only if
    ''' it has a set and differs from the current one, so auto-repeated key downs do not rebuild the
    ''' buttons.
    ''' </summary>
    Private Sub _shift(Optional ByVal key As Keys = Keys.None)
        If key.Equals(Keys.None) Then
            ApplyProcs(DefaultProcs)
            shiftKeyCode = Keys.None
            RaiseEvent Shifted(Me, Keys.None)
        Else
            If ShiftProcs.ContainsKey(key) AndAlso Not key.Equals(shiftKeyCode) Then
                ApplyProcs(ShiftProcs(key))
                shiftKeyCode = key
                RaiseEvent Shifted(Me, key)
            End If
        End If
    End Sub

    Private Sub _click(ByVal sender As Object, ByVal e As EventArgs)
        InvokeProc(CType(CType(sender, UButtonBase).Tag, Keys))
    End Sub

    ''' <summary>
    ''' A selectable procedure runs only if focus really reaches the button; focus can be refused,
    ''' e.g. when validation of the control losing it is cancelled. A non-selectable one validates
    ''' explicitly through RaiseEditedValidate when CauseValidation is set.
    ''' </summary>
    Public Sub InvokeProc(ByVal key As Keys)
        If Procs.ContainsKey(key) Then
            Dim button As UButtonBase = Buttons.Item(key)

            If button.Enabled Then
                If Procs.Item(key).Selectable Then
                    button.Focus()
                    If button.Focused Then
                        Procs(key).Proc(Form)
                        Return
                    End If
                Else
                    Dim success As Boolean = True
                    If Procs.Item(key).CauseValidation Then
                        success = Form.RaiseEditedValidate()
                    End If
                    If success Then Procs(key).Proc(Form)
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Picks the enabled tab-stop button with the lowest TabIndex, keeping the first one found on a
    ''' tie; nothing is selected when no button qualifies.
    ''' </summary>
    Public Shadows Sub [Select]() Implements IFunctionControl.Select
        Dim focused As Button = Nothing
        For Each button As Button In Buttons.Values
            If button.Enabled AndAlso button.TabStop Then
                If focused Is Nothing Then
                    focused = button
                Else
                    If focused.TabIndex > button.TabIndex Then focused = button
                End If
            End If
        Next

        If Not (focused Is Nothing) Then
            focused.Select()
        End If
    End Sub
End Class

''' <summary>
''' Base procedure defaulting to style "_function_button", tab stop, selectable and enabled;
''' subclasses supply Caption, CauseValidation and Proc.
''' </summary>
Public MustInherit Class CFunctionProc
    Implements IFunctionProc
    Public MustOverride ReadOnly Property Caption() As String Implements IFunctionProc.Caption
    Public MustOverride ReadOnly Property CauseValidation() As Boolean Implements IFunctionProc.CauseValidation

    Public MustOverride Sub Proc(ByVal form As UForm) Implements IFunctionProc.Proc

    Private _enabled As Boolean = True
    Protected Sub New()
        MyBase.New()
    End Sub

    Public Overridable ReadOnly Property StyleClass() As String Implements IFunctionProc.StyleClass
        Get
            Return "_function_button"
        End Get
    End Property

    Public Overridable ReadOnly Property TabStop() As Boolean Implements IFunctionProc.TabStop
        Get
            Return True
        End Get
    End Property

    Public Overridable ReadOnly Property Selectable() As Boolean Implements IFunctionProc.Selectable
        Get
            Return True
        End Get
    End Property

    ''' <summary>
    ''' Read by ApplyProcs, so a change reaches the button only at the next ApplyProcs, such as a
    ''' shift or UpdateButtons.
    ''' </summary>
    Public Property Enabled() As Boolean Implements IFunctionProc.Enabled
        Get
            Return _enabled
        End Get
        Set(ByVal value As Boolean)
            _enabled = value
        End Set
    End Property
End Class
