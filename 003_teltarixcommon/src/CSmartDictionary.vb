' Dictionary whose Let adds or overwrites a key, and whose Get returns the stored DefaultValue for
' a missing key instead of throwing.
Imports System.Collections.Generic

Public Class CSmartDictionary(Of Tkey, TVal)
	Inherits Dictionary(Of Tkey, TVal)
	
	Public DefaultValue As Object

	Public Sub New(Optional ByVal defaultValue As Object = Nothing)
		Me.DefaultValue = defaultValue
	End Sub

	Public Sub [Let](ByVal key As Tkey, ByVal val As TVal)
		If Me.ContainsKey(key) Then
			Me(key) = val
		Else
			Me.Add(key, val)
		End If
	End Sub
	
	Public Shadows Function [Get](ByVal key As Tkey) As TVal
		If Me.ContainsKey(key) Then
			Return Me(key)
		Else
			' DefaultValue is an Object, converted to TVal on return.
			Return Me.DefaultValue
		End If
	End Function
	
End Class
