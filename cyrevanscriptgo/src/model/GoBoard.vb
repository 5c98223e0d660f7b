' Models a Go board as a flat, row-ordered list of GoPoint objects linked to their four
' neighbours, plus the list of stone groups with their liberty counts. Moves arrive as text and
' are parsed through BoardInfo into a point index and a colour. They are then handed to
' GoPoint.PlayMove, which keeps QiGoups up to date. SynthesizeBoardSnapshot copies point states
' into a BoardSnapshotInfo, and RefreshQiGroups rebuilds group membership from the stones on the
' board.
Imports System.Collections.Generic
Imports System.Linq
Imports cyrevan.script.go.utils
Imports cyrevan.script.go.model

Namespace model
Public Class GoBoard

  Public HorizontalLinesCount As Integer = 19
  Public VerticalLinesCount As Integer = 19
  Public ReadOnly BoardPoints As IList(Of GoPoint)
  Public QiGoups As List(Of QiGroup) = New List(Of QiGroup)

  Public CurrentMoveIndex As Integer = -1
  ''' <summary>
  ''' Field initializers have already set both counts to 19 here, so the first loop creates 361
  ''' points, indexed 0 to 360, all empty crossings.
  ''' </summary>
  Public Sub New()
    BoardPoints = New List(Of GoPoint)
    Dim n As Integer = 0
    For i As Integer = 0 To VerticalLinesCount - 1
      For j As Integer = 0 To HorizontalLinesCount - 1
        Dim gp As New GoPoint(Me)
        gp.Index = n
        gp.State = BoardPointStateShapes.Cross
        BoardPoints.Add(gp)
        n += 1
      Next
    Next
    n = 0
    For vLineIndex As Integer = 0 To VerticalLinesCount - 1
      For hLineIndex As Integer = 0 To HorizontalLinesCount - 1
        Dim currPoint As GoPoint = BoardPoints(n)
        currPoint.HasLeft = hLineIndex <> 0
        currPoint.HasRight = hLineIndex <> HorizontalLinesCount - 1
        currPoint.HasTop = vLineIndex <> 0
        currPoint.HasBottom = vLineIndex <> VerticalLinesCount - 1

        If currPoint.HasLeft Then currPoint.Left = BoardPoints(n - 1)
        ' Up and down neighbours are found by stepping VerticalLinesCount through the row-ordered
        ' list, which equals the row length while both counts are equal. For index 20 this links
        ' left 19, top 1, right 21 and bottom 39.
        If currPoint.HasTop Then currPoint.Top = BoardPoints(n - VerticalLinesCount)
        If currPoint.HasRight Then currPoint.Right = BoardPoints(n + 1)
        If currPoint.HasBottom Then currPoint.Bottom = BoardPoints(n + VerticalLinesCount)
        n += 1
      Next
    Next
  End Sub
  Public Sub PlaySingleMove(ByVal sMove As String)
    Dim state As BoardPointStateShapes = BoardPointStateShapes.Unknown
    Dim adjusted As String = Trim(sMove.ToUpper.Trim)
    ' An empty or blank move string makes Substring throw; otherwise only the first character
    ' decides the colour.
    Dim marker As String = adjusted.Substring(0, 1).Trim
    If marker.Equals(CStr(BoardInfo.BlackMarker)) Then
      state = BoardPointStateShapes.Black
    ElseIf marker.Equals(CStr(BoardInfo.WhiteMarker)) Then
      state = BoardPointStateShapes.White
    End If
    Dim moveIndex As Integer = BoardInfo.Str2MoveIndex(sMove)
    ' State converts to Boolean, so Unknown (zero) is False. A move without a recognised colour
    ' marker, or with index -1, is ignored.
    If (moveIndex <> -1) AndAlso state Then
      BoardPoints(moveIndex).PlayMove(state)
      CurrentMoveIndex = moveIndex
    End If

  End Sub

  Public Function SynthesizeBoardSnapshot() As BoardSnapshotInfo
    Dim boardSnapshot As New BoardSnapshotInfo(Me.HorizontalLinesCount, Me.VerticalLinesCount)
    Dim n As Integer = 0
    For i As Integer = 0 To HorizontalLinesCount - 1
      For j As Integer = 0 To VerticalLinesCount - 1
        Dim goChainPoint As GoPoint = BoardPoints(n)

        Dim boardPointSnapshotInfo As BoardPointSnapshotInfo = boardSnapshot.BoardPointSnapshotInfos(n)
        boardPointSnapshotInfo.State = goChainPoint.State
        n += 1
      Next
    Next
    boardSnapshot.CurrentMoveIndex = Me.CurrentMoveIndex
    Return boardSnapshot
  End Function

  ''' <summary>
  ''' Every point is reset before any fill so that processed works as the visited mark; a stone
  ''' still marked from an earlier pass would otherwise be skipped.
  ''' </summary>
  Public Sub RefreshQiGroups()
    For Each point As GoPoint In Me.BoardPoints
      point.MyQiGroup = Nothing
      point.processed = False
    Next
    QiGoups.Clear()
    For Each point As GoPoint In Me.BoardPoints
      If Not point.processed Then
        If point.State = BoardPointStateShapes.Black OrElse point.State = BoardPointStateShapes.White Then
          point.RefreshQiGroup()
        End If
      End If
    Next

  End Sub


End Class
End Namespace
