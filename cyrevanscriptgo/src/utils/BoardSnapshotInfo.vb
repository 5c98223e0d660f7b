' Captures board point states at one moment, together with timestamps, the current move index and
' an optional list of diff steps. Equality is decided by point states alone.
Namespace utils
''' <summary>
''' The board state at diff time
''' </summary>
Public Class BoardSnapshotInfo

  Public SnapshotTime As DateTime = DateTime.Now
  Public LastSnapshotTime As DateTime = DateTime.Now
  Public CurrentMoveIndex As Integer = -1

  Public BoardPointSnapshotInfos As IList(Of BoardPointSnapshotInfo) = Nothing
  Public DiffSteps As IList(Of StepInfo) = Nothing
  Public HorizontalLinesCount As Integer = 0
  Public VerticalLinesCount As Integer = 0

  Public Sub New()
    BoardPointSnapshotInfos = New List(Of BoardPointSnapshotInfo)
  End Sub
  ''' <summary>
  ''' Creates horiLinesCount times vertLinesCount Unknown entries with PositionIndex counting up
  ''' from 0, giving 361 for 19 by 19. The counts size the list only, and the HorizontalLinesCount
  ''' and VerticalLinesCount fields keep 0.
  ''' </summary>
  Public Sub New(ByVal horiLinesCount As Integer, ByVal vertLinesCount As Integer)
    BoardPointSnapshotInfos = New List(Of BoardPointSnapshotInfo)

    Dim n As Integer = 0
    For i As Integer = 0 To horiLinesCount - 1
      For j As Integer = 0 To vertLinesCount - 1
        Dim boardPointSnapshotInfo As New BoardPointSnapshotInfo
        boardPointSnapshotInfo.PositionIndex = n
        boardPointSnapshotInfo.State = BoardPointStateShapes.Unknown
        BoardPointSnapshotInfos.Add(boardPointSnapshotInfo)
        n += 1
      Next
    Next

    SnapshotTime = DateTime.Now
    LastSnapshotTime = DateTime.Now
  End Sub
  ''' <summary>
  ''' Two snapshots are equal when their lists have the same length and the same state at each
  ''' position; times, move index and diff steps are ignored. Two 19 by 19 boards with the same
  ''' stones taken at different moments are therefore equal. Any other object, including Nothing,
  ''' falls to Object.Equals.
  ''' </summary>
  Public Overrides Function Equals(ByVal obj As Object) As Boolean
    If TypeOf (obj) Is BoardSnapshotInfo Then
      Dim stateInfo As BoardSnapshotInfo = obj

      If Me.BoardPointSnapshotInfos.Count = stateInfo.BoardPointSnapshotInfos.Count Then
        For i As Integer = 0 To Me.BoardPointSnapshotInfos.Count - 1
          If Not Me.BoardPointSnapshotInfos(i).State = stateInfo.BoardPointSnapshotInfos(i).State Then
            Return False
          End If
        Next
        Return True
      Else
        Return False
      End If
    Else
      Return MyBase.Equals(obj)
    End If
  End Function
End Class
End Namespace
