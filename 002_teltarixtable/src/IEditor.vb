' Contract for an editor bound to a CField: it is initialized from the field, entered with a key,
' exposes a Value, and raises Leave with a direction or ValueChanged.
Imports UTable

Public Interface IEditor
    Sub Initialize(ByVal field As CField)
    Sub EditEnter(ByVal key As Char)
    Sub EditLeave()
    Property Value As Object
    Function Control() As Control
    Event Leave(ByVal sender As Object, ByVal direction As String)
    Event ValueChanged(ByVal sender As Object)
    Function Focusable() As Boolean
    Sub ApplyStyle(ByVal entry As Hashtable)
    Sub DropDown()
    Sub ExteriorClicked()
End Interface
