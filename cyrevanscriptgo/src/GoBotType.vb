' Exported through MEF as an IResultType, this reference result type has id "go.bot" and display
' name "Go Bot". Inside Result, the function name is its own return value, so the new Result gets
' this id before it is returned.
Imports System.ComponentModel.Composition
Imports cyrevan.script.common

<Export(GetType(IResultType))>
Public Class GoBotType
  Inherits AbstractGoResultType
  Public Overrides ReadOnly Property TypeId As String
    Get
      Return Id
    End Get
  End Property
  Public Overrides ReadOnly Property IsReferenceType As Boolean
    Get
      Return True
    End Get
  End Property
  Public Shared Function Result(ByVal o As Object) As Result
    Result = New Result(o)
    Result.TypeId = Id
  End Function
  Public Shared ReadOnly Property Id As String
    Get
      Return "go.bot"
    End Get
  End Property
  Public Overrides ReadOnly Property Name As String
    Get
      Return "Go Bot"
    End Get
  End Property

End Class
