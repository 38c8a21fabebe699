''' <summary>
''' Groups IModify entries, read by index up to Size, with a description and message.
''' </summary>
Public Interface IModifyTransaction

	Function Size() As Integer

	Function GetModify(ByVal i As Integer) As rapidreport.designer.IModify

	Function ToDesc() As Hashtable

	Property Message() As String

End Interface
