' Handles keys for input tables. When the focused field is an input field with a search raiser,
' the raiser decides which keys are input keys and which start a search; otherwise the base
' operation decides. It also adds Delete to clear fields, Alt+Down to open a drop-down editor and
' Ctrl+X as copy-then-clear, each gated by a condition, and falls back to base processing when a
' key is not consumed.
Imports teltarix.table
Imports teltarix.table.UTable

Public Class CInputKeyboardOperation
    Inherits CKeyboardOperation

    Public Overrides Function IsInputKey(ByVal key As Keys, ByVal table As UTable, ByVal defaultValue As Boolean) As Boolean
        If table.FocusField IsNot Nothing AndAlso TypeOf table.FocusField Is CInputField Then
            With CType(table.FocusField, CInputField)
                If .InputFieldProvider.SearchRaiser IsNot Nothing Then
                    Return .InputFieldProvider.SearchRaiser.IsInputKey(key, table.FocusField, defaultValue)
                End If
            End With
        End If

        Return MyBase.IsInputKey(key, table, defaultValue)
    End Function

    Public Overrides Function ProcessDialogKey(ByVal key As Keys, ByVal table As UTable) As Boolean
        If table.FocusField IsNot Nothing AndAlso TypeOf table.FocusField Is CInputField Then
            With CType(table.FocusField, CInputField)
                ' Unlike the editor handler, this path also requires the provider to have
                ' SearchEnable.
                If .InputFieldProvider.Provider.SearchEnable AndAlso .InputFieldProvider.SearchRaiser IsNot Nothing AndAlso .InputFieldProvider.SearchRaiser.ShouldRaise(key, table.FocusField) Then
                    .RaiseSearch(Nothing)
                    Return True
                End If
            End With
        End If

        Return MyBase.ProcessDialogKey(key, table)
    End Function

    Protected Overrides Function processKey(ByVal key As Keys, ByVal table As UTable) As Boolean
        Select Case key
            Case Keys.Delete
                If Me.ClearByDelete Then
                    ' Returns True even when the table is not a UInputTableBase, so the key is
                    ' consumed without clearing anything.
                    If TypeOf table Is UInputTableBase Then CType(table, UInputTableBase).FieldsClear()
                    Return True
                End If
            ' Matches the combined key value; a non-input field or a disabled drop-down button
            ' leaves the key to the base processing.
            Case Keys.Down Or Keys.Alt
                If table.FocusField IsNot Nothing AndAlso TypeOf table.FocusField Is CInputField Then
                    With CType(table.FocusField, CInputField)
                        If .DropDownButtonEnabled Then
                            .StartEditWithDropDown()
                            Return True
                        End If
                    End With
                End If
            Case Keys.X Or Keys.Control
                If Me.ClipboardCut Then
                    ' Copying happens before clearing so the clipboard receives the values being
                    ' removed.
                    table.ClipboardCopy()
                    If TypeOf table Is UInputTableBase Then CType(table, UInputTableBase).FieldsClear()
                    Return True
                End If
        End Select

        Return MyBase.processKey(key, table)
    End Function

End Class
