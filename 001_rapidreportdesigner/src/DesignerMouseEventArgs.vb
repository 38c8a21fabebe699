''' <summary>
''' A mouse event on the designer canvas: the control position, the same point on the page in the
''' report's scale unit, the modifier keys held, and a Handled flag a MouseDownPre hook sets to stop
''' the designer's own selection.
''' </summary>
Public Class DesignerMouseEventArgs
  Public Button As MouseButtons
  Public Clicks As Integer
  Public Location As Point
  Public Pos As PointF
  Public Modifiers As Keys
  Public Handled As Boolean = False

  Public Sub New(e As MouseEventArgs, pos As PointF, modifiers As Keys)
    Me.Button = e.Button
    Me.Clicks = e.Clicks
    Me.Location = e.Location
    Me.Pos = pos
    Me.Modifiers = modifiers
  End Sub

  Public ReadOnly Property X As Single
    Get
      Return Pos.X
    End Get
  End Property

  Public ReadOnly Property Y As Single
    Get
      Return Pos.Y
    End Get
  End Property

  Public ReadOnly Property Control As Boolean
    Get
      Return (Modifiers And Keys.Control) = Keys.Control
    End Get
  End Property

  Public ReadOnly Property Shift As Boolean
    Get
      Return (Modifiers And Keys.Shift) = Keys.Shift
    End Get
  End Property
End Class
