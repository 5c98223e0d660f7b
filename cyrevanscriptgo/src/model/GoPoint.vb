' Represents one intersection: its state, its links to up to four neighbours guarded by the Has
' flags, and the group it belongs to. PlayMove places a stone and either merges it with
' same-coloured adjacent groups or starts a new one. It then takes a liberty from each opposing
' adjacent group, clears any group left with none, and recounts liberties. AdjacentQiGroups and
' AdjacentCrossings supply the neighbouring groups and empty points, CanPlayMove tests a move
' against current liberty counts, and RefreshQiGroup is the flood fill driven by
' GoBoard.RefreshQiGroups.
Imports cyrevan.script.go.model
Imports cyrevan.script.go.utils

Namespace model
Public Class GoPoint
  Public Index As Integer = -1
  Public State As BoardPointStateShapes = BoardPointStateShapes.Unknown
  ''' <summary>
  ''' Owning board; PlayMove adds groups to and removes them from its QiGoups list.
  ''' </summary>
  Private ReadOnly _board As GoBoard
  Public MyQiGroup As QiGroup = Nothing
  Public HasLeft As Boolean = False
  Public HasTop As Boolean = False
  Public HasRight As Boolean = False
  Public HasBottom As Boolean = False
  Public Left As GoPoint = Nothing
  Public Top As GoPoint = Nothing
  Public Right As GoPoint = Nothing
  Public Bottom As GoPoint = Nothing
  ''' <summary>
  ''' Visited mark for the RefreshQiGroup flood fill, cleared on every point by
  ''' GoBoard.RefreshQiGroups before a rebuild.
  ''' </summary>
  Friend processed As Boolean = False
  Public Sub New(ByVal board As GoBoard)
    _board = board
  End Sub
  Public Sub Initialize()
    Me.State = BoardPointStateShapes.Cross
  End Sub
  ''' <summary>
  ''' Collects the distinct groups of neighbouring points in left, top, right, bottom order.
  ''' Contains compares by reference, so a group touching this point on two sides appears once, and
  ''' the list holds zero to four groups.
  ''' </summary>
  Public Function AdjacentQiGroups() As List(Of QiGroup)
    Dim returnValue As New List(Of QiGroup)
    If HasLeft Then
      If Not Left.MyQiGroup Is Nothing Then
        returnValue.Add(Left.MyQiGroup)
      End If
    End If
    If HasTop Then
      If Not Top.MyQiGroup Is Nothing Then
        If Not returnValue.Contains(Top.MyQiGroup) Then
          returnValue.Add(Top.MyQiGroup)
        End If
      End If
    End If
    If HasRight Then
      If Not Right.MyQiGroup Is Nothing Then
        If Not returnValue.Contains(Right.MyQiGroup) Then
          returnValue.Add(Right.MyQiGroup)
        End If
      End If
    End If
    If HasBottom Then
      If Not Bottom.MyQiGroup Is Nothing Then
        If Not returnValue.Contains(Bottom.MyQiGroup) Then
          returnValue.Add(Bottom.MyQiGroup)
        End If
      End If
    End If
    Return returnValue
  End Function

  ''' <summary>
  ''' Returns the neighbours whose state is exactly Cross; these are the liberties that ReCountQi
  ''' counts, and any other state, including Unknown, is not one.
  ''' </summary>
  Public Function AdjacentCrossings() As List(Of GoPoint)
    Dim returnValue As New List(Of GoPoint)
    If HasLeft Then
      If Left.State = BoardPointStateShapes.Cross Then
        returnValue.Add(Left)
      End If
    End If
    If HasTop Then
      If Top.State = BoardPointStateShapes.Cross Then
        returnValue.Add(Top)
      End If
    End If
    If HasRight Then
      If Right.State = BoardPointStateShapes.Cross Then
        returnValue.Add(Right)
      End If
    End If
    If HasBottom Then
      If Bottom.State = BoardPointStateShapes.Cross Then
        returnValue.Add(Bottom)
      End If
    End If
    Return returnValue
  End Function
  ''' <summary>
  ''' Depth-first flood fill over same-state neighbours. The call from GoBoard starts a new group,
  ''' while each recursive call arrives with MyQiGroup already set and only spreads it. Neighbours
  ''' are marked processed before the recursion, so no point is added twice; recursion depth grows
  ''' with group size.
  ''' </summary>
  Friend Sub RefreshQiGroup()
    If Me.MyQiGroup Is Nothing Then
      Me.MyQiGroup = New QiGroup
      Me.MyQiGroup.State = State
      Me.MyQiGroup.BoardPoints.Add(Me)
      Me.processed = True
    End If
    If Me.HasLeft Then
      If Me.Left.State = Me.State Then
        If Not Me.Left.processed Then
          Me.Left.MyQiGroup = Me.MyQiGroup
          Me.MyQiGroup.BoardPoints.Add(Me.Left)
          Me.Left.processed = True
          Me.Left.RefreshQiGroup()
        End If
      End If
    End If
    If Me.HasTop Then
      If Me.Top.State = Me.State Then
        If Not Me.Top.processed Then
          Me.Top.MyQiGroup = Me.MyQiGroup
          Me.MyQiGroup.BoardPoints.Add(Me.Top)
          Me.Top.processed = True
          Me.Top.RefreshQiGroup()
        End If
      End If
    End If
    If Me.HasRight Then
      If Me.Right.State = Me.State Then
        If Not Me.Right.processed Then
          Me.Right.MyQiGroup = Me.MyQiGroup
          Me.MyQiGroup.BoardPoints.Add(Me.Right)
          Me.Right.processed = True
          Me.Right.RefreshQiGroup()
        End If
      End If
    End If
    If Me.HasBottom Then
      If Me.Bottom.State = Me.State Then
        If Not Me.Bottom.processed Then
          Me.Bottom.MyQiGroup = Me.MyQiGroup
          Me.MyQiGroup.BoardPoints.Add(Me.Bottom)
          Me.Bottom.processed = True
          Me.Bottom.RefreshQiGroup()
        End If
      End If
    End If
  End Sub
  ''' <summary>
  ''' Allows a move only onto an empty crossing. It refuses the move when an adjacent group of the
  ''' mover's colour has exactly one liberty, which this stone would fill; Black next to a black
  ''' group with QiCount 1 gets False. Other move values are not checked against groups. The answer
  ''' relies on QiCount values being current.
  ''' </summary>
  Public Function CanPlayMove(ByVal move As BoardPointStateShapes) As Boolean
    If Me.State = BoardPointStateShapes.Cross Then
      If move = BoardPointStateShapes.Black Then
        For Each qiGroup As QiGroup In AdjacentQiGroups()
          If qiGroup.State = BoardPointStateShapes.Black Then
            If qiGroup.QiCount = 1 Then
              Return False
            End If
          End If
        Next
      ElseIf move = BoardPointStateShapes.White Then
        For Each qiGroup As QiGroup In AdjacentQiGroups()
          If qiGroup.State = BoardPointStateShapes.White Then
            If qiGroup.QiCount = 1 Then
              Return False
            End If
          End If
        Next
      End If
      Return True
    Else
      Return False
    End If
  End Function
  Public Sub PlayMove(ByVal move As BoardPointStateShapes)
    ' The state is set first so this point no longer counts as a liberty in AdjacentCrossings or
    ' in the recount below.
    Me.State = move
    Dim qiGroups As List(Of QiGroup) = AdjacentQiGroups()
    ' No neighbour belongs to a group, so no other group's liberty count changes. The new group's
    ' liberties are its on-board neighbours: 2 in a corner, 3 on an edge and 4 inside.
    If qiGroups.Count = 0 Then
      Me.MyQiGroup = New QiGroup
      MyQiGroup.State = move
      MyQiGroup.BoardPoints.Add(Me)
      Dim qiCount As Integer = 0
      If HasLeft Then
        qiCount += 1
      End If
      If HasTop Then
        qiCount += 1
      End If
      If HasRight Then
        qiCount += 1
      End If
      If HasBottom Then
        qiCount += 1
      End If
      MyQiGroup.QiCount = qiCount
      _board.QiGoups.Add(MyQiGroup)
    Else
      Dim sameGroups As New List(Of QiGroup)
      Dim diffGroups As New List(Of QiGroup)
      For Each qg As QiGroup In qiGroups
        If qg.State = move Then
          sameGroups.Add(qg)
        Else
          diffGroups.Add(qg)
        End If
      Next
      Dim newAdjGroups As New List(Of QiGroup)
      ' Same-coloured neighbouring groups merge into one new group that replaces them in the board
      ' list, and every member is repointed to it; groups of 3 and 2 stones give a group of 6. Its
      ' QiCount stays -1 until the final recount.
      If sameGroups.Count > 0 Then
        Dim mergedGroup As New QiGroup
        mergedGroup.State = move
        For Each sameGroup As QiGroup In sameGroups
          mergedGroup.BoardPoints.AddRange(sameGroup.BoardPoints)
          _board.QiGoups.Remove(sameGroup)
        Next
        mergedGroup.BoardPoints.Add(Me)
        For Each point As GoPoint In mergedGroup.BoardPoints
          point.MyQiGroup = mergedGroup
        Next
        newAdjGroups.Add(mergedGroup)
        _board.QiGoups.Add(mergedGroup)
      Else
        ' A stone touching only opposing groups starts a group of its own.
        Me.MyQiGroup = New QiGroup With {.State = move}
        MyQiGroup.BoardPoints.Add(Me)
        _board.QiGoups.Add(MyQiGroup)
      End If
      ' Each opposing adjacent group, listed once, loses the liberty this stone took. A group
      ' dropping to 0 is captured: its points become empty crossings with no group, and the group
      ' leaves the board list. A white group at QiCount 1 is removed this way.
      If diffGroups.Count > 0 Then
        For Each diffGroup As QiGroup In diffGroups
          diffGroup.QiCount -= 1
        Next

        For Each diffGroup As QiGroup In diffGroups
          If diffGroup.QiCount = 0 Then
            For Each po As GoPoint In diffGroup.BoardPoints
              po.State = BoardPointStateShapes.Cross
              po.MyQiGroup = Nothing
            Next
            _board.QiGoups.Remove(diffGroup)
          Else
            newAdjGroups.Add(diffGroup)
          End If
        Next
      End If
      ' Every group is recounted, because captured points are new liberties for their neighbours
      ' and the merged group has no count yet.
      For Each qg As QiGroup In _board.QiGoups
        qg.ReCountQi()
      Next
    End If
  End Sub



End Class
End Namespace
