' Registers the Go language with MEF as an IDSL export, with display name "Go", type id "go", and
' resources from this module.
Imports cyrevan.script.common

<ComponentModel.Composition.Export(GetType(IDSL))>
Public Class GoDSL
    Inherits AbstractDSL

    Public Overrides ReadOnly Property GetResourceManager As Global.System.Resources.ResourceManager
        Get
            Return My.Resources.ResourceManager
        End Get
    End Property

    Public Overrides ReadOnly Property Name As String
        Get
            Return "Go"
        End Get
    End Property

    ''' <summary>
    ''' Shared so other code can read the id without an instance; TypeId returns this same value for
    ''' instances.
    ''' </summary>
    Public Shared ReadOnly Property Id As String
        Get
            Return "go"
        End Get
    End Property

    Public Overrides ReadOnly Property TypeId As String
        Get
            Return Id
        End Get
    End Property
End Class
