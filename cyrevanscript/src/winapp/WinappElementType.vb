Imports System.ComponentModel.Composition
Imports System.Windows.Automation
Imports cyrevan.script.common

Namespace cyrevan.script.winapp
    ''' <summary>
    ''' The type of a result that wraps a window or control of a desktop application, as an
    ''' AutomationElement in the result's Obj.
    ''' </summary>
    <Export(GetType(IResultType))>
    Public Class WinappElementType
        Inherits AbstractResultType

        Public Shared ReadOnly Property Id As String
            Get
                Return "winapp.element"
            End Get
        End Property

        Public Overrides ReadOnly Property TypeId As String
            Get
                Return Id
            End Get
        End Property

        Public Overrides ReadOnly Property Name As String
            Get
                Return "Window Element"
            End Get
        End Property

        Public Overrides ReadOnly Property IsReferenceType As Boolean
            Get
                Return True
            End Get
        End Property

        Public Shared Function Result(element As AutomationElement) As Result
            Return New Result(element) With {.TypeId = Id}
        End Function
    End Class
End Namespace
