' Exception type adding no members of its own to Exception.
Namespace utils
Public Class GoBoardUnavailableException
  Inherits Exception
End Class
End Namespace
