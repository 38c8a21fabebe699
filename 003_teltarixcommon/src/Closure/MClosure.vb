' Hands out procedures as ready instances: argument-free ones are single shared module fields,
' while SetValue, SetEnabled and ApplyStyle build a new procedure around their argument on each
' call.
Namespace Closure

Public Module MClosure
	Public RaiseValidate As IProcedure = New CRaiseValidate
	Public Initialize As IProcedure = New CInitialize
	Public Load As IProcedure = New CLoad
	Public UnLoad As IProcedure = New CUnLoad
	Public Clear As IProcedure = New CClear
	Public FormClear As IProcedure = New CFormClear

	Public UpdateSchema As IProcedure = New CUpdateSchema

	Public Function SetValue(ByVal value As Object) As IProcedure
		Return New CSetValue(value)
	End Function
	Public Function SetEnabled(ByVal enabled As Boolean) As IProcedure
		Return New CSetEnabled(enabled)
	End Function
	Public Function ApplyStyle(ByVal style As Hashtable) As IProcedure
		Return New CApplyStyle(style)
	End Function

End Module

End Namespace
