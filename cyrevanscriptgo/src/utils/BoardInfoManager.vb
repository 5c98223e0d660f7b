' Declares BoardInfoManager in the utils namespace as a class with no members.
Namespace utils

    Public Class BoardInfoManager

    End Class

End Namespace
