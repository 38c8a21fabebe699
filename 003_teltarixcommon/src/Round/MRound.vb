' Rounds Decimal values at a chosen digit position. Each method scales the absolute value by
' 10^-digit, adds a bias, truncates with _fix, then scales back and restores the sign, so negative
' values round symmetrically to positive ones.
Namespace Round

Public Module MRound

	Public Function Down(ByVal v As Decimal, ByVal digit As Integer) As Decimal
		' digit -2 gives mag 100, keeping two decimals: Down(-1.239, -2) gives 123.9, then 123,
		' then -1.23.
		Dim mag As Decimal = CType(Math.Pow(10, -digit), Decimal)
		Dim r As Decimal = _fix(Math.Abs(v) * mag)
		Return Math.Sign(v) * r / mag
	End Function

	Public Function Up(ByVal v As Decimal, ByVal digit As Integer) As Decimal
		Dim mag As Decimal = CType(Math.Pow(10, -digit), Decimal)
		' The 0.9 bias rounds up only from a tenth of a unit: 1.2301 at -2 gives 123.91, then
		' 1.23.
		Dim r As Decimal = _fix(Math.Abs(v) * mag + 0.9D)
		Return Math.Sign(v) * r / mag
	End Function

	Public Function Up2(ByVal v As Decimal, ByVal digit As Integer) As Decimal
		Dim mag As Decimal = CType(Math.Pow(10, -digit), Decimal)
		Dim r As Decimal = _fix(Math.Abs(v) * mag + 0.9999999999D)
		Return Math.Sign(v) * r / mag
	End Function
	
	Public Function Round5(ByVal v As Decimal, ByVal digit As Integer) As Decimal
		Dim mag As Decimal = CType(Math.Pow(10, -digit), Decimal)
		Dim r As Decimal = _fix(Math.Abs(v) * mag + 0.5D)
		Return Math.Sign(v) * r / mag
	End Function

	Public Function Round6(ByVal v As Decimal, ByVal digit As Integer) As Decimal
		Dim mag As Decimal = CType(Math.Pow(10, -digit), Decimal)
		' Round6(1.25, -1) gives 12.9, then 1.2; 1.26 gives 13.0, then 1.3.
		Dim r As Decimal = _fix(Math.Abs(v) * mag + 0.4D)
		Return Math.Sign(v) * r / mag
	End Function
	
	Private Function _fix(ByVal v As Decimal) As Decimal
		' Truncates toward zero by cutting the number's text at the decimal point.
		Dim str As String = v.ToString
		Dim index As Integer = str.IndexOf(".")
		If index >= 0 Then
			Return CDec(str.Substring(0, index))
		Else
			Return v
		End If
	End Function

	
End Module

End Namespace
