''' <summary>
''' The rest of UTabControlBase: the mark of the controls whose Enter brings their page to the
''' front (see Load).
''' </summary>
Partial Public Class UTabControlBase

    Public Interface ISelectable
    End Interface

End Class
