' Each shape or stone colour is a single bit, with Black being 1024; Unknown is 0, which
' GoBoard.PlaySingleMove treats as False.
Namespace utils
Public Enum BoardPointStateShapes
  Unknown = 0
  Cross = 1 << 0
  HeavyCross = 1 << 1
  LeftTopAngle = 1 << 2
  RightTopAngle = 1 << 3
  LeftBottomAngle = 1 << 4
  RightBottomAngle = 1 << 5
  LeftBorder = 1 << 6
  TopBorder = 1 << 7
  RightBorder = 1 << 8
  BottomBorder = 1 << 9

  Black = 1 << 10
  White = 1 << 11
  CurrentBlack = 1 << 12
  CurrentWhite = 1 << 13

End Enum
End Namespace
