' Wraps an active cell editor and links its events to the owning table. Construction takes the
' editor's control and builds a modify-field object for the table's current focus field, so
' FocusField must already be set. Leaving hands the direction to Table.LeaveEdit. Validating
' raises the table's field-validating event. Validated raises field-validated and then finishes
' the edit. Each of these fires only while this editor is still the table's current editor.
#Region "Imports"
Imports System.Windows.Forms
Imports System.ComponentModel
#End Region
Partial Public Class UTable
    Public Class CEditorContainer
        Public Table As UTable

        Public WithEvents Editor As IEditor
        Public WithEvents Control As Control

        Public FieldModify As CFieldModify


        Public Sub New(ByVal table As UTable, ByVal editor As IEditor)
            Me.Table = table
            Me.Editor = editor

            Me.Control = editor.Control()
            ' The provider of the focused field's descriptor creates the modify object, which is
            ' then initialised from that same field.
            Me.FieldModify = table.FocusField.Desc.Provider.CreateModifyField(Me.Table.FocusField)

            FieldModify.SetUp(Me.Table.FocusField)
        End Sub

        Private Sub Editor_Leave(ByVal sender As Object, ByVal direction As String) Handles Editor.Leave
            Me.Table.LeaveEdit(direction)
        End Sub

#Region "value"

        Private Sub _Editor_ValueChanged(ByVal sender As Object) Handles Editor.ValueChanged
            Me.Table.raiseEditorValueChanged(Me.Table.FocusField)
        End Sub
#End Region

#Region "Validating"
        ''' <summary>
        ''' Re-entry guards: FinishEdit or the event handlers can trigger validation again while one
        ''' is still running. The Finally blocks reset the guards even when an exception is thrown.
        ''' </summary>
        Dim editor_validating_flg As Boolean = False
        Dim editor_validated_flg As Boolean = False

        Private Sub Editor_Validating(ByVal sender As Object, ByVal e As CancelEventArgs) Handles Control.Validating
            ' Validation is skipped entirely while the table is already finishing the edit.
            If Not Me.Table.finishEdit_flg Then
                Try
                    If Me.editor_validating_flg Then
                        Return
                    Else
                        Me.editor_validating_flg = True
                        If Me.Table.Editor Is Me.Editor Then
                            Me.Table.raiseFieldValidating(Me.Table.FocusField, e)
                        End If

                    End If
                Finally
                    Me.editor_validating_flg = False
                End Try
            End If
        End Sub

        Private Sub Editor_Validated(ByVal sender As Object, ByVal e As EventArgs) Handles Control.Validated
            Try
                If Me.editor_validated_flg Then
                    Return
                Else
                    Me.editor_validated_flg = True
                    If Me.Table.Editor Is Me.Editor Then
                        Me.Table.raiseFieldValidated(Me.Table.FocusField)

                        ' After a successful validation the edit is committed through
                        ' FinishEdit(True).
                        Me.Table.FinishEdit(True)

                    End If
                End If

            Finally
                Me.editor_validated_flg = False
            End Try
        End Sub
#End Region

    End Class


End Class
