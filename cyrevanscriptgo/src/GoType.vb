' Exported through MEF as an IResultType, this result type has id "go", display name "Go" and an
' empty super type id, and TypeId returns the shared Id.
Imports System.ComponentModel.Composition
Imports cyrevan.script.common
Imports cyrevan.script.go.utils

<Export(GetType(IResultType))>
Public Class GoType
  Inherits AbstractGoResultType
  Public Overrides ReadOnly Property SuperTypeId As String
    Get
      Return String.Empty
    End Get
  End Property
  Public Overrides ReadOnly Property TypeId As String
    Get
      Return Id
    End Get
  End Property
  Public Shared ReadOnly Property Id As String
    Get
      Return "go"
    End Get
  End Property
  Public Overrides ReadOnly Property Name As String
    Get
      Return "Go"
    End Get
  End Property

End Class
