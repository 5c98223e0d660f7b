Imports System.Resources

Namespace cyrevan.script.common
    ''' <summary>
    ''' Hints that describe an action or a resolver to the host (how many parameters it takes,
    ''' whether it is shown, what kind of command it is). The actions' CanHandle does the real
    ''' filtering.
    ''' </summary>
    <Flags>
    Public Enum ResolverActionAttributes
        None = 0
        [Get] = 1
        Score03 = 2
        Constant = 4
        [Select] = 8
        Compute = 16
        Execute = 32
        assert_get = 64
        Last = 128
        Action = 256
        TapProperty = 512
        OneParam = 1024
        NoParams = 2048
        IsHidden = 4096
        AnyParams = 8192
        Selection = 16384
        Command = 32768
    End Enum

    ''' <summary>
    ''' Resolves a script element of a given name on subjects of the given types. Exported
    ''' through MEF; ResolverFactory finds every export.
    ''' </summary>
    Public Interface IElementResolver
        ReadOnly Property Name As String
        ReadOnly Property TypeId As String
        ''' <summary>A comma-separated list of the result type ids this resolver takes as subject.</summary>
        ReadOnly Property SubjectTypeIds As String
        ReadOnly Property ResultTypeIds As String
        ''' <summary>Unique key used by UI.</summary>
        ReadOnly Property ImageKeys As String
        ReadOnly Property GetResourceManager As ResourceManager
        ReadOnly Property Actions As IList(Of ElementResolverAction)
    End Interface

    Public MustInherit Class AbstractElementResolver
        Implements IElementResolver

        Protected m_attributes As ResolverActionAttributes
        Protected _actions As New List(Of ElementResolverAction)
        Private m_initialized As Boolean

        ''' <summary>Fills _actions; the engine calls it once, before the first use of Actions.</summary>
        Protected MustOverride Sub InitializeMetadata()

        Public MustOverride ReadOnly Property Name As String Implements IElementResolver.Name
        Public MustOverride ReadOnly Property TypeId As String Implements IElementResolver.TypeId
        Public MustOverride ReadOnly Property SubjectTypeIds As String Implements IElementResolver.SubjectTypeIds
        Public MustOverride ReadOnly Property ResultTypeIds As String Implements IElementResolver.ResultTypeIds

        Public Overridable ReadOnly Property ImageKeys As String Implements IElementResolver.ImageKeys
            Get
                Return Nothing
            End Get
        End Property

        Public Overridable ReadOnly Property GetResourceManager As ResourceManager Implements IElementResolver.GetResourceManager
            Get
                Return Nothing
            End Get
        End Property

        Public ReadOnly Property Actions As IList(Of ElementResolverAction) Implements IElementResolver.Actions
            Get
                If Not m_initialized Then
                    m_initialized = True
                    InitializeMetadata()
                End If
                Return _actions
            End Get
        End Property
    End Class

    ''' <summary>
    ''' One way a resolver can resolve an element: CanHandle looks at the call, Execute sets
    ''' accessor.result and accessor.resolved.
    ''' </summary>
    Public MustInherit Class ElementResolverAction
        Private ReadOnly m_name As String
        Private ReadOnly m_attributes As ResolverActionAttributes
        Private ReadOnly m_subjectTypeIds As String
        Private ReadOnly m_resultTypeIds As String

        Protected Sub New(name As String, attributes As ResolverActionAttributes, subjectTypeIds As String, resultTypeIds As String)
            m_name = name
            m_attributes = attributes
            m_subjectTypeIds = subjectTypeIds
            m_resultTypeIds = resultTypeIds
        End Sub

        Public ReadOnly Property Name As String
            Get
                Return m_name
            End Get
        End Property

        Public ReadOnly Property Attributes As ResolverActionAttributes
            Get
                Return m_attributes
            End Get
        End Property

        Public ReadOnly Property SubjectTypeIds As String
            Get
                Return m_subjectTypeIds
            End Get
        End Property

        Public ReadOnly Property ResultTypeIds As String
            Get
                Return m_resultTypeIds
            End Get
        End Property

        Public MustOverride Function CanHandle(resolver As IElementResolver, scope As Scope, context As ElementContext, accessor As ElementAccessor) As Boolean
        Public MustOverride Function Execute(resolver As IElementResolver, scope As Scope, context As ElementContext, accessor As ElementAccessor) As Object
    End Class

    ''' <summary>A script language (a set of resolvers) made known to the host through MEF.</summary>
    Public Interface IDSL
        ReadOnly Property TypeId As String
        ReadOnly Property Name As String
        ReadOnly Property GetResourceManager As ResourceManager
    End Interface

    Public MustInherit Class AbstractDSL
        Implements IDSL

        Public MustOverride ReadOnly Property TypeId As String Implements IDSL.TypeId
        Public MustOverride ReadOnly Property Name As String Implements IDSL.Name

        Public Overridable ReadOnly Property GetResourceManager As ResourceManager Implements IDSL.GetResourceManager
            Get
                Return Nothing
            End Get
        End Property
    End Class
End Namespace
