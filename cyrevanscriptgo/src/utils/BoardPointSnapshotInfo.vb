' One point's position index and state within a BoardSnapshotInfo.
Imports cyrevan.script.go.utils

Namespace utils
Public Class BoardPointSnapshotInfo
  Public PositionIndex As Integer = -1
  Public State As BoardPointStateShapes = BoardPointStateShapes.Unknown
End Class
End Namespace
