' Connected stones of one colour; QiCount starts at -1 until ReCountQi counts distinct empty
' crossings beside any member.
Imports cyrevan.script.go.utils

Namespace model
Public Class QiGroup

  Public BoardPoints As List(Of GoPoint) = New List(Of GoPoint)
  Public State As BoardPointStateShapes = BoardPointStateShapes.Unknown
  Public QiCount As Integer = -1
  Public Sub ReCountQi()
    Dim liberties As List(Of GoPoint) = New List(Of GoPoint)
    For Each point As GoPoint In BoardPoints
      For Each liberty As GoPoint In point.AdjacentCrossings
        ' Shared liberties count once, so two adjacent interior stones have 3 each and 6 together.
        If Not liberties.Contains(liberty) Then
          liberties.Add(liberty)
        End If
      Next
    Next
    QiCount = liberties.Count
  End Sub
End Class
End Namespace
