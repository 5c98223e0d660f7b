' Resolves a Go element that takes no subject and produces a Go-typed result. InitializeMetadata
' registers one action, action_noparam. That action accepts only accessors with zero parameters.
' When the accessor is first, or follows a local end point, it creates the result once and caches
' it on the accessor.
Imports cyrevan.script.common

Namespace resolvers

<ComponentModel.Composition.Export(GetType(IElementResolver))>
Public Class GoResolver
    Inherits AbstractGoElementResolver

    Protected Overrides Sub InitializeMetadata()
        ' The action's subject and result type ids, EmptyType and GoType, match this resolver's
        ' SubjectTypeIds and ResultTypeIds.
        Dim action As New action_noparam(ResolverActionAttributes.None)
        _actions.Add(action)
    End Sub

    Public Overrides ReadOnly Property Name As String
        Get
            Return "Go"
        End Get
    End Property

    Public Overrides ReadOnly Property ResultTypeIds As String
        Get
            Return GoType.Id
        End Get
    End Property

    Public Overrides ReadOnly Property SubjectTypeIds As String
        Get
            Return EmptyType.Id
        End Get
    End Property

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

    Public Overrides ReadOnly Property ImageKeys As String
        Get
            Return "go"
        End Get
    End Property

    Public Class action_noparam
        Inherits ElementResolverAction

        Public Sub New(attributes As ResolverActionAttributes)
            MyBase.New("noparam", attributes, EmptyType.Id, GoType.Id)
        End Sub

        ''' <summary>
        ''' Rejects any accessor that carries parameters, so this action matches only a bare
        ''' reference.
        ''' </summary>
        Public Overrides Function CanHandle(resolver As IElementResolver, scope As Scope, context As ElementContext, ByVal accessor As ElementAccessor) As Boolean
            If accessor.Has0Params Then
                Return True
            End If
            Return False
        End Function

        Public Overrides Function Execute(resolver As IElementResolver, scope As Scope, context As ElementContext, ByVal accessor As ElementAccessor) As Object
            If accessor.IsFirstOrPreviousIsLocalEndPoint Then
                ' The resolved flag makes creation happen once: later executions return the same
                ' Result instance instead of building a new one.
                If Not accessor.resolved Then
                    Dim newResult As New Result
                    newResult.TypeId = GoType.Id
                    accessor.result = newResult
                    accessor.resolved = True
                End If
            End If
            ' When the position check fails, the accessor's existing result is returned unchanged.
            Return accessor.result
        End Function
    End Class
End Class

End Namespace
