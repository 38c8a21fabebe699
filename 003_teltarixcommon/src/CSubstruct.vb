' Small IProcedure implementations that each apply one action to an object passed to Proc. Each
' Proc first checks the object's interface or type and does nothing on a mismatch, so one instance
' can be applied across a mixed set of objects. MClosure creates these instances, sharing the
' argument-free ones and building a new one per call for those that hold a value.
#Region "Substruct Procedure"

Friend Class CUpdateSchema
	Implements IProcedure
	Public Sub Proc(ByVal obj As Object) Implements IProcedure.Proc
		If TypeOf obj Is UInputBase Then
			CType(obj, UInputBase).UpdateSchema()
		End If
	End Sub
End Class
	
Friend Class CInitialize
	Implements IProcedure
	Public Sub Proc(ByVal obj As Object) Implements IProcedure.Proc
		If TypeOf obj Is IInitializable Then
			CType(obj, IInitializable).Initialize()
		End If
	End Sub
End Class

Friend Class CLoad
	Implements IProcedure
	Public Sub Proc(ByVal obj As Object) Implements IProcedure.Proc
		If TypeOf obj Is ILoadable Then
			CType(obj, ILoadable).Load()
		End If
	End Sub
End Class

Friend Class CUnLoad
	Implements IProcedure
	Public Sub Proc(ByVal obj As Object) Implements IProcedure.Proc
		If TypeOf obj Is IUnLoadable Then
			CType(obj, IUnLoadable).UnLoad()
		End If
	End Sub
End Class

Friend Class CApplyStyle
	Implements IProcedure
	Private style As Hashtable
	Public Sub New(ByVal style As Hashtable)
		Me.style = style
	End Sub
	Public Sub Proc(ByVal obj As Object) Implements IProcedure.Proc
		If TypeOf obj Is IDynamicStyle Then
			CType(obj, IDynamicStyle).ApplyStyle()
		End If
	End Sub
End Class

Friend Class CRaiseValidate
	Implements IProcedure
	Public Sub Proc(ByVal obj As Object) Implements IProcedure.Proc
		If TypeOf obj Is IInput Then
			CType(obj, IInput).RaiseValidate(False, Nothing)
		End If
	End Sub
End Class

Friend Class CSetValue
	Implements IProcedure
	Private value As Object
	Public Sub New(ByVal value As Object)
		Me.value = value
	End Sub
	Public Sub Proc(ByVal obj As Object) Implements IProcedure.Proc
		If TypeOf obj Is IValue Then
			' The value is written with a Nothing index, and the same stored value goes into every
			' matching object this procedure is applied to.
			CType(obj, IValue).Value(Nothing) = Me.value
		End If
	End Sub
End Class

Friend Class CSetEnabled
	Implements IProcedure
	Private enabled As Boolean
	Public Sub New(ByVal enabled As Object)
		' CBool runs once here, so a string such as "True" or a number is accepted, and a value
		' CBool cannot convert throws at construction rather than in Proc.
		Me.enabled = CBool(enabled)
	End Sub
	Public Sub Proc(ByVal obj As Object) Implements IProcedure.Proc
		If TypeOf obj Is Control Then
			' obj is typed Object, so Enabled is resolved by late binding; the Control check keeps
			' it from being tried on other objects.
			obj.Enabled = Me.enabled
		End If
	End Sub
End Class

#End Region
