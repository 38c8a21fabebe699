' A Windows Forms masked text box for entering dates and times field by field, with an optional
' drop-down month calendar. A CFormatter splits a format string such as "yyyy/MM/dd" into CToken
' objects. updateMask joins each token's mask piece into the control's Mask and records every
' token's start offset in TokenPositions, which every caret-position lookup depends on. Reading
' Value parses the input tokens' texts with DateTime.TryParseExact; writing it formats the date
' back into the editable fields inside an ignoreChangeBlock, so the box's own TextChanged handler
' stays out. Keys, the mouse wheel, focus and validation act through the token at the caret, and
' changes are announced through UserValueChanged; the shared CEraData table gives era letters, and
' UCalendarForm writes a picked day back into Value.
Option Explicit On

Public Class UDateBox
    Inherits MaskedTextBox

    ''' <summary>
    ''' The MonthCalendar passed here has not yet been added to its popup form, so handlers can
    ''' adjust it before it is shown.
    ''' </summary>
    Public Delegate Sub CalendarCreatingEventHandler(ByVal cal As MonthCalendar)
    Public Event CalendarCreating As CalendarCreatingEventHandler

    Public Sub New()
        MyBase.New()
        ' These settings are copied once at construction, so later changes to FrameworkSettings do
        ' not reach boxes that already exist.
        Me.MouseWheelEnabled = FrameworkSettings.MFrameworkSettings.MouseWheelEnabled
        Me.DefaultEra = FrameworkSettings.MFrameworkSettings.DefaultEra

        ' TokenPositions stays Nothing until a Formatter is assigned and updateMask runs, and
        ' CToken.GetPosition cannot work before then.
        Me.TokenPositions = Nothing
        Me.MaxDate = Nothing
        Me.MinDate = Nothing
        ' With both flags on, leaving the box completes partly typed fields and fills blank fields
        ' from the tokens' default texts (see Complete).
        Me.AutoComplete = True
        Me.CompleteLenient = True
        Me.CommandSelectionEnd = False

        ' CalendarForm holds the open popup, or Nothing when none is open;
        ' CalendarForm_CalendarClose resets it when the popup closes.
        Me.CalendarForm = Nothing
        Me.lastText = Nothing
        ' Nothing here means no ignore block is active, so TextChanged is handled normally.
        Me._ignoreChangeBlock = Nothing

        ' The button is created once and reused; showDropDownButton only removes it from or adds
        ' it to Controls.
        Me.button = New UDropDownButton(Me)
    End Sub

    Public MouseWheelEnabled As Boolean
    Public DefaultEra As Integer

    ''' <summary>
    ''' Shared by every box; it is built on first use by GetEraData and kept for the life of the
    ''' process.
    ''' </summary>
    Private Shared _EraData As CEraData = Nothing
    Public Shared Function GetEraData() As CEraData
        If _EraData Is Nothing Then
            _EraData = New CEraData()
        End If
        Return _EraData
    End Function

    <System.ComponentModel.DesignerSerializationVisibility(System.ComponentModel.DesignerSerializationVisibility.Hidden)>
    <System.ComponentModel.Browsable(False)>
    Public Property Formatter As CFormatter
        Get
            Return Me._Formatter
        End Get
        Set(value As CFormatter)
            ' Value is cleared while the old formatter still describes the text, because the Value
            ' setter reads tokens through Me.Formatter; the new formatter then gets the default
            ' era, a mask built with no date, and a button when it has date fields.
            Me.Value = Nothing
            Me._Formatter = value
            Me._Era = Me.DefaultEra
            Me.updateMask(Nothing)
            Me.showDropDownButton()
        End Set
    End Property
    Private _Formatter As CFormatter

    <System.ComponentModel.DesignerSerializationVisibility(System.ComponentModel.DesignerSerializationVisibility.Hidden)>
    <System.ComponentModel.Browsable(False)>
    Public Property Era As Object
        Get
            Return Me._Era
        End Get
        Set(value As Object)
            ' Only eras from 0 up to the count of the culture calendar's eras are taken; anything
            ' else, or any value while no Formatter is set, is silently ignored and leaves the era
            ' as it was.
            If Me.Formatter IsNot Nothing AndAlso
               value >= 0 AndAlso
               value <= Formatter.Culture.DateTimeFormat.Calendar.Eras.Length Then

                ' Era 0 is stored as the calendar's era count, the highest value this setter
                ' accepts. With a one-era calendar, both 0 and 1 store 1.
                If value = 0 Then
                    Me._Era = Formatter.Culture.DateTimeFormat.Calendar.Eras.Length
                Else
                    Me._Era = CInt(value)
                End If

                ' When an ignore block is already active, ignoreChangeBlock returns Nothing and
                ' Using then disposes nothing, so only the outermost block ends the suppression
                ' and restores the caret.
                Using Me.ignoreChangeBlock()
                    ' The mask is rebuilt because the era token's mask piece is the era name,
                    ' which changes with the era.
                    Me.updateMask(Me.Value)
                End Using
            End If
        End Set
    End Property
    Private _Era As Integer

    ''' <summary>
    ''' Like the Value getter, but it parses only date tokens (era, year, month, day), so it yields
    ''' a date even while the time fields are blank or incomplete.
    ''' </summary>
    Public Function GetDateValue() As Object
        If Me.Formatter IsNot Nothing Then
            Dim formatString As String = ""
            Dim s As String = ""
            Dim flag As Boolean = False
            For Each item In Me.Formatter.TokenList
                If item.IsInput AndAlso item.IsDateToken Then
                    ' Each token's format and text are joined with a trailing space, so fields
                    ' parse independently of the literals between them in the mask.
                    formatString = formatString & item.ParsingFormatString & " "
                    s = s & item.GetParsingText(Me) & " "
                    flag = True
                End If
            Next

            Dim d As DateTime
            ' The flag stops a format without any date token from parsing an empty format string.
            If flag AndAlso DateTime.TryParseExact(s, formatString, Me.Formatter.Culture, Globalization.DateTimeStyles.None, d) Then
                Return d
            End If
        End If

        Return Nothing
    End Function

    ''' <summary>
    ''' Builds a date from partly typed fields: a full field is used as typed, a partly typed
    ''' numeric one is padded by GetGreedyCompleteText, and a blank one takes GetDefaultText only
    ''' when defaultValue is True.
    ''' </summary>
    Public Function GetLenientValue(ByVal defaultValue As Boolean) As Object
        If Me.Formatter IsNot Nothing Then
            Dim formatString As String = ""
            Dim s As String = ""
            For Each item In Me.Formatter.TokenList
                If item.IsInput Then
                    formatString = formatString & item.ParsingFormatString & " "
                    Dim t As String = Nothing
                    ' Year tokens have no default text, so a blank year always makes this return
                    ' Nothing.
                    If item.IsEmpty(Me) Then
                        If defaultValue Then
                            t = item.GetDefaultText()
                        End If
                    Else
                        t = item.GetLenientText(Me)
                    End If
                    ' One field that cannot be completed fails the whole value at once rather than
                    ' parsing a shorter format.
                    If t Is Nothing Then
                        Return Nothing
                    End If
                    s = s & t & " "
                End If
            Next

            Dim d As DateTime
            ' For "yyyy/MM/dd" with the year typed and the month showing a lone 1 and a space, the
            ' month becomes "01"; if the day is blank and defaultValue is True it becomes "01",
            ' and the text then parses with format "yyyy MM dd ".
            If DateTime.TryParseExact(s, formatString, Me.Formatter.Culture, Globalization.DateTimeStyles.None, d) Then
                Return d
            End If
        End If

        Return Nothing
    End Function

    ''' <summary>
    ''' Returns a DateTime boxed as Object, or Nothing when there is no formatter or when any input
    ''' field, time fields included, fails to parse.
    ''' </summary>
    Public Property Value As Object
        Get
            If Me.Formatter IsNot Nothing Then
                Dim formatString As String = ""
                Dim s As String = ""
                For Each item In Me.Formatter.TokenList
                    If item.IsInput Then
                        ' For "yyyy/MM/dd HH:mm" the format becomes "yyyy MM dd HH mm " and the
                        ' text is each field's characters followed by a space, in the same order.
                        formatString = formatString & item.ParsingFormatString & " "
                        s = s & item.GetParsingText(Me) & " "
                    End If
                Next

                Dim d As DateTime
                If DateTime.TryParseExact(s, formatString, Me.Formatter.Culture, Globalization.DateTimeStyles.None, d) Then
                    Return d
                End If
            End If

            Return Nothing
        End Get
        Set(value As Object)
            ' Any exception raised while assigning is caught and dropped, so the caller sees no
            ' error and the box keeps whatever state it had reached.
            Try
                ' The old value is read before anything changes, so the later comparison sees the
                ' value the user last had.
                Dim preValue As Object = Me.Value
                If TypeOf value Is DateTime Then
                    If Me.Formatter IsNot Nothing Then
                        Dim formatString As String = ""
                        ' Only editable fields are joined, with no separators, because assigning
                        ' Text lets the mask place characters into its editable positions and step
                        ' over its literals.
                        For Each item In Me.Formatter.TokenList
                            If item.IsEditable Then
                                formatString = formatString & item.ParsingFormatString
                            End If
                        Next

                        Dim s As String = (CDate(value)).ToString(formatString, Me.Formatter.Culture)
                        ' The text is applied only when it has exactly one character per editable
                        ' mask position; otherwise the box is left unchanged.
                        If s.Length = formatString.Length Then
                            ' The era follows the new date, so the era token and any era-dependent
                            ' year display match it.
                            Me._Era = Me.Formatter.Culture.DateTimeFormat.Calendar.GetEra(CDate(value))
                            Using Me.ignoreChangeBlock()
                                ' updateMask receives the new date so that a day-of-week token
                                ' shows that date's weekday name.
                                Me.updateMask(value)
                                Me.Text = s
                            End Using
                        End If
                    End If

                    ' Raised only when the value really differs; with no earlier value, Equals
                    ' returns False and the event fires.
                    If Not value.Equals(preValue) Then
                        Me.RaiseUserValueChanged()
                    End If
                Else
                    ' Any non-DateTime value, Nothing included, clears the fields and resets the
                    ' era to DefaultEra.
                    Using Me.ignoreChangeBlock()
                        Me.Era = Me.DefaultEra
                        Me.Text = ""
                    End Using

                    ' The mask is rebuilt with Nothing and the event raised only when a value was
                    ' present before, so clearing an already empty box stays quiet.
                    If preValue IsNot Nothing Then
                        Me.updateMask(value)
                        Me.RaiseUserValueChanged()
                    End If
                End If

            Catch ex As Exception

            End Try
        End Set
    End Property

    ''' <summary>
    ''' Up and Down are reported as non-input keys so they reach ProcessDialogKey below, where they
    ''' step the field under the caret.
    ''' </summary>
    Protected Overrides Function IsInputKey(ByVal keyData As Keys) As Boolean
        Select Case keyData
            Case Keys.Up, Keys.Down
                Return False
            Case Else
                Return MyBase.IsInputKey(keyData)
        End Select
    End Function

    ''' <summary>
    ''' Handles the control's editing keys before the mask sees them; returning True consumes a key,
    ''' and only the last branch can pass one on to the base class.
    ''' </summary>
    Protected Overrides Function ProcessDialogKey(ByVal keyData As Keys) As Boolean
        Select Case keyData
            ' Alt+Down opens the calendar even when the formatter has no drop-down button.
            Case (Keys.Alt Or Keys.Down)
                Me.DropDown()
                Return True

            Case Keys.Up
                Dim index As Integer = Me.SelectionStart
                ' With CommandSelectionEnd set, the field is found at the end of the selection
                ' instead of its start.
                If Me.CommandSelectionEnd Then
                    index = index + Me.SelectionLength
                End If
                Dim cmdToken As CToken = Me.getCommandToken(index)
                If cmdToken IsNot Nothing Then
                    Dim handled As Boolean = False
                    ' Handlers of Increasing can set handled to take over the step, and the
                    ' token's own Increase is then skipped.
                    RaiseEvent Increasing(Me, cmdToken, handled)
                    If Not handled Then
                        handled = cmdToken.Increase(Me)
                    End If
                    ' Stepping rewrites Text, so the caret is put back at the position it had
                    ' before.
                    If handled Then
                        Me.SelectionStart = index
                    End If
                    ' Up is consumed even when no field is found or the step fails, so it never
                    ' moves the caret as a plain key would.
                    Return True
                Else
                    Return True
                End If

            Case Keys.Down
                Dim index As Integer = Me.SelectionStart
                If Me.CommandSelectionEnd Then
                    index = index + Me.SelectionLength
                End If
                Dim cmdToken As CToken = Me.getCommandToken(index)
                If cmdToken IsNot Nothing Then
                    Dim handled As Boolean = False
                    ' Mirrors the Up branch, using Decreasing and the token's Decrease.
                    RaiseEvent Decreasing(Me, cmdToken, handled)
                    If Not handled Then
                        handled = cmdToken.Decrease(Me)
                    End If
                    If handled Then
                        Me.SelectionStart = index
                    End If
                    Return True
                Else
                    Return True
                End If

            ' Separator keys (space, semicolon, period, slash, divide) finish the current field: a
            ' partly typed number is padded, for example a month of "1 " becomes "01", and the
            ' caret jumps to the next input field.
            Case Keys.Space,
                 Keys.OemSemicolon,
                 Keys.OemPeriod,
                 Keys.Oem2, Keys.OemQuestion, Keys.Divide
                Dim cmdToken As CToken = Me.getCommandToken(Me.SelectionStart)
                If cmdToken IsNot Nothing Then
                    cmdToken.GreedyComplete(Me)
                    ' The mask is rebuilt after the pad so a day-of-week token can pick up the
                    ' completed date.
                    Me.updateMask()
                    cmdToken.SelectNext(Me)
                    Return True
                Else
                    Return True
                End If

            Case Else
                Dim cmdToken = getCommandToken(Me.SelectionStart)
                ' A token's Command comes first, so the era token can take letter keys that name
                ' an era before the digit handling below.
                If cmdToken IsNot Nothing AndAlso cmdToken.Command(Me, keyData) Then
                    Return True
                End If

                Dim keyDataStr As String = KeyToStr(keyData)

                ' KeyToStr turns both top-row and keypad digits into "0" to "9", so either kind
                ' reaches Edit.
                If IsNumeric(keyDataStr) Then
                    Dim editToken As CToken = getEditToken()
                    ' Edit only acts on a blank field and only for digits that cannot begin a
                    ' two-digit value; in every other case the key goes on to the base class and
                    ' the mask takes it normally.
                    If editToken IsNot Nothing AndAlso
                       editToken.Edit(Me, CInt(keyDataStr)) Then
                        Return True
                    End If
                End If

                Return MyBase.ProcessDialogKey(keyData)
        End Select
    End Function

    ''' <summary>
    ''' Digit keys map to their digit characters; every other key yields its Keys enumeration name,
    ''' for example Keys.A gives "A", which the era token matches against its letters.
    ''' </summary>
    Public Shared Function KeyToStr(ByVal keyData As Keys) As String
        Select Case keyData
            Case Keys.D0, Keys.NumPad0 : Return "0"
            Case Keys.D1, Keys.NumPad1 : Return "1"
            Case Keys.D2, Keys.NumPad2 : Return "2"
            Case Keys.D3, Keys.NumPad3 : Return "3"
            Case Keys.D4, Keys.NumPad4 : Return "4"
            Case Keys.D5, Keys.NumPad5 : Return "5"
            Case Keys.D6, Keys.NumPad6 : Return "6"
            Case Keys.D7, Keys.NumPad7 : Return "7"
            Case Keys.D8, Keys.NumPad8 : Return "8"
            Case Keys.D9, Keys.NumPad9 : Return "9"
            Case Else : Return keyData.ToString()
        End Select
    End Function

    ''' <summary>
    ''' The wheel steps the field at the caret the same way Up and Down do, raising Increasing for a
    ''' positive Delta and Decreasing otherwise.
    ''' </summary>
    Private Sub UDateBox_MouseWheel(ByVal sender As Object, ByVal e As Windows.Forms.MouseEventArgs) Handles Me.MouseWheel
        If Me.MouseWheelEnabled Then
            Dim index As Integer = Me.SelectionStart
            If Me.CommandSelectionEnd Then
                index = index + Me.SelectionLength
            End If
            Dim cmdToken As CToken = Me.getCommandToken(index)
            If cmdToken IsNot Nothing Then
                Dim handled As Boolean = False
                If e.Delta > 0 Then
                    Dim eventHandled As Boolean = False
                    RaiseEvent Increasing(Me, cmdToken, eventHandled)
                    If eventHandled Then
                        handled = True
                    Else
                        handled = cmdToken.Increase(Me)
                    End If
                Else
                    Dim eventHandled As Boolean = False
                    RaiseEvent Decreasing(Me, cmdToken, eventHandled)
                    If eventHandled Then
                        handled = True
                    Else
                        handled = cmdToken.Decrease(Me)
                    End If
                End If
                ' Only a handled step restores the caret, because the step rewrote Text.
                If handled Then
                    Me.SelectionStart = index
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Falls back to the date-only value so that a day-of-week token can show a weekday while the
    ''' time fields are still incomplete.
    ''' </summary>
    Private Sub updateMask()
        If Me.Value IsNot Nothing Then
            Me.updateMask(Me.Value)
        Else
            Me.updateMask(Me.GetDateValue())
        End If
    End Sub

    ''' <summary>
    ''' Rebuilds the whole mask for the current era and value, and each token's start offset along
    ''' with it; tokens whose mask piece varies (era name, weekday) can shift the positions of the
    ''' tokens after them.
    ''' </summary>
    Private Sub updateMask(ByVal value As Object)
        If Me.Formatter IsNot Nothing Then
            Using Me.ignoreChangeBlock()
                ' The raw typed characters are saved, leaving out prompts and literals, so they
                ' can be written back into the rebuilt mask.
                Dim text As String = If(Me.MaskedTextProvider Is Nothing, "", Me.MaskedTextProvider.ToString(False, False))
                Me.Mask = Nothing
                Me.TokenPositions = New Dictionary(Of CToken, Integer)
                Dim mask As String = ""
                For Each item In Me.Formatter.TokenList
                    ' Offsets follow the lengths of the mask pieces: for "yyyy/MM/dd" the pieces
                    ' "0000", "/", "00", "/", "00" give offsets 0, 4, 5, 7 and 8.
                    Me.TokenPositions.Add(item, mask.Length)
                    mask = mask & item.GetMask(CInt(Me.Era), value)
                Next
                Me.Mask = mask
                If Me.MaskedTextProvider.ToString(False, False) <> text Then Me.Text = text ' Mono's new mask drops the text
            End Using
        End If
    End Sub

    ''' <summary>
    ''' Returns the last input token starting at or before index i. With offsets 0, 4, 5, 7, 8 for
    ''' "yyyy/MM/dd", index 6 gives the month and index 4 gives the year, because the slash at 4 is
    ''' not an input token.
    ''' </summary>
    Private Function getCommandToken(ByVal i As Integer) As CToken
        Dim result As CToken = Nothing

        If Me.Formatter IsNot Nothing Then
            For Each item In Me.Formatter.TokenList
                If item.GetPosition(Me) > i Then
                    Exit For
                End If
                If item.IsInput Then
                    result = item
                End If
            Next
        End If

        Return result
    End Function

    ''' <summary>
    ''' Walks the editable tokens from the right and keeps the leftmost one that ends after the
    ''' caret. With a caret at 4 in "yyyy/MM/dd", the day (end 10) and the month (end 7) qualify but
    ''' the year (end 4) stops the walk, so the month is returned.
    ''' </summary>
    Private Function getEditToken() As CToken
        Dim result As CToken = Nothing
        If Me.Formatter IsNot Nothing Then
            For i As Integer = Me.Formatter.TokenList.Count - 1 To 0 Step -1
                Dim itm As CToken = Me.Formatter.TokenList.Item(i)
                If itm.IsEditable Then
                    If Me.SelectionStart >= itm.GetPosition(Me) + itm.GetLength() Then
                        Exit For
                    End If
                    result = itm
                End If
            Next
        End If
        Return result
    End Function

    ''' <summary>
    ''' Like getCommandToken, but it returns any token, literals included, that starts at or before
    ''' i.
    ''' </summary>
    Private Function getTokenByPosition(ByVal i As Integer) As CToken
        Dim result As CToken = Nothing

        If Me.Formatter IsNot Nothing Then
            For Each item In Me.Formatter.TokenList
                If item.GetPosition(Me) > i Then
                    Exit For
                End If
                result = item
            Next
        End If

        Return result
    End Function

    ''' <summary>
    ''' Returns False only when typed text cannot be completed to a date; a date outside MaxDate or
    ''' MinDate is cleared, yet True is still returned.
    ''' </summary>
    Public Function Complete() As Boolean
        If Me.Value Is Nothing AndAlso
           Not Me.IsEmpty() Then
            ' CompleteLenient decides whether blank fields may take their default texts during
            ' completion.
            Dim v As Object = Me.GetLenientValue(Me.CompleteLenient)
            If v IsNot Nothing Then
                Me.Value = v
            Else
                Return False
            End If
        End If

        Dim val As Object = Me.Value
        If val IsNot Nothing Then
            ' MaxDate and MinDate are compared as Objects, so either one left as Nothing skips its
            ' bound.
            If Not Me.MaxDate Is Nothing AndAlso val > Me.MaxDate Then
                Me.Value = Nothing
            ElseIf Not Me.MinDate Is Nothing AndAlso val < Me.MinDate Then
                Me.Value = Nothing
            End If
        End If

        Return True
    End Function

    ''' <summary>
    ''' Only editable fields count, so era and day-of-week display never make the box non-empty;
    ''' with no formatter the box counts as empty.
    ''' </summary>
    Public Function IsEmpty() As Boolean
        If Me.Formatter Is Nothing Then
            Return True
        End If
        For Each item In Me.Formatter.TokenList
            If item.IsEditable AndAlso Not item.IsEmpty(Me) Then
                Return False
            End If
        Next
        Return True
    End Function

    ''' <summary>
    ''' Raised on every user-visible change: typing, stepping, era picks, calendar picks and
    ''' programmatic Value changes.
    ''' </summary>
    Public Event UserValueChanged(ByVal sender As Object)

    Public Sub RaiseUserValueChanged()
        RaiseEvent UserValueChanged(Me)
    End Sub

    ''' <summary>
    ''' The ByRef handled flag lets a handler replace the token's own step; when it is set to True,
    ''' the token's Increase or Decrease is not called.
    ''' </summary>
    Public Event Increasing(ByVal sender As UDateBox, ByVal token As CToken, ByRef handled As Boolean)
    Public Event Decreasing(ByVal sender As UDateBox, ByVal token As CToken, ByRef handled As Boolean)

    Public TokenPositions As Dictionary(Of CToken, Integer)
    Public MaxDate As Object
    Public MinDate As Object
    Public AutoComplete As Boolean
    Public CompleteLenient As Boolean
    Public CommandSelectionEnd As Boolean

    ''' <summary>
    ''' When completion fails the text is wiped, so a box that has lost focus holds either a
    ''' parseable date or nothing; a date outside the allowed range is already cleared inside
    ''' Complete.
    ''' </summary>
    Private Sub UDateBox_Validating(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles Me.Validating
        If Me.AutoComplete AndAlso Not Me.Complete() Then
            Me.Text = ""
        End If
    End Sub

    Private lastText As String
    Private Sub UDateBox_TextChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.TextChanged
        ' Changes made by the box's own code run inside an ignore block and are skipped here; only
        ' outside edits rebuild the mask and raise UserValueChanged.
        If Me._ignoreChangeBlock Is Nothing Then
            Me.updateMask()
            Me.RaiseUserValueChanged()
        End If

        ' The last text is recorded whether or not the change was ignored.
        Me.lastText = Me.Text
    End Sub

    Private Sub UDateBox_GotFocus(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.GotFocus
        If Me.Formatter IsNot Nothing Then
            Dim dToken As CToken = Me.Formatter.DefaultToken
            If dToken IsNot Nothing Then
                ' An empty box is reset to the default era, and the fields before the default
                ' token are prefilled from the current time.
                If Me.Value Is Nothing Then
                    Me._Era = Me.DefaultEra
                    Me.updateMask()
                    Me.SetDefaultText()
                End If

                ' dToken.Select puts the caret at the default token, and the loop below stretches
                ' the selection to the end of the last editable field.
                dToken.Select(Me)

                Dim hstop As Integer = Me.SelectionStart

                For Each item In Me.Formatter.TokenList
                    If item.IsEditable Then
                        hstop = Math.Max(hstop, item.GetPosition(Me) + item.GetLength())
                    End If
                Next
                ' For "yyyy/MM/dd" with the month as default token, the selection starts at 5 and
                ' runs to 10, so the month and the day are selected.
                Me.SelectionLength = hstop - Me.SelectionStart
            End If
        End If
    End Sub

    ''' <summary>
    ''' Fills only the editable fields that come before the default token, each with the current
    ''' time formatted by that field's own format; the default token and the fields after it stay as
    ''' they are.
    ''' </summary>
    Public Sub SetDefaultText()
        If Me.Formatter IsNot Nothing AndAlso
           Me.Formatter.DefaultToken IsNot Nothing Then

            Dim now As DateTime = DateTime.Now

            For Each item In Me.Formatter.TokenList
                If item Is Me.Formatter.DefaultToken Then
                    Exit For
                End If

                If item.IsEditable Then
                    ' Each SetText call rebuilds the whole Text from the current field texts, so
                    ' the fields already filled survive the next call.
                    item.SetText(Me, now.ToString(item.ParsingFormatString, Me.Formatter.Culture))
                End If
            Next
        End If
    End Sub

    ''' <summary>
    ''' Marks an active ignore block; the TextChanged handler and nested ignoreChangeBlock calls
    ''' check it.
    ''' </summary>
    Private _ignoreChangeBlock As CIgnoreChangeBlock

    ''' <summary>
    ''' Hands out a block only when none is active; nested callers get Nothing, which a Using
    ''' statement accepts and never disposes.
    ''' </summary>
    Private Function ignoreChangeBlock() As CIgnoreChangeBlock
        If Me._ignoreChangeBlock Is Nothing Then
            Me._ignoreChangeBlock = New CIgnoreChangeBlock(Me)
            Return Me._ignoreChangeBlock
        Else
            Return Nothing
        End If
    End Function

    Private Sub showDropDownButton()
        ' Clearing first removes any button added earlier, so a formatter without date fields ends
        ' with no button.
        Me.Controls.Clear()
        If Me.Formatter IsNot Nothing AndAlso Me.Formatter.HasDropDown Then

            Dim bw As Integer = 0
            ' With a three-dimensional border, the button is shrunk by this amount and moved in by
            ' it, so it stays inside the border.
            If Me.BorderStyle = Windows.Forms.BorderStyle.Fixed3D Then
                bw = 4
            End If

            With Me.button
                .Cursor = System.Windows.Forms.Cursors.Arrow
                .Anchor = System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right
                .Size = New System.Drawing.Size(FrameworkSettings.MFrameworkSettings.DropDownButtonWidth, Me.Height - bw)
                ' The button sits at the right edge, and its Anchor keeps it there when the box is
                ' resized.
                .Location = New System.Drawing.Point(Me.Width - (.Width + bw), 0)
                .BackColor = System.Drawing.SystemColors.Control
                .TabStop = False
            End With
            Me.Controls.Add(Me.button)
        End If
    End Sub

    Private WithEvents button As UDropDownButton
    Public WithEvents CalendarForm As UCalendarForm

    Public Sub CreateCalendarForm()
        ' The new form copies the current Value into its calendar and raises CalendarCreating
        ' while it is constructed, so handlers see the calendar before it is shown.
        Me.CalendarForm = New UCalendarForm(Me)
    End Sub

    ''' <summary>
    ''' A calendar made beforehand (CreateCalendarForm) is the one shown.
    ''' </summary>
    Public Sub DropDown()
        ' A form created earlier through CreateCalendarForm is kept and shown as it stands.
        If Me.CalendarForm Is Nothing Then Me.CreateCalendarForm()
        Me.CalendarForm.Show()
    End Sub

    Private Sub RaiseCalendarCreating(ByVal cal As MonthCalendar)
        RaiseEvent CalendarCreating(cal)
    End Sub

    ''' <summary>
    ''' The button toggles the popup: it opens one when none is open and closes the open one
    ''' otherwise. Focus comes first so that the popup's Leave handler on the box is not set off by
    ''' the click.
    ''' </summary>
    Private Sub Button_Click(ByVal sender As Object) Handles button.DropDownClick
        Me.Focus()
        If Me.CalendarForm Is Nothing Then
            Me.DropDown()
        Else
            Me.CalendarForm.SafeClose()
        End If
    End Sub

    ''' <summary>
    ''' A click in the text closes an open popup.
    ''' </summary>
    Private Sub UDateBox_Click(ByVal sender As Object, ByVal e As EventArgs) Handles MyBase.Click
        If Me.CalendarForm IsNot Nothing Then
            Me.CalendarForm.SafeClose()
        End If
    End Sub

    Private Sub UDateBox_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles MyBase.KeyDown
        If e.KeyCode = Keys.Escape Then
            If Me.CalendarForm IsNot Nothing Then
                Me.CalendarForm.SafeClose()
            End If
        End If
    End Sub

    ''' <summary>
    ''' Shadows the base property so a border change also lays the button out again for the new
    ''' border width.
    ''' </summary>
    Public Shadows Property BorderStyle As BorderStyle
        Get
            Return MyBase.BorderStyle
        End Get
        Set(value As BorderStyle)
            MyBase.BorderStyle = value
            Me.showDropDownButton()
        End Set
    End Property

    ''' <summary>
    ''' The button's size and place depend on the box size, so they are recomputed on every resize.
    ''' </summary>
    Private Sub UDateBox_Resize(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Resize
        Me.showDropDownButton()
    End Sub

    Private Sub UDateBox_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles Me.MouseDown
        Me.button.Refresh()
    End Sub

    ''' <summary>
    ''' SafeClose raises this before disposing the form, so the next DropDown builds a fresh popup.
    ''' </summary>
    Private Sub CalendarForm_CalendarClose() Handles CalendarForm.CalendarClose
        Me.CalendarForm = Nothing
    End Sub

#Region "Class:UDateBox.CFormatter"
    ''' <summary>
    ''' Turns a format string into an ordered list of tokens, picks the field that gets focus first,
    ''' and notes whether any date field exists to justify a drop-down button.
    ''' </summary>
    Public Class CFormatter
        Public Sub New(ByVal formatString As String, ByVal culture As Globalization.CultureInfo, ByVal defaultTokenFormat As String)
            Me.FormatString = formatString
            Me.Culture = culture
            Me.createTokenList(defaultTokenFormat)
        End Sub

        Public FormatString As String
        Public Culture As Globalization.CultureInfo
        Public TokenList As Generic.List(Of CToken)
        Public DefaultToken As CToken = Nothing
        Public HasDropDown As Boolean = False

        ''' <summary>
        ''' Scans the format from left to right, taking the longest known pattern at each position;
        ''' any run of unmatched characters becomes one CConstToken placed before the next field.
        ''' </summary>
        Private Sub createTokenList(ByVal defaultTokenFormat As String)
            Me.TokenList = New Generic.List(Of CToken)
            Dim txt As Integer = 0
            Dim frm As Integer = 0
            While frm < Me.FormatString.Length
                Dim str As String = Me.FormatString.Substring(frm)
                Dim itm As CToken = Nothing
                Dim itmLength As Integer = 0
                ' Order matters: "gg" is tested before "g", "ddd" before "dd" and "yyyy" before
                ' "yy"; a lone "M", "d", "y", "H", "m" or "s" matches nothing and stays literal
                ' text.
                If str.StartsWith("gg") Then
                    itm = New CEraToken(Me)
                    itmLength = 2
                ElseIf str.StartsWith("g") Then
                    itm = New CShortEraToken(Me)
                    itmLength = 1
                ElseIf str.StartsWith("ddd") Then
                    itm = New CDayOfWeekToken(Me)
                    itmLength = 3
                ElseIf str.StartsWith("yyyy") Then
                    itm = New CYear4Token(Me)
                    itmLength = 4
                ElseIf str.StartsWith("yy") Then
                    itm = New CYear2Token(Me)
                    itmLength = 2
                ElseIf str.StartsWith("MM") Then
                    itm = New CMonthToken(Me)
                    itmLength = 2
                ElseIf str.StartsWith("dd") Then
                    itm = New CDateToken(Me)
                    itmLength = 2
                ElseIf str.StartsWith("HH") Then
                    itm = New CHourToken(Me)
                    itmLength = 2
                ElseIf str.StartsWith("mm") Then
                    itm = New CMinuteToken(Me)
                    itmLength = 2
                ElseIf str.StartsWith("ss") Then
                    itm = New CSecondToken(Me)
                    itmLength = 2
                End If

                If itm IsNot Nothing Then
                    ' Literal text is flushed only when a field follows it, so "yyyy/MM/dd" yields
                    ' year, "/", month, "/", day.
                    If txt < frm Then
                        Me.TokenList.Add(New CConstToken(Me, Me.FormatString.Substring(txt, frm - txt)))
                    End If
                    Me.TokenList.Add(itm)
                    frm = frm + itmLength
                    txt = frm
                Else
                    frm = frm + 1
                End If
            End While
            ' Text after the last field becomes a final literal token.
            If txt < Me.FormatString.Length Then
                Me.TokenList.Add(New CConstToken(Me, Me.FormatString.Substring(txt)))
            End If

            ' The default token is the first editable field unless defaultTokenFormat names
            ' another one.
            For Each item In Me.TokenList
                If item.IsEditable Then
                    Me.DefaultToken = item
                    Exit For
                End If
            Next

            If defaultTokenFormat IsNot Nothing Then
                ' FindToken compares ParsingFormatString, so "MM" selects the month field; a name
                ' that matches no field keeps the first editable field. A short era token also
                ' carries "gg", since its constructor goes through CEraToken's.
                Dim itm As CToken = Me.FindToken(defaultTokenFormat)
                If itm IsNot Nothing Then
                    Me.DefaultToken = itm
                End If
            End If

            ' Any era, year, month or day token turns the button on; a time-only format gets none.
            For Each itm In Me.TokenList
                If itm.IsDateToken Then
                    Me.HasDropDown = True
                End If
            Next
        End Sub

        ''' <summary>
        ''' Sums each token's display width; the base token uses LenW of its format text, and
        ''' several token types return fixed widths instead.
        ''' </summary>
        Public Function GetDisplayWidth() As Integer
            Dim result As Integer = 0

            For Each item In Me.TokenList
                result = result + item.GetDisplayWidth()
            Next

            Return result
        End Function

        ''' <summary>
        ''' Concatenates each token's formatted piece, literals included; a non-date input gives an
        ''' empty string, and an empty token list gives Nothing.
        ''' </summary>
        Public Function FormatValue(ByVal v As Object) As String
            If TypeOf v Is DateTime Then
                Dim buffer As String = Nothing
                For Each item In Me.TokenList
                    buffer = buffer & item.GetFormattedString(CDate(v))
                Next
                Return buffer
            Else
                Return ""
            End If
        End Function

        ''' <summary>
        ''' Returns the first token whose ParsingFormatString equals formatString, or Nothing when
        ''' none does.
        ''' </summary>
        Public Function FindToken(ByVal formatString As String) As CToken
            For Each itm In Me.TokenList
                If itm.ParsingFormatString.Equals(formatString) Then
                    Return itm
                End If
            Next
            Return Nothing
        End Function
    End Class
#End Region

#Region "Class:UDateBox.CToken"
    ''' <summary>
    ''' The base token is a literal: not input, not editable, its mask piece is its own text, and
    ''' stepping, commands and completion all decline by returning False or Nothing.
    ''' </summary>
    Public Class CToken
        Public Sub New(ByVal formatter As CFormatter, ByVal parsingFormatString As String)
            Me.Formatter = formatter
            Me.ParsingFormatString = parsingFormatString
        End Sub

        Public Formatter As CFormatter
        Public ParsingFormatString As String

        Public Overridable Function IsInput() As Boolean
            Return False
        End Function

        Public Overridable Function IsDateToken() As Boolean
            Return False
        End Function

        Public Overridable Function IsEditable() As Boolean
            Return False
        End Function

        ''' <summary>
        ''' Field tokens override this with mask characters; "0" in a MaskedTextBox mask is a
        ''' required digit.
        ''' </summary>
        Public Overridable Function GetMask(ByVal era As Integer, ByVal value As Object) As String
            Return Me.ParsingFormatString
        End Function

        Public Overridable Function GetFormattedString(ByVal value As DateTime) As String
            Return value.ToString(Me.ParsingFormatString, Me.Formatter.Culture)
        End Function

        ''' <summary>
        ''' Offsets come from TokenPositions, which updateMask fills for the current formatter; a
        ''' token from another formatter, or a box whose mask was never built, has no entry here.
        ''' </summary>
        Public Function GetPosition(ByVal dateBox As UDateBox) As Integer
            Return dateBox.TokenPositions(Me)
        End Function

        Public Overridable Function GetLength() As Integer
            Return Me.ParsingFormatString.Length
        End Function

        Public Overridable Function GetDisplayWidth() As Integer
            Return LenW(Me.ParsingFormatString)
        End Function

        Public Function GetNextToken() As CToken
            ' Returns the token after this one, whatever its kind, or Nothing at the end of the
            ' list.
            Dim i As Integer = Me.Formatter.TokenList.IndexOf(Me) + 1
            If i < Me.Formatter.TokenList.Count Then
                Return Me.Formatter.TokenList.Item(i)
            Else
                Return Nothing
            End If
        End Function

        Public Function GetNextInputToken() As CToken
            ' Skips literal and day-of-week tokens and returns the next token that takes input, or
            ' Nothing after the last one.
            Dim s As Integer = Me.Formatter.TokenList.IndexOf(Me) + 1
            For i As Integer = s To Me.Formatter.TokenList.Count - 1
                If Me.Formatter.TokenList(i).IsInput Then
                    Return Me.Formatter.TokenList(i)
                End If
            Next
            Return Nothing
        End Function

        Public Sub [Select](ByVal dateBox As UDateBox)
            Me.Select(dateBox, True)
        End Sub

        ''' <summary>
        ''' Places the caret at the token's start and, when highlight is True, selects its full
        ''' length; otherwise the existing selection length is left as it is.
        ''' </summary>
        Public Sub [Select](ByVal dateBox As UDateBox, ByVal highlight As Boolean)
            dateBox.SelectionStart = Me.GetPosition(dateBox)
            If highlight Then
                dateBox.SelectionLength = Me.GetLength()
            End If
        End Sub

        Public Sub SelectNext(ByVal dateBox As UDateBox)
            Me.SelectNext(dateBox, True)
        End Sub

        ''' <summary>
        ''' After the last input field, the caret goes to the end of this token with nothing
        ''' selected.
        ''' </summary>
        Public Sub SelectNext(ByVal dateBox As UDateBox, ByVal highlight As Boolean)
            Dim nextToken As CToken = Me.GetNextInputToken()
            If nextToken IsNot Nothing Then
                nextToken.Select(dateBox, highlight)
            Else
                Me.SelectEnd(dateBox)
            End If
        End Sub

        ''' <summary>
        ''' Puts the caret just after this token with an empty selection.
        ''' </summary>
        Public Sub SelectEnd(ByVal dateBox As UDateBox)
            dateBox.SelectionStart = Me.GetPosition(dateBox) + Me.GetLength()
            dateBox.SelectionLength = 0
        End Sub

        Public Function GetText(ByVal dateBox As UDateBox) As String
            ' Text is padded with spaces so that Substring stays in range when Text is shorter
            ' than this token's end; a blank field reads as spaces.
            Return (dateBox.Text & "          ").Substring(Me.GetPosition(dateBox), Me.GetLength())
        End Function

        Public Overridable Function GetParsingText(ByVal dateBox As UDateBox) As String
            Return Me.GetText(dateBox)
        End Function

        Public Sub SetText(ByVal dateBox As UDateBox, ByVal v As String)
            ' Only editable tokens can be set, and their texts are joined without literals, since
            ' the mask puts characters into its editable positions when Text is assigned.
            If Me.Formatter.TokenList IsNot Nothing AndAlso Me.IsEditable Then
                Dim buffer As String = ""
                For Each item In Me.Formatter.TokenList
                    If item.IsEditable Then
                        If item Is Me Then
                            ' The new text is cut or padded with spaces to this token's length, so
                            ' the fields after it keep their places; "7" for a two-character field
                            ' becomes "7 ".
                            buffer = buffer & (v & "          ").Substring(0, Me.GetLength())
                        Else
                            buffer = buffer & item.GetText(dateBox)
                        End If
                    End If
                Next
                ' The write runs inside an ignore block, so TextChanged neither rebuilds the mask
                ' nor raises UserValueChanged; callers do that themselves when they need it.
                Using dateBox.ignoreChangeBlock()
                    dateBox.Text = buffer
                End Using
            End If
        End Sub

        Public Overridable Function Increase(ByVal dateBox As UDateBox) As Boolean
            Return False
        End Function

        Public Overridable Function Decrease(ByVal dateBox As UDateBox) As Boolean
            Return False
        End Function

        Public Overridable Function Command(ByVal dateBox As UDateBox, ByVal keyData As Keys) As Boolean
            Return False
        End Function

        ''' <summary>
        ''' The base only accepts numeric keys and passes their value on to Edit.
        ''' </summary>
        Public Overridable Function PreEdit(ByVal dateBox As UDateBox, ByVal key As String) As Boolean
            If Not IsNumeric(key) Then
                Return False
            Else
                Return Me.Edit(dateBox, CInt(Val(key)))
            End If
        End Function

        ''' <summary>
        ''' Acts only on a blank field: a digit that GetCompleteText can pad fills the field at
        ''' once, the mask is rebuilt, the caret moves past the field, and the change is announced
        ''' because SetText suppressed TextChanged.
        ''' </summary>
        Public Overridable Function Edit(ByVal dateBox As UDateBox, ByVal i As Integer) As Boolean
            If String.IsNullOrEmpty(Me.GetText(dateBox).Trim()) Then
                Dim v As String = Me.GetCompleteText(i)
                If v IsNot Nothing Then
                    Me.SetText(dateBox, v)
                    dateBox.updateMask()
                    Me.SelectEnd(dateBox)
                    dateBox.RaiseUserValueChanged()
                    Return True
                End If
            End If
            Return False
        End Function

        ''' <summary>
        ''' Pads a partly typed numeric field, such as a month showing "1 " which becomes "01"; a
        ''' full field, an empty one or a non-numeric one is left alone.
        ''' </summary>
        Public Function GreedyComplete(ByVal dateBox As UDateBox) As Boolean
            Dim t As String = Me.GetText(dateBox)
            ' A field containing a space is partly typed; IsNumeric accepts the digits with the
            ' space beside them, and CInt reads them as a number.
            If t.Contains(" ") AndAlso IsNumeric(t) Then
                Dim v As String = Me.GetGreedyCompleteText(CInt(t))
                If v IsNot Nothing Then
                    Me.SetText(dateBox, v)
                    Return True
                End If
            End If
            Return False
        End Function

        ''' <summary>
        ''' A full field is returned unchanged, a partly typed number is padded, and anything else
        ''' yields Nothing, which fails GetLenientValue.
        ''' </summary>
        Public Function GetLenientText(ByVal dateBox As UDateBox) As String
            Dim t = Me.GetParsingText(dateBox)
            If Not t.Contains(" ") Then
                Return t
            End If

            If IsNumeric(t) Then
                Return Me.GetGreedyCompleteText(CInt(t))
            End If

            Return Nothing
        End Function

        ''' <summary>
        ''' Called by Edit with the first digit typed into a blank field; field types return a
        ''' padded text only for digits that cannot start a two-digit value.
        ''' </summary>
        Public Overridable Function GetCompleteText(ByVal c As Integer) As String
            Return Nothing
        End Function

        ''' <summary>
        ''' Called with the number already typed into a partly filled field; Nothing means the field
        ''' cannot be completed.
        ''' </summary>
        Public Overridable Function GetGreedyCompleteText(ByVal c As Integer) As String
            Return Nothing
        End Function

        ''' <summary>
        ''' Nothing means the field has no default, so a blank one blocks lenient completion.
        ''' </summary>
        Public Overridable Function GetDefaultText() As String
            Return Nothing
        End Function

        ''' <summary>
        ''' A field holding only spaces or nothing counts as empty.
        ''' </summary>
        Public Function IsEmpty(ByVal dateBox As UDateBox) As Boolean
            Dim t As String = Me.GetText(dateBox).Trim()
            Return String.IsNullOrEmpty(t)
        End Function
    End Class

    ''' <summary>
    ''' Literal text between fields; it formats as itself rather than through DateTime.ToString.
    ''' </summary>
    Public Class CConstToken
        Inherits CToken
        Public Sub New(ByVal formatter As CFormatter, ByVal parsingFormatString As String)
            MyBase.New(formatter, parsingFormatString)
        End Sub

        Public Overrides Function GetFormattedString(ByVal value As Date) As String
            Return Me.ParsingFormatString
        End Function
    End Class

    ''' <summary>
    ''' The era field shows the full era name in the mask and is changed by stepping or by keys,
    ''' never by typing into the mask.
    ''' </summary>
    Public Class CEraToken
        Inherits CToken
        Public Sub New(ByVal formatter As CFormatter)
            MyBase.New(formatter, "gg")
        End Sub

        Public Overrides Function IsInput() As Boolean
            Return True
        End Function

        Public Overrides Function IsDateToken() As Boolean
            Return True
        End Function

        Public Overrides Function GetLength() As Integer
            Return 2
        End Function

        Public Overrides Function GetDisplayWidth() As Integer
            Return 4
        End Function

        ''' <summary>
        ''' GetEraName with the box's era; with era 0 the culture's DateTimeFormat gives the current
        ''' era's name.
        ''' </summary>
        Public Overrides Function GetMask(ByVal era As Integer, ByVal value As Object) As String
            Return Me.Formatter.Culture.DateTimeFormat.GetEraName(era)
        End Function

        ''' <summary>
        ''' Era 0 is read as the highest era, and stepping stops at the era count, so Increase and
        ''' Decrease never leave the range that the Era setter accepts.
        ''' </summary>
        Public Overrides Function Increase(ByVal dateBox As UDateBox) As Boolean
            Dim era As Integer = CInt(dateBox.Era)
            If era = 0 Then
                era = dateBox.Formatter.Culture.DateTimeFormat.Calendar.Eras.Length
            End If

            If era < dateBox.Formatter.Culture.DateTimeFormat.Calendar.Eras.Length Then
                dateBox.Era = era + 1
                dateBox.RaiseUserValueChanged()
            End If

            ' True is returned even at the upper bound, so the key is treated as handled and the
            ' caret is restored.
            Return True
        End Function

        Public Overrides Function Decrease(ByVal dateBox As UDateBox) As Boolean
            Dim era As Integer = CInt(dateBox.Era)
            If era = 0 Then
                era = dateBox.Formatter.Culture.DateTimeFormat.Calendar.Eras.Length
            End If

            ' Era 1 is the lowest step; Decrease still returns True there.
            If era > 1 Then
                dateBox.Era = era - 1
                dateBox.RaiseUserValueChanged()
            End If

            Return True
        End Function

        Public Overrides Function Command(ByVal dateBox As UDateBox, ByVal keyData As Keys) As Boolean
            Return Me._SelectEra(dateBox, UDateBox.KeyToStr(keyData))
        End Function

        Public Overrides Function PreEdit(ByVal dateBox As UDateBox, ByVal key As String) As Boolean
            Return Me._SelectEra(dateBox, key)
        End Function

        ''' <summary>
        ''' Picks an era from a typed key: a digit names the era number directly, and a letter is
        ''' looked up among the shared era letters.
        ''' </summary>
        Private Function _SelectEra(ByVal dateBox As UDateBox, ByVal key As String) As Boolean
            Dim corres As Integer = -1
            ' A digit such as "3" selects era 3; the Era setter silently ignores numbers outside
            ' the calendar's range, yet the key still counts as used.
            If IsNumeric(key) Then
                corres = CInt(Val(key))
            End If
            If corres = -1 AndAlso Not String.IsNullOrEmpty(key) Then
                Dim t As String = key
                ' Letters are compared in upper case, so a key name such as "A" matches whichever
                ' era has that letter in CEraData.ShortNames.
                For Each era As Integer In GetEraData.ShortNames.Keys
                    If GetEraData.ShortNames(era).Equals(t.ToUpper()) Then
                        corres = era
                        Exit For
                    End If
                Next
            End If

            ' After a pick, the caret moves to the next input field without selecting it.
            If corres >= 0 Then
                dateBox.Era = corres
                dateBox.RaiseUserValueChanged()
                Me.SelectNext(dateBox, False)
                Return True
            End If

            Return False
        End Function
    End Class

    ''' <summary>
    ''' A one-character era field that shows the era's letter from CEraData but parses with the full
    ''' era name.
    ''' </summary>
    Public Class CShortEraToken
        Inherits CEraToken
        Public Sub New(ByVal formatter As CFormatter)
            MyBase.New(formatter)
        End Sub

        Public Overrides Function IsDateToken() As Boolean
            Return True
        End Function

        Public Overrides Function GetLength() As Integer
            Return 1
        End Function

        Public Overrides Function GetDisplayWidth() As Integer
            Return 1
        End Function

        Public Overrides Function GetFormattedString(ByVal value As Date) As String
            Dim era As Integer = Me.Formatter.Culture.DateTimeFormat.Calendar.GetEra(value)
            Return Me.GetMask(era, value)
        End Function

        ''' <summary>
        ''' An era with no letter in the shared table shows "?".
        ''' </summary>
        Public Overrides Function GetMask(ByVal era As Integer, ByVal value As Object) As String
            If GetEraData.ShortNames.ContainsKey(era) Then
                Return GetEraData.ShortNames(era)
            Else
                Return "?"
            End If
        End Function

        ''' <summary>
        ''' The parsing text comes from the box's era, not from the typed characters, so the
        ''' inherited "gg" format always parses it.
        ''' </summary>
        Public Overrides Function GetParsingText(ByVal dateBox As UDateBox) As String
            Return Me.Formatter.Culture.DateTimeFormat.GetEraName(CInt(dateBox.Era))
        End Function
    End Class

    ''' <summary>
    ''' A four-digit year field that is stepped through the lenient value, so blank month or day
    ''' fields take their defaults while stepping.
    ''' </summary>
    Public Class CYear4Token
        Inherits CToken
        Public Sub New(ByVal formatter As CFormatter)
            MyBase.New(formatter, "yyyy")
        End Sub

        Public Overrides Function IsInput() As Boolean
            Return True
        End Function

        Public Overrides Function IsDateToken() As Boolean
            Return True
        End Function

        Public Overrides Function IsEditable() As Boolean
            Return True
        End Function

        Public Overrides Function GetMask(ByVal era As Integer, ByVal value As Object) As String
            ' The mask requires four digits, so a partly typed year needs greedy completion before
            ' it parses.
            Return "0000"
        End Function

        Public Overrides Function Increase(ByVal dateBox As UDateBox) As Boolean
            ' Stepping starts from the lenient value, so a box with blank month and day fields
            ' steps from the first day of the first month of the typed year.
            Dim v As Object = dateBox.GetLenientValue(True)
            If v IsNot Nothing Then
                dateBox.Value = CDate(v).AddYears(1)
                dateBox.RaiseUserValueChanged()
                Return True
            Else
                Return False
            End If
        End Function

        Public Overrides Function Decrease(ByVal dateBox As UDateBox) As Boolean
            Dim v As Object = dateBox.GetLenientValue(True)
            If v IsNot Nothing Then
                dateBox.Value = CDate(v).AddYears(-1)
                dateBox.RaiseUserValueChanged()
                Return True
            Else
                Return False
            End If
        End Function

        ''' <summary>
        ''' Numbers 0 to 99 are widened through a two-digit year parse, and numbers 100 to 999 get a
        ''' leading "2", so 123 becomes "2123"; anything larger yields Nothing.
        ''' </summary>
        Public Overrides Function GetGreedyCompleteText(ByVal c As Integer) As String
            If c >= 0 And c <= 99 Then
                Dim cc As String
                If c <= 9 Then
                    ' A single digit gets a leading zero so that the "yy" parse sees two digits: 7
                    ' becomes "07".
                    cc = "0" & c.ToString()
                Else
                    cc = c.ToString()
                End If
                ' ParseExact is given no provider, so the current culture's calendar decides the
                ' century of the two-digit year.
                Dim dc As DateTime = DateTime.ParseExact(cc, "yy", Nothing)
                Return dc.ToString("yyyy")
            ElseIf c <= 999 Then
                Return "2" & c.ToString()
            Else
                Return Nothing
            End If
        End Function
    End Class

    ''' <summary>
    ''' A two-digit year field; it steps whole years through the lenient value, and a partly typed
    ''' single digit is padded with a zero.
    ''' </summary>
    Public Class CYear2Token
        Inherits CToken
        Public Sub New(ByVal formatter As CFormatter)
            MyBase.New(formatter, "yy")
        End Sub

        Public Overrides Function IsInput() As Boolean
            Return True
        End Function

        Public Overrides Function IsDateToken() As Boolean
            Return True
        End Function

        Public Overrides Function IsEditable() As Boolean
            Return True
        End Function

        Public Overrides Function GetMask(ByVal era As Integer, ByVal value As Object) As String
            Return "00"
        End Function

        Public Overrides Function Increase(ByVal dateBox As UDateBox) As Boolean
            Dim v As Object = dateBox.GetLenientValue(True)
            If v IsNot Nothing Then
                dateBox.Value = CDate(v).AddYears(1)
                dateBox.RaiseUserValueChanged()
                Return True
            Else
                Return False
            End If
        End Function

        Public Overrides Function Decrease(ByVal dateBox As UDateBox) As Boolean
            Dim v As Object = dateBox.GetLenientValue(True)
            If v IsNot Nothing Then
                dateBox.Value = CDate(v).AddYears(-1)
                dateBox.RaiseUserValueChanged()
                Return True
            Else
                Return False
            End If
        End Function

        ''' <summary>
        ''' Only 1 to 9 are padded; a lone 0 yields Nothing and blocks completion.
        ''' </summary>
        Public Overrides Function GetGreedyCompleteText(ByVal c As Integer) As String
            If c >= 1 And c <= 9 Then
                Return "0" & c.ToString()
            Else
                Return Nothing
            End If
        End Function
    End Class

    ''' <summary>
    ''' A two-digit month field; blank months default to "01" during lenient completion.
    ''' </summary>
    Public Class CMonthToken
        Inherits CToken
        Public Sub New(ByVal formatter As CFormatter)
            MyBase.New(formatter, "MM")
        End Sub

        Public Overrides Function IsInput() As Boolean
            Return True
        End Function

        Public Overrides Function IsDateToken() As Boolean
            Return True
        End Function

        Public Overrides Function IsEditable() As Boolean
            Return True
        End Function

        Public Overrides Function GetMask(ByVal era As Integer, ByVal value As Object) As String
            Return "00"
        End Function

        Public Overrides Function Increase(ByVal dateBox As UDateBox) As Boolean
            Dim v As Object = dateBox.GetLenientValue(True)
            If v IsNot Nothing Then
                dateBox.Value = CDate(v).AddMonths(1)
                dateBox.RaiseUserValueChanged()
                Return True
            Else
                Return False
            End If
        End Function

        Public Overrides Function Decrease(ByVal dateBox As UDateBox) As Boolean
            Dim v As Object = dateBox.GetLenientValue(True)
            If v IsNot Nothing Then
                dateBox.Value = CDate(v).AddMonths(-1)
                dateBox.RaiseUserValueChanged()
                Return True
            Else
                Return False
            End If
        End Function

        ''' <summary>
        ''' Months 2 to 9 cannot begin a two-digit month, so a first digit in that range fills the
        ''' field at once: 2 becomes "02". A first 1 or 0 waits for a second digit.
        ''' </summary>
        Public Overrides Function GetCompleteText(ByVal c As Integer) As String
            If c >= 2 And c <= 9 Then
                Return "0" & c.ToString()
            Else
                Return Nothing
            End If
        End Function

        ''' <summary>
        ''' On a separator key a lone 1 to 9 becomes a padded month; a lone 0 stays incomplete.
        ''' </summary>
        Public Overrides Function GetGreedyCompleteText(ByVal c As Integer) As String
            If c >= 1 And c <= 9 Then
                Return "0" & c.ToString()
            Else
                Return Nothing
            End If
        End Function

        Public Overrides Function GetDefaultText() As String
            Return "01"
        End Function
    End Class

    ''' <summary>
    ''' A two-digit day-of-month field; stepping uses AddDays, so it rolls across month and year
    ''' ends.
    ''' </summary>
    Public Class CDateToken
        Inherits CToken
        Public Sub New(ByVal formatter As CFormatter)
            MyBase.New(formatter, "dd")
        End Sub

        Public Overrides Function IsInput() As Boolean
            Return True
        End Function

        Public Overrides Function IsDateToken() As Boolean
            Return True
        End Function

        Public Overrides Function IsEditable() As Boolean
            Return True
        End Function

        Public Overrides Function GetMask(ByVal era As Integer, ByVal value As Object) As String
            Return "00"
        End Function

        Public Overrides Function Increase(ByVal dateBox As UDateBox) As Boolean
            Dim v As Object = dateBox.GetLenientValue(True)
            If v IsNot Nothing Then
                dateBox.Value = CDate(v).AddDays(1)
                dateBox.RaiseUserValueChanged()
                Return True
            Else
                Return False
            End If
        End Function

        Public Overrides Function Decrease(ByVal dateBox As UDateBox) As Boolean
            Dim v As Object = dateBox.GetLenientValue(True)
            If v IsNot Nothing Then
                dateBox.Value = CDate(v).AddDays(-1)
                dateBox.RaiseUserValueChanged()
                Return True
            Else
                Return False
            End If
        End Function

        ''' <summary>
        ''' Days 4 to 9 cannot begin a two-digit day, so a first digit of 5 becomes "05" straight
        ''' away, while 1, 2 and 3 wait for a second digit.
        ''' </summary>
        Public Overrides Function GetCompleteText(ByVal c As Integer) As String
            If c >= 4 And c <= 9 Then
                Return "0" & c.ToString()
            Else
                Return Nothing
            End If
        End Function

        Public Overrides Function GetGreedyCompleteText(ByVal c As Integer) As String
            If c >= 1 And c <= 9 Then
                Return "0" & c.ToString()
            Else
                Return Nothing
            End If
        End Function

        Public Overrides Function GetDefaultText() As String
            Return "01"
        End Function
    End Class

    ''' <summary>
    ''' A 24-hour hour field; it takes part in Value and lenient parsing but not in the date-only
    ''' GetDateValue.
    ''' </summary>
    Public Class CHourToken
        Inherits CToken
        Public Sub New(ByVal formatter As CFormatter)
            MyBase.New(formatter, "HH")
        End Sub

        Public Overrides Function IsInput() As Boolean
            Return True
        End Function

        Public Overrides Function IsEditable() As Boolean
            Return True
        End Function

        Public Overrides Function GetMask(ByVal era As Integer, ByVal value As Object) As String
            Return "00"
        End Function

        Public Overrides Function Increase(ByVal dateBox As UDateBox) As Boolean
            Dim v As Object = dateBox.GetLenientValue(True)
            If v IsNot Nothing Then
                dateBox.Value = CDate(v).AddHours(1)
                dateBox.RaiseUserValueChanged()
                Return True
            Else
                Return False
            End If
        End Function

        Public Overrides Function Decrease(ByVal dateBox As UDateBox) As Boolean
            Dim v As Object = dateBox.GetLenientValue(True)
            If v IsNot Nothing Then
                dateBox.Value = CDate(v).AddHours(-1)
                dateBox.RaiseUserValueChanged()
                Return True
            Else
                Return False
            End If
        End Function

        ''' <summary>
        ''' Hours 3 to 9 cannot begin a two-digit hour, so a first 3 becomes "03"; 0, 1 and 2 wait
        ''' for a second digit.
        ''' </summary>
        Public Overrides Function GetCompleteText(ByVal c As Integer) As String
            If c >= 3 And c <= 9 Then
                Return "0" & c.ToString()
            Else
                Return Nothing
            End If
        End Function

        ''' <summary>
        ''' A lone 0 is accepted here, unlike the month and day fields, since hour 00 exists.
        ''' </summary>
        Public Overrides Function GetGreedyCompleteText(ByVal c As Integer) As String
            If c >= 0 And c <= 9 Then
                Return "0" & c.ToString()
            Else
                Return Nothing
            End If
        End Function

        Public Overrides Function GetDefaultText() As String
            Return "00"
        End Function
    End Class

    ''' <summary>
    ''' A two-digit minute field, stepped one minute at a time through the lenient value.
    ''' </summary>
    Public Class CMinuteToken
        Inherits CToken
        Public Sub New(ByVal formatter As CFormatter)
            MyBase.New(formatter, "mm")
        End Sub

        Public Overrides Function IsInput() As Boolean
            Return True
        End Function

        Public Overrides Function IsEditable() As Boolean
            Return True
        End Function

        Public Overrides Function GetMask(ByVal era As Integer, ByVal value As Object) As String
            Return "00"
        End Function

        Public Overrides Function Increase(ByVal dateBox As UDateBox) As Boolean
            Dim v As Object = dateBox.GetLenientValue(True)
            If v IsNot Nothing Then
                dateBox.Value = CDate(v).AddMinutes(1)
                dateBox.RaiseUserValueChanged()
                Return True
            Else
                Return False
            End If
        End Function

        Public Overrides Function Decrease(ByVal dateBox As UDateBox) As Boolean
            Dim v As Object = dateBox.GetLenientValue(True)
            If v IsNot Nothing Then
                dateBox.Value = CDate(v).AddMinutes(-1)
                dateBox.RaiseUserValueChanged()
                Return True
            Else
                Return False
            End If
        End Function

        ''' <summary>
        ''' Minutes 6 to 9 cannot begin a two-digit minute, so a first 6 becomes "06".
        ''' </summary>
        Public Overrides Function GetCompleteText(ByVal c As Integer) As String
            If c >= 6 And c <= 9 Then
                Return "0" & c.ToString()
            Else
                Return Nothing
            End If
        End Function

        Public Overrides Function GetGreedyCompleteText(ByVal c As Integer) As String
            If c >= 0 And c <= 9 Then
                Return "0" & c.ToString()
            Else
                Return Nothing
            End If
        End Function

        Public Overrides Function GetDefaultText() As String
            Return "00"
        End Function
    End Class

    ''' <summary>
    ''' A two-digit seconds field, stepped one second at a time through the lenient value.
    ''' </summary>
    Public Class CSecondToken
        Inherits CToken
        Public Sub New(ByVal formatter As CFormatter)
            MyBase.New(formatter, "ss")
        End Sub

        Public Overrides Function IsInput() As Boolean
            Return True
        End Function

        Public Overrides Function IsEditable() As Boolean
            Return True
        End Function

        Public Overrides Function GetMask(ByVal era As Integer, ByVal value As Object) As String
            Return "00"
        End Function

        Public Overrides Function Increase(ByVal dateBox As UDateBox) As Boolean
            Dim v As Object = dateBox.GetLenientValue(True)
            If v IsNot Nothing Then
                dateBox.Value = CDate(v).AddSeconds(1)
                dateBox.RaiseUserValueChanged()
                Return True
            Else
                Return False
            End If
        End Function

        Public Overrides Function Decrease(ByVal dateBox As UDateBox) As Boolean
            Dim v As Object = dateBox.GetLenientValue(True)
            If v IsNot Nothing Then
                dateBox.Value = CDate(v).AddSeconds(-1)
                dateBox.RaiseUserValueChanged()
                Return True
            Else
                Return False
            End If
        End Function

        ''' <summary>
        ''' As for minutes, a first digit from 6 to 9 fills the field at once.
        ''' </summary>
        Public Overrides Function GetCompleteText(ByVal c As Integer) As String
            If c >= 6 And c <= 9 Then
                Return "0" & c.ToString()
            Else
                Return Nothing
            End If
        End Function

        Public Overrides Function GetGreedyCompleteText(ByVal c As Integer) As String
            If c >= 0 And c <= 9 Then
                Return "0" & c.ToString()
            Else
                Return Nothing
            End If
        End Function

        Public Overrides Function GetDefaultText() As String
            Return "00"
        End Function
    End Class

    ''' <summary>
    ''' A display-only weekday: it takes no input and is not editable, so it stays out of parsing,
    ''' editing and emptiness checks, and it only changes when updateMask is given a date.
    ''' </summary>
    Public Class CDayOfWeekToken
        Inherits CToken

        Public Sub New(ByVal formatter As CFormatter)
            MyBase.New(formatter, "ddd")
        End Sub

        ''' <summary>
        ''' It occupies one mask position, whatever the length of its format text.
        ''' </summary>
        Public Overrides Function GetLength() As Integer
            Return 1
        End Function

        Public Overrides Function GetDisplayWidth() As Integer
            Return 2
        End Function

        ''' <summary>
        ''' With a date, the culture's abbreviated weekday name becomes literal text in the mask;
        ''' without one, a fixed placeholder character is shown.
        ''' </summary>
        Public Overrides Function GetMask(ByVal era As Integer, ByVal value As Object) As String
            If value IsNot Nothing Then
                Return CDate(value).ToString("ddd", Me.Formatter.Culture)
            Else
                Return "＿"
            End If
        End Function
    End Class
#End Region

    ''' <summary>
    ''' Marks a stretch of the box's own text changes that TextChanged must not treat as user edits,
    ''' and puts the caret back when the stretch ends.
    ''' </summary>
    Private Class CIgnoreChangeBlock
        Implements IDisposable

        Public Sub New(ByVal dateBox As UDateBox)
            Me.dateBox = dateBox
            ' The caret is captured when the block starts, before the text is rewritten.
            Me.selectionStart = Me.dateBox.SelectionStart
        End Sub

        Private dateBox As UDateBox
        Private selectionStart As Integer

#Region "IDisposable Support"
        Private disposedValue As Boolean = False        ' 重複する呼び出しを検出するには

        ' IDisposable
        Protected Overridable Sub Dispose(disposing As Boolean)
            ' Disposing more than once has no further effect; the first disposal clears the box's
            ' flag so TextChanged works normally again.
            If Not Me.disposedValue Then
                Me.dateBox._ignoreChangeBlock = Nothing
                ' The caret is restored only when it still fits in the new text.
                If Me.selectionStart <= Me.dateBox.Text.Length Then
                    Me.dateBox.SelectionStart = Me.selectionStart
                End If
            End If
            Me.disposedValue = True
        End Sub

#Region " IDisposable Support "
        ' このコードは、破棄可能なパターンを正しく実装できるように Visual Basic によって追加されました。
        Public Sub Dispose() Implements IDisposable.Dispose
            ' このコードを変更しないでください。クリーンアップ コードを上の Dispose(ByVal disposing As Boolean) に記述します。
            Dispose(True)
            GC.SuppressFinalize(Me)
        End Sub
#End Region
#End Region
    End Class

    ''' <summary>
    ''' A borderless tool form holding one MonthCalendar, owned by the box's top-level form and
    ''' placed just below or above the box.
    ''' </summary>
    Public Class UCalendarForm
        Inherits System.Windows.Forms.Form

        Public Sub New(ByVal target As UDateBox)
            Me.cal = New MonthCalendar()
            Me.target = target
            ' The box's top-level control must be a Form, since the popup is added to it as an
            ' owned form.
            Me.form = DirectCast(target.TopLevelControl, Form)

            Me.FormBorderStyle = Windows.Forms.FormBorderStyle.FixedToolWindow
            Me.ShowInTaskbar = False

            Me.cal.Font = target.Font
            ' Mono's calendar draws no day numbers at a grid's small font; it takes the inputs' font.
            If Type.GetType("Mono.Runtime") IsNot Nothing Then Me.cal.Font = Style.MStyle.CONTROL_FONT
            Me.ControlBox = False
            Me.FormBorderStyle = Windows.Forms.FormBorderStyle.FixedSingle
            Me.StartPosition = FormStartPosition.Manual
            Me.cal.ShowToday = False
            ' One day is picked at a time, and the current value preselects it.
            Me.cal.MaxSelectionCount = 1
            ' A failure while preselecting, such as a value outside the calendar's range, is
            ' dropped and the calendar keeps its own selection.
            Try
                If target.Value IsNot Nothing Then
                    Me.cal.SelectionStart = CDate(target.Value)
                End If
            Catch ex As Exception

            End Try

            ' Raised before the calendar joins the form, so handler changes are in place before
            ' the first layout.
            target.RaiseCalendarCreating(Me.cal)

            Me.Controls.Add(Me.cal)
            ' As an owned form, the popup stays above its owner.
            Me.form.AddOwnedForm(Me)
        End Sub

        Public Event CalendarClose()

        Private WithEvents cal As MonthCalendar
        Private WithEvents form As Form
        Private WithEvents target As UDateBox

        ''' <summary>
        ''' The form is sized to the calendar and its right edge is aligned with the box's right
        ''' edge, just below the box.
        ''' </summary>
        Private Sub _calendarForm_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

            Me.cal.Location = New Point(0, 0)
            Me.Size = Me.cal.Size

            Dim def As Point = Me.target.Parent.PointToScreen(New Point(Me.target.Right - Me.Width, Me.target.Bottom))
            ' When the popup would run past the bottom of the screen's working area, it is placed
            ' above the box instead.
            If def.Y + Me.Size.Height > Screen.GetWorkingArea(Me.target).Bottom Then
                Me.Location = Me.target.Parent.PointToScreen(New Point(Me.target.Right - Me.Width, Me.target.Top - Me.Size.Height))
            Else
                Me.Location = def
            End If
            ' A popup that would start left of the screen is pushed to x = 0.
            If Me.Location.X < 0 Then
                Me.Location = New Point(0, Me.Location.Y)
            End If
        End Sub

        Private Sub cal_DateSelected(ByVal sender As System.Object, ByVal e As System.Windows.Forms.DateRangeEventArgs) Handles cal.DateSelected
            Me._decide()
        End Sub

        Private Sub _KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles cal.KeyDown
            Select Case e.KeyCode
                Case Keys.Enter, Keys.Return
                    Me._decide()
                Case Keys.Escape
                    Me.SafeClose()
            End Select
        End Sub

        ''' <summary>
        ''' Combines the picked day with the current value's time of day, or with the current time
        ''' when the box is empty, so picking a day keeps the time fields.
        ''' </summary>
        Private Sub _decide()
            Dim t As DateTime = CDate(Me.target.Value)
            If Me.target.Value IsNot Nothing Then
                t = CDate(Me.target.Value)
            Else
                t = DateTime.Now
            End If
            ' The day is read before any close, because closing disposes the calendar.
            Dim day As Date = Me.cal.SelectionStart.Date
            If Me._closeBeforeCall Then Me.SafeClose()
            ' Adding the TimeOfDay span to the day's midnight gives the combined DateTime, which
            ' goes through the Value setter.
            Me.target.Value = day + t.TimeOfDay
            Me.target.RaiseUserValueChanged()
            ' By default, closing is posted for later with BeginInvoke, so the form is not
            ' disposed while its calendar's event handler is still running.
            If Not Me._closeBeforeCall Then Me.BeginInvoke(New System.Windows.Forms.MethodInvoker(AddressOf SafeClose))
        End Sub

        Private _closeBeforeCall As Boolean = False

        ''' <summary>
        ''' From now on a decided date closes the calendar first and then hands the date to the box,
        ''' so the box's handlers run with the calendar already gone.
        ''' </summary>
        Public Sub SetCloseBeforeCallProperty()
            Me._closeBeforeCall = True
        End Sub

        ''' <summary>
        ''' Listeners hear CalendarClose before disposal, so the box drops its reference before the
        ''' form is gone.
        ''' </summary>
        Public Sub SafeClose()
            RaiseEvent CalendarClose()
            Me.Dispose()
        End Sub

        ''' <summary>
        ''' Focus leaving the box closes the popup.
        ''' </summary>
        Private Sub _leave(ByVal sender As System.Windows.Forms.Control, ByVal e As System.EventArgs) Handles target.Leave
            SafeClose()
        End Sub

        ''' <summary>
        ''' The popup's place is worked out once at Load, so moving or resizing the owner form
        ''' closes it rather than leaving it out of place.
        ''' </summary>
        Private Sub form_Move(ByVal sender As Object, ByVal e As System.EventArgs) Handles form.Move, form.Resize
            SafeClose()
        End Sub
    End Class

    ''' <summary>
    ''' Builds, for the Japanese calendar, a table from era number to a single-letter short name,
    ''' and where it can be found, the first date of each era.
    ''' </summary>
    Public Class CEraData
        Public Sub New()
            Me.ShortNames = New Dictionary(Of Integer, String)
            Me.StartDates = New Dictionary(Of Integer, Date)
            ' A fresh ja-JP culture that ignores user overrides is used, so that the era letters
            ' and dates do not depend on local settings.
            Dim cultureInfo As New Globalization.CultureInfo("ja-JP", False)
            cultureInfo.DateTimeFormat.Calendar = New Globalization.JapaneseCalendar()
            ' Each upper-case Latin letter is tried; only letters that GetEraInfo resolves to an
            ' era number above zero are kept.
            For i As Integer = Asc("A") To Asc("Z")
                Dim s As String = ChrW(i)
                Dim c As Integer = cultureInfo.DateTimeFormat.GetEra(s)
                If c > 0 Then
                    Me.ShortNames.Add(c, s)
                    ' Looks for the first month of the era's year 1 whose following month still
                    ' falls in the same era; the era's start lies in that month.
                    For m As Integer = 1 To 12
                        Try
                            Dim d As Date
                            If m < 12 Then
                                ' For months 1 to 11 the probe date is the first day of the next
                                ' month of year 1; for month 12 it is the first day of year 2.
                                d = Date.Parse(s & "1." & m + 1 & ".1", cultureInfo)
                            Else
                                d = Date.Parse(s & "2.1.1", cultureInfo)
                            End If
                            ' When the day before the probe date belongs to this era, the era is
                            ' already running in month m, so its first day is searched for there.
                            If cultureInfo.DateTimeFormat.Calendar.GetEra(d.AddDays(-1)) = c Then
                                ' The first day of month m that falls in this era is recorded as
                                ' the era's start; days that fail to parse are skipped.
                                For k As Integer = 1 To 31
                                    Try
                                        Dim dd As Date = Date.Parse(s & "1." & m & "." & k, cultureInfo)
                                        If cultureInfo.DateTimeFormat.Calendar.GetEra(dd) = c Then
                                            Me.StartDates.Add(c, dd)
                                            Exit For
                                        End If
                                    Catch ex As Exception
                                    End Try
                                Next
                                Exit For
                            End If
                        Catch ex As Exception

                        End Try
                    Next
                End If
            Next
        End Sub

        ''' <summary>
        ''' Keyed by the era number the calendar uses; the era tokens and _SelectEra read it.
        ''' </summary>
        Public ShortNames As Dictionary(Of Integer, String)
        ''' <summary>
        ''' Holds an entry only for eras whose start date was found by the search above.
        ''' </summary>
        Public StartDates As Dictionary(Of Integer, Date)
    End Class
End Class
