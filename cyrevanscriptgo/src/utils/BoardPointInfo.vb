' Data holder for one board point: index, state, time of the last state change, coordinates, axis
' names and matching similarity and offsets.
Imports cyrevan.script.go.utils
Namespace utils
Public Class BoardPointInfo
  Public Index As Integer = -1
  Public State As BoardPointStateShapes = BoardPointStateShapes.Unknown
  Public StateUpdateTime As Date

  Public X As Integer
  Public Y As Integer
  Public cX As Integer
  Public cY As Integer
  Public XName As String
  Public YName As String

  Public MatchingSimilarity As Integer
  Public MatchingOffsetX As Integer
  Public MatchingOffsetY As Integer
End Class
End Namespace
