' Draws extra graphics onto a field's rectangle, behind and in front.
Imports UTable

Public Interface IFieldDecorator
    Sub RenderBackground(ByVal g As Graphics, ByVal field As CField, ByVal rect As Rectangle)
    Sub RenderForeground(ByVal g As Graphics, ByVal field As CField, ByVal rect As Rectangle)
End Interface
