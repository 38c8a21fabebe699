''' <summary>
''' Contract for objects that reapply their style on demand through ApplyStyle.
''' </summary>
Public Interface IDynamicStyle

  Sub ApplyStyle()
End Interface
