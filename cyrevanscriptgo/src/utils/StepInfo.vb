' One diff step: its order number, board position index and point state.
Imports cyrevan.script.go.utils
Namespace utils
Public Class StepInfo
  Public OrderNumber As Integer = 0
  Public PositionIndex As Integer = -1
  Public State As BoardPointStateShapes = BoardPointStateShapes.Unknown

End Class
End Namespace
