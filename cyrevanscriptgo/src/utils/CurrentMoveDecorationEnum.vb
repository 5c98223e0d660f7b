' Current-move decoration styles; Zenith implicitly takes the value 2.
Namespace utils
Public Enum CurrentMoveDecorationEnum
  Unknown = 0
  Leela = 1
  Zenith
End Enum
End Namespace
