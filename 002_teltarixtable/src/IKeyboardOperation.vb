' Declares key-handling and edit-leaving operations that implementers perform on a UTable.
Imports System
Imports System.Windows.Forms
Public Interface IKeyboardOperation
    Function ProcessDialogKey(ByVal key As Keys, ByVal table As UTable) As Boolean
    Sub LeaveEdit(ByVal direction As String, ByVal table As UTable)
End Interface
