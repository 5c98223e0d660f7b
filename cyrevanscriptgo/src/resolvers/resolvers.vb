Imports System.ComponentModel.Composition
Imports System.Text
Imports System.Windows.Automation
Imports cyrevan.script.common
Imports cyrevan.script.go.utils

Namespace resolvers

    ''' <summary>
    ''' Exposes the black moves of a board as a quoted string; takes no parameters and reads the
    ''' BoardInfo carried by the previous link.
    ''' </summary>
    <Export(GetType(IElementResolver))>
    Public Class BlackMovesResolver
        Inherits AbstractGoElementResolver

        Sub New()
            ' The resolver-level flags combine Get, Score03 and Constant, while the action below
            ' is built with Get alone, so the two sets of flags differ.
            m_attributes = ResolverActionAttributes.Get Or ResolverActionAttributes.Score03 Or ResolverActionAttributes.Constant
        End Sub

        Protected Overrides Sub InitializeMetadata()
            Dim a = New action_noparam(ResolverActionAttributes.Get) 'noparam
            _actions.Add(a)
        End Sub

        Public Overrides ReadOnly Property Name As String
            Get
                Return "BlackMoves"
            End Get
        End Property

        Public Overrides ReadOnly Property ResultTypeIds As String
            Get
                Return StringType.Id
            End Get
        End Property

        Public Overrides ReadOnly Property SubjectTypeIds As String
            Get
                Return GoBotType.Id
            End Get
        End Property

        ''' <summary>
        ''' Overloads Shared makes the id readable without an instance, the same way this code
        ''' compares against GoResolver.Id; TypeId returns the same text for instance callers.
        ''' </summary>
        Public Overloads Shared ReadOnly Property Id As String
            Get
                Return "go.blackmoves"
            End Get
        End Property

        Public Overrides ReadOnly Property TypeId As String
            Get
                Return Id
            End Get
        End Property

        ''' <summary>
        ''' Only some resolvers here override ImageKeys; the others keep the base class value.
        ''' </summary>
        Public Overrides ReadOnly Property ImageKeys As String
            Get
                Return "blackmoves"
            End Get
        End Property


        ''' <summary>
        ''' Each resolver defines its own nested action class, so same-named classes such as
        ''' action_noparam in different resolvers are separate types and editing one does not touch
        ''' the others.
        ''' </summary>
        Public Class action_noparam
            Inherits ElementResolverAction

            Public Sub New(ByVal attributes As ResolverActionAttributes)
                ' Base arguments are a label naming the parameter shape ("noparam", "a1", "a2"),
                ' the attributes, the accepted subject type id and the produced result type id,
                ' mirroring the resolver's SubjectTypeIds and ResultTypeIds.
                MyBase.New("noparam", attributes, GoBotType.Id, StringType.Id)
            End Sub

            Public Overrides Function CanHandle(resolver As IElementResolver, scope As Scope, context As ElementContext, accessor As ElementAccessor) As Boolean
                ' Only the parameter count is checked here; Execute then casts the previous result
                ' without any type test.
                If accessor.Has0Params Then
                    Return True
                End If
                Return False
            End Function

            Public Overrides Function Execute(resolver As IElementResolver, scope As Scope, context As ElementContext, accessor As ElementAccessor) As Object
                ' The cast sits outside the Try, so a previous result whose Obj is not a BoardInfo
                ' raises InvalidCastException to the caller instead of leaving the accessor
                ' unresolved.
                Dim currGoBoard As BoardInfo = DirectCast(accessor.prev.result.Obj, BoardInfo)
                Try
                    ' The returned board replaces the local reference so the move string read next
                    ' comes from the refreshed board.
                    currGoBoard = GoUtils.RefreshGoBoard(currGoBoard)
                    Dim rst As New Result
                    rst.TypeId = StringType.Id
                    Dim val As String = currGoBoard.BlackMovesStr
                    ' Three outcomes: text IsValidMoveSTR accepts resolves as a double-quoted
                    ' string; Nothing resolves with a null Val; any other text leaves resolved
                    ' unchanged and returns whatever accessor.result already held.
                    If BoardInfo.IsValidMoveSTR(val) Then
                        ' The value is wrapped in double quotes, unlike NewMoves and LastMove,
                        ' which hand back raw text through StringType.Result.
                        rst.Val = ScriptUtils.DoubleQuotes(val)
                        accessor.result = rst
                        accessor.resolved = True
                    ElseIf val Is Nothing Then
                        rst.Val = Nothing
                        accessor.result = rst
                        accessor.resolved = True
                    End If
                Catch ex As ElementNotAvailableException
                    ''does not resolve
                End Try
                Return accessor.result
            End Function
        End Class
    End Class

    ''' <summary>
    ''' Sets the board's last step number from a numeric parameter and passes the same GoBot value
    ''' on, so further calls can chain on the board.
    ''' </summary>
    <Export(GetType(IElementResolver))>
    Public Class SetLastStepResolver
        Inherits AbstractGoElementResolver

        Sub New()
            m_attributes = ResolverActionAttributes.Select
        End Sub

        Protected Overrides Sub InitializeMetadata()
            Dim a = New action_oneparam(ResolverActionAttributes.Select)
            _actions.Add(a)
        End Sub

        Public Overrides ReadOnly Property Name As String
            Get
                Return "SetLastStep"
            End Get
        End Property

        Public Overrides ReadOnly Property ResultTypeIds As String
            Get
                Return GoBotType.Id
            End Get
        End Property

        Public Overrides ReadOnly Property SubjectTypeIds As String
            Get
                Return GoBotType.Id
            End Get
        End Property

        Public Overloads Shared ReadOnly Property Id As String
            Get
                Return "go.setlaststep"
            End Get
        End Property

        Public Overrides ReadOnly Property TypeId As String
            Get
                Return Id
            End Get
        End Property


        ''' <summary>
        ''' This action_oneparam is distinct from the same-named classes in the other resolvers; its
        ''' subject and result are both GoBot because the board itself is returned.
        ''' </summary>
        Public Class action_oneparam
            Inherits ElementResolverAction

            Public Sub New(ByVal attributes As ResolverActionAttributes)
                MyBase.New("a1", attributes, GoBotType.Id, GoBotType.Id)
            End Sub

            Public Overrides Function CanHandle(resolver As IElementResolver, scope As Scope, context As ElementContext, accessor As ElementAccessor) As Boolean
                If accessor.Has1Params Then
                    Return True
                End If
                Return False
            End Function

            Public Overrides Function Execute(resolver As IElementResolver, scope As Scope, context As ElementContext, accessor As ElementAccessor) As Object
                ' Needs a previous link whose result is typed GoBot; otherwise nothing is touched
                ' and the prior accessor.result is returned unresolved.
                If Not accessor.IsFirst AndAlso accessor.prev.result.TypeId = GoBotType.Id Then
                    If accessor.hasParam1 Then
                        ' Surrounding double quotes are removed first, so a quoted 12 and a bare
                        ' 12 both reach TryParse as the text 12.
                        Dim param1 = ScriptUtils.UndoubleQuotes(accessor.param1)
                        ' Text that is not a whole number leaves the accessor unresolved.
                        Dim laststep As Integer
                        If Integer.TryParse(param1, laststep) Then
                            Dim goboard As BoardInfo = DirectCast(accessor.prev.result.Obj, BoardInfo)
                            ' SetLastStepNumber reports success as a Boolean and only True marks
                            ' the accessor resolved, yet the board is set as the result either
                            ' way, so a rejected number gives an unresolved accessor that still
                            ' carries the board.
                            If (goboard.SetLastStepNumber(laststep)) Then
                                accessor.resolved = True
                            End If
                            accessor.result = accessor.prev.result
                        End If
                    End If
                End If
                Return accessor.result
            End Function
        End Class
    End Class

    ''' <summary>
    ''' Returns the moves the board yields for a given step number, read through BoardInfo's default
    ''' indexed property after a refresh.
    ''' </summary>
    <Export(GetType(IElementResolver))>
    Public Class NewMovesResolver
        Inherits AbstractGoElementResolver

        Sub New()
            m_attributes = ResolverActionAttributes.Select
        End Sub

        Protected Overrides Sub InitializeMetadata()
            Dim a = New action_oneparam(ResolverActionAttributes.Select)
            _actions.Add(a)
        End Sub

        Public Overrides ReadOnly Property Name As String
            Get
                Return "NewMoves"
            End Get
        End Property

        Public Overrides ReadOnly Property ResultTypeIds As String
            Get
                Return StringType.Id
            End Get
        End Property

        Public Overrides ReadOnly Property SubjectTypeIds As String
            Get
                Return GoBotType.Id
            End Get
        End Property

        Public Overloads Shared ReadOnly Property Id As String
            Get
                Return "go.newmoves"
            End Get
        End Property

        Public Overrides ReadOnly Property TypeId As String
            Get
                Return Id
            End Get
        End Property


        Public Class action_oneparam
            Inherits ElementResolverAction

            Public Sub New(ByVal attributes As ResolverActionAttributes)
                MyBase.New("a1", attributes, GoBotType.Id, StringType.Id)
            End Sub

            Public Overrides Function CanHandle(resolver As IElementResolver, scope As Scope, context As ElementContext, accessor As ElementAccessor) As Boolean
                If accessor.Has1Params Then
                    Return True
                End If
                Return False
            End Function

            Public Overrides Function Execute(resolver As IElementResolver, scope As Scope, context As ElementContext, accessor As ElementAccessor) As Object
                ' Repeats CanHandle's parameter check, so Execute called with a different count
                ' returns the prior result unresolved.
                If accessor.Has1Params Then
                    Dim stepNumber As String = ScriptUtils.UndoubleQuotes(accessor.param1)
                    ' Surrounding whitespace is trimmed before parsing, so a step written with
                    ' spaces around it, such as " 5 ", is read as 5.
                    stepNumber = Trim(stepNumber).Trim
                    Dim iStepNumber As Integer
                    ' Empty or non-integer text skips the board entirely and leaves the accessor
                    ' unresolved; negative numbers still parse and go straight to the indexer.
                    If Not String.IsNullOrEmpty(stepNumber) AndAlso Integer.TryParse(stepNumber, iStepNumber) Then
                        ' This action does not test the previous result's type or position, so the
                        ' previous link must carry a BoardInfo or the cast throws.
                        Dim currGoBoard As BoardInfo = DirectCast(accessor.prev.result.Obj, BoardInfo)
                        ' Both ElementNotAvailableException and GoBoardUnavailableException are
                        ' swallowed, leaving the accessor unresolved; any other exception, and a
                        ' failed cast from the line above, propagates.
                        Try
                            currGoBoard = GoUtils.RefreshGoBoard(currGoBoard)
                            ' currGoBoard(iStepNumber) calls BoardInfo's default indexed property
                            ' with the step number and takes its string.
                            Dim newmoves As String = currGoBoard(iStepNumber)
                            accessor.result = StringType.Result(newmoves)
                            accessor.resolved = True
                        Catch ex As ElementNotAvailableException
                        Catch ex2 As GoBoardUnavailableException
                        End Try
                    End If
                End If
                Return accessor.result
            End Function
        End Class
    End Class

    ''' <summary>
    ''' Reports whether a move string passed as a parameter is orderly, as judged by
    ''' BoardInfo.IsOrderlyMoveSTR; it works on the text alone and never reads a board.
    ''' </summary>
    <Export(GetType(IElementResolver))>
    Public Class MovesAreInOrderResolver
        Inherits AbstractGoElementResolver

        Sub New()
            m_attributes = ResolverActionAttributes.Select
        End Sub

        Protected Overrides Sub InitializeMetadata()
            Dim a = New action_oneparam(ResolverActionAttributes.Select)
            _actions.Add(a)
        End Sub

        Public Overrides ReadOnly Property Name As String
            Get
                Return "MovesAreInOrder"
            End Get
        End Property

        Public Overrides ReadOnly Property ResultTypeIds As String
            Get
                Return BooleanType.Id
            End Get
        End Property

        Public Overrides ReadOnly Property SubjectTypeIds As String
            Get
                Return GoType.Id
            End Get
        End Property

        Public Overloads Shared ReadOnly Property Id As String
            Get
                Return "go.movesareinorder"
            End Get
        End Property

        Public Overrides ReadOnly Property TypeId As String
            Get
                Return Id
            End Get
        End Property


        Public Class action_oneparam
            Inherits ElementResolverAction

            Public Sub New(ByVal attributes As ResolverActionAttributes)
                MyBase.New("a1", attributes, GoType.Id, BooleanType.Id)
            End Sub


            Public Overrides Function CanHandle(resolver As IElementResolver, scope As Scope, context As ElementContext, accessor As ElementAccessor) As Boolean
                If accessor.Has1Params Then
                    Return True
                End If
                Return False
            End Function

            Public Overrides Function Execute(resolver As IElementResolver, scope As Scope, context As ElementContext, accessor As ElementAccessor) As Object
                ' The previous link is recognised by the method id it was called through,
                ' GoResolver.Id, not by its result type.
                If Not accessor.IsFirst AndAlso accessor.prev.method = GoResolver.Id Then
                    If accessor.Has1Params Then
                        If accessor.param1 IsNot Nothing Then
                            ' The parameter is unquoted and upper-cased before checking, so
                            ' lower-case input is tested in its upper-case form.
                            Dim param1 As String = (ScriptUtils.UndoubleQuotes(accessor.param1)).ToUpper
                            Dim res As New Result
                            res.TypeId = BooleanType.Id
                            ' Val defaults to False, so empty text after unquoting yields False
                            ' rather than leaving the accessor unresolved.
                            res.Val = False
                            If Not String.IsNullOrEmpty(param1) Then
                                If BoardInfo.IsOrderlyMoveSTR(param1) Then
                                    res.Val = True
                                End If
                            End If
                            accessor.result = res
                            accessor.resolved = True
                            Return accessor.result
                        End If
                    End If
                End If
                ' Any call that fails the checks above still resolves, with a Result constructed
                ' from Nothing and False, so this action reports resolved True on every path.
                accessor.result = New Result(Nothing, False)
                accessor.resolved = True
                Return accessor.result
            End Function
        End Class
    End Class

    '(action '4' result int, with no param  '.')
    <Export(GetType(IElementResolver))>
    Public Class LastStepResolver
        Inherits AbstractGoElementResolver

        ''' <summary>
        ''' Returns the LastStepNumber held by the current BoardInfo as an integer; unlike
        ''' BlackMoves and MovesCount it does not call RefreshGoBoard first.
        ''' </summary>
        Sub New()
            m_attributes = ResolverActionAttributes.Get
        End Sub

        Protected Overrides Sub InitializeMetadata()
            Dim a = New action_noparam(ResolverActionAttributes.Get) 'noparam
            _actions.Add(a)
        End Sub

        Public Overrides ReadOnly Property Name As String
            Get
                Return "laststep"
            End Get
        End Property

        Public Overrides ReadOnly Property ResultTypeIds As String
            Get
                Return IntegerType.Id
            End Get
        End Property

        Public Overrides ReadOnly Property SubjectTypeIds As String
            Get
                Return GoBotType.Id
            End Get
        End Property

        Public Overloads Shared ReadOnly Property Id As String
            Get
                Return "go.laststep"
            End Get
        End Property

        Public Overrides ReadOnly Property TypeId As String
            Get
                Return Id
            End Get
        End Property


        Public Class action_noparam
            Inherits ElementResolverAction

            Public Sub New(ByVal attributes As ResolverActionAttributes)
                MyBase.New("noparam", attributes, GoBotType.Id, IntegerType.Id)
            End Sub

            Public Overrides Function CanHandle(resolver As IElementResolver, scope As Scope, context As ElementContext, accessor As ElementAccessor) As Boolean
                If accessor.Has0Params Then
                    Return True
                End If
                Return False
            End Function

            Public Overrides Function Execute(resolver As IElementResolver, scope As Scope, context As ElementContext, accessor As ElementAccessor) As Object
                ' No type test or exception handling: a previous result whose Obj is not a
                ' BoardInfo throws, and every successful read resolves.
                Dim currGoBoard As BoardInfo = DirectCast(accessor.prev.result.Obj, BoardInfo)
                accessor.result = IntegerType.Result(currGoBoard.LastStepNumber)
                accessor.resolved = True
                Return accessor.result
            End Function
        End Class
    End Class

    '(action '16' result with no param '.')
    <Export(GetType(IElementResolver))>
    Public Class MarkBaselineResolver
        Inherits AbstractGoElementResolver

        ''' <summary>
        ''' Moves the board's accumulated NormalSteps into BaselineSteps and passes the same board
        ''' on as the result.
        ''' </summary>
        Sub New()
            m_attributes = ResolverActionAttributes.Select
        End Sub

        Protected Overrides Sub InitializeMetadata()
            Dim a = New action_noparam(ResolverActionAttributes.Select) 'noparam
            _actions.Add(a)
        End Sub

        Public Overrides ReadOnly Property Name As String
            Get
                Return "MarkBaseline"
            End Get
        End Property

        Public Overrides ReadOnly Property ResultTypeIds As String
            Get
                Return GoBotType.Id
            End Get
        End Property

        Public Overrides ReadOnly Property SubjectTypeIds As String
            Get
                Return GoBotType.Id
            End Get
        End Property

        Public Overloads Shared ReadOnly Property Id As String
            Get
                Return "go.markbaseline"
            End Get
        End Property

        Public Overrides ReadOnly Property TypeId As String
            Get
                Return Id
            End Get
        End Property


        Public Class action_noparam
            Inherits ElementResolverAction

            Public Sub New(ByVal attributes As ResolverActionAttributes)
                MyBase.New("noparam", attributes, GoBotType.Id, GoBotType.Id)
            End Sub

            Public Overrides Function CanHandle(resolver As IElementResolver, scope As Scope, context As ElementContext, accessor As ElementAccessor) As Boolean
                If accessor.Has0Params Then
                    Return True
                End If
                Return False
            End Function

            Public Overrides Function Execute(resolver As IElementResolver, scope As Scope, context As ElementContext, accessor As ElementAccessor) As Object
                Dim goboard As BoardInfo = DirectCast(accessor.prev.result.Obj, BoardInfo)
                ' BaselineSteps is created on first use, so the first call on a fresh board has an
                ' empty list to append to.
                If goboard.BaselineSteps Is Nothing Then
                    goboard.BaselineSteps = New List(Of StepInfo)
                End If
                If goboard.NormalSteps IsNot Nothing Then
                    ' Only more than one normal step triggers the transfer; with zero or one step
                    ' nothing is copied or cleared. Example: three normal steps are appended in
                    ' order after any existing baseline steps, NormalSteps is then emptied, and an
                    ' immediate second call does nothing.
                    If goboard.NormalSteps.Count > 1 Then
                        For Each stepItem In goboard.NormalSteps
                            goboard.BaselineSteps.Add(stepItem)
                        Next
                        goboard.NormalSteps.Clear()
                    End If
                End If
                ' Resolves every time, even when nothing was transferred, so callers cannot tell
                ' from resolved alone whether steps moved.
                accessor.result = accessor.prev.result
                accessor.resolved = True
                Return accessor.result
            End Function
        End Class
    End Class

    '(action '1' result type go.bot, with 1 param)
    <Export(GetType(IElementResolver))>
    Public Class PlayWhiteMovesResolver
        Inherits AbstractGoElementResolver

        ''' <summary>
        ''' Plays a comma-separated list of white moves on the board through GoUtils and passes the
        ''' board on so further calls can chain.
        ''' </summary>
        Sub New()
            m_attributes = ResolverActionAttributes.Compute
        End Sub

        Protected Overrides Sub InitializeMetadata()
            Dim a = New action_oneparam(ResolverActionAttributes.Compute)
            _actions.Add(a)
        End Sub

        Public Overrides ReadOnly Property Name As String
            Get
                Return "PlayWhiteMoves"
            End Get
        End Property

        Public Overrides ReadOnly Property ResultTypeIds As String
            Get
                Return GoBotType.Id
            End Get
        End Property

        Public Overrides ReadOnly Property SubjectTypeIds As String
            Get
                Return GoBotType.Id
            End Get
        End Property

        Public Overloads Shared ReadOnly Property Id As String
            Get
                Return "go.playwhitemoves"
            End Get
        End Property

        Public Overrides ReadOnly Property TypeId As String
            Get
                Return Id
            End Get
        End Property


        Public Class action_oneparam
            Inherits ElementResolverAction

            Public Sub New(ByVal attributes As ResolverActionAttributes)
                MyBase.New("a1", attributes, GoBotType.Id, GoBotType.Id)
            End Sub

            Public Overrides Function CanHandle(resolver As IElementResolver, scope As Scope, context As ElementContext, accessor As ElementAccessor) As Boolean
                If accessor.Has1Params Then
                    Return True
                End If
                Return False
            End Function

            Public Overrides Function Execute(resolver As IElementResolver, scope As Scope, context As ElementContext, accessor As ElementAccessor) As Object
                Dim goboard As BoardInfo = DirectCast(accessor.prev.result.Obj, BoardInfo)
                ' The parameter is unquoted but not upper-cased, unlike the Go-subject resolvers,
                ' so its original case reaches IsValidMoveSTR and GoUtils.
                Dim whitemoves = ScriptUtils.UndoubleQuotes(accessor.param1)
                If Not String.IsNullOrEmpty(whitemoves) Then
                    ' Leading and trailing commas are stripped, so a list written with a trailing
                    ' separator still validates; commas between moves stay.
                    whitemoves = whitemoves.Trim(","c)
                End If
                Try
                    ' Invalid or empty move text plays nothing but still resolves with the board,
                    ' so a bad parameter does not show as a failure.
                    If BoardInfo.IsValidMoveSTR(whitemoves) Then
                        GoUtils.PlayWhiteMoves(goboard, whitemoves)
                    End If
                    accessor.result = accessor.prev.result
                    accessor.resolved = True
                Catch ex As ElementNotAvailableException
                    ' An unavailable element while playing sets resolved to False explicitly and
                    ' returns whatever accessor.result held before.
                    accessor.resolved = False
                End Try

                Return accessor.result
            End Function
        End Class
    End Class


    '(action '1' result type go.bot, with 1 param)
    <Export(GetType(IElementResolver))>
    Public Class PlayBlackMovesResolver
        Inherits AbstractGoElementResolver

        ''' <summary>
        ''' Same as PlayWhiteMoves but for black: the same comma trimming, validation and failure
        ''' handling, with the moves going to GoUtils.PlayBlackMoves.
        ''' </summary>
        Sub New()
            m_attributes = ResolverActionAttributes.Compute
        End Sub

        Protected Overrides Sub InitializeMetadata()
            Dim a = New action_oneparam(ResolverActionAttributes.Compute)
            _actions.Add(a)
        End Sub

        Public Overrides ReadOnly Property Name As String
            Get
                Return "PlayBlackMoves"
            End Get
        End Property

        Public Overrides ReadOnly Property ResultTypeIds As String
            Get
                Return GoBotType.Id
            End Get
        End Property

        Public Overrides ReadOnly Property SubjectTypeIds As String
            Get
                Return GoBotType.Id
            End Get
        End Property

        Public Overloads Shared ReadOnly Property Id As String
            Get
                Return "go.playblackmoves"
            End Get
        End Property

        Public Overrides ReadOnly Property TypeId As String
            Get
                Return Id
            End Get
        End Property


        Public Class action_oneparam
            Inherits ElementResolverAction

            Public Sub New(ByVal attributes As ResolverActionAttributes)
                MyBase.New("a1", attributes, GoBotType.Id, GoBotType.Id)
            End Sub
            Public Overrides Function CanHandle(resolver As IElementResolver, scope As Scope, context As ElementContext, accessor As ElementAccessor) As Boolean
                If accessor.Has1Params Then
                    Return True
                End If
                Return False
            End Function

            Public Overrides Function Execute(resolver As IElementResolver, scope As Scope, context As ElementContext, accessor As ElementAccessor) As Object
                Dim goboard As BoardInfo = DirectCast(accessor.prev.result.Obj, BoardInfo)
                Dim blackmoves = ScriptUtils.UndoubleQuotes(accessor.param1)
                If Not String.IsNullOrEmpty(blackmoves) Then
                    ' Only outer commas are removed here; the text is not upper-cased before
                    ' validation.
                    blackmoves = blackmoves.Trim(","c)
                End If
                Try
                    If BoardInfo.IsValidMoveSTR(blackmoves) Then
                        GoUtils.PlayBlackMoves(goboard, blackmoves)
                    End If
                    accessor.result = accessor.prev.result
                    accessor.resolved = True
                Catch ex As ElementNotAvailableException
                    ' Unlike the validation failure above, an unavailable element leaves the
                    ' accessor explicitly unresolved.
                    accessor.resolved = False
                End Try

                Return accessor.result
            End Function
        End Class
    End Class
    '(action '260' result int, 1 or no param  '.')
    <Export(GetType(IElementResolver))>
    Public Class MovesCountResolver
        Inherits AbstractGoElementResolver

        ''' <summary>
        ''' Counts moves either in a move string passed as a parameter after a Go value or in the
        ''' board's full move list after a GoBot value, so one action serves two subject types.
        ''' </summary>
        Sub New()
            m_attributes = ResolverActionAttributes.Get Or ResolverActionAttributes.Score03 Or ResolverActionAttributes.Constant
        End Sub

        Protected Overrides Sub InitializeMetadata()
            Dim a = New action_oneparam(ResolverActionAttributes.Get) 'param1
            _actions.Add(a)
        End Sub

        Public Overrides ReadOnly Property Name As String
            Get
                Return "MovesCount"
            End Get
        End Property

        Public Overrides ReadOnly Property ResultTypeIds As String
            Get
                Return IntegerType.Id
            End Get
        End Property

        Public Overrides ReadOnly Property SubjectTypeIds As String
            Get
                ' Comma-joined list of both subject ids, matching the subject argument given to
                ' the action constructor below.
                Return GoType.Id & "," & GoBotType.Id
            End Get
        End Property

        Public Overloads Shared ReadOnly Property Id As String
            Get
                Return "go.movescount"
            End Get
        End Property

        Public Overrides ReadOnly Property TypeId As String
            Get
                Return Id
            End Get
        End Property

        Public Overrides ReadOnly Property ImageKeys As String
            Get
                Return "movescount"
            End Get
        End Property


        Public Class action_oneparam
            Inherits ElementResolverAction

            Public Sub New(ByVal attributes As ResolverActionAttributes)
                MyBase.New("a1", attributes, GoType.Id & "," & GoBotType.Id, IntegerType.Id)
            End Sub

            Public Overrides Function CanHandle(resolver As IElementResolver, scope As Scope, context As ElementContext, accessor As ElementAccessor) As Boolean
                ' Two accepted shapes: one parameter after a result typed Go, or no parameter
                ' after a result typed GoBot; any other combination is refused here, and Execute
                ' branches on the same type ids.
                If accessor.IsNotFirst AndAlso ((accessor.Has1Params AndAlso accessor.prev.result.TypeId = GoType.Id) OrElse (accessor.Has0Params AndAlso accessor.prev.result.TypeId = GoBotType.Id)) Then
                    Return True
                End If
                Return False
            End Function

            Public Overrides Function Execute(resolver As IElementResolver, scope As Scope, context As ElementContext, accessor As ElementAccessor) As Object
                ' Starts from a default integer result; any branch whose input fails validation
                ' keeps that default Val and still resolves.
                Dim rst = IntegerType.Result
                If Not accessor.IsFirst Then
                    If accessor.prev.result.TypeId = GoType.Id Then
                        If accessor.Has1Params Then
                            ' In the Go branch the parameter is unquoted and upper-cased, and it
                            ' is counted only when IsValidMoveSTR accepts it.
                            Dim param1 As String = (ScriptUtils.UndoubleQuotes(accessor.param1)).ToUpper
                            If Not String.IsNullOrEmpty(param1) Then
                                If BoardInfo.IsValidMoveSTR(param1) Then
                                    rst.Val = BoardInfo.GetMovesCount(param1)
                                End If
                            End If
                        End If
                    ElseIf accessor.prev.result.TypeId = GoBotType.Id Then
                        Dim currGoBoard As BoardInfo = DirectCast(accessor.prev.result.Obj, BoardInfo)
                        ' RefreshGoBoard's return value is not kept here, unlike BlackMoves and
                        ' NewMoves, so AllMovesStr is read from the same currGoBoard object; no
                        ' exception is caught on this path, so an unavailable board propagates out
                        ' of Execute.
                        GoUtils.RefreshGoBoard(currGoBoard)
                        Dim allmoveStr As String = currGoBoard.AllMovesStr
                        If BoardInfo.IsValidMoveSTR(allmoveStr) Then
                            rst.Val = BoardInfo.GetMovesCount(allmoveStr)
                        End If
                    End If

                End If
                accessor.result = rst
                accessor.resolved = True
                Return accessor.result
            End Function
        End Class
    End Class

    '(action '4' result string, 2 params: common leading moves of both) not handle unorderly move path for now
    <Export(GetType(IElementResolver))>
    Public Class OverlapMovesResolver
        Inherits AbstractGoElementResolver

        ''' <summary>
        ''' Returns the common leading moves of two move strings passed as parameters, found by
        ''' comparing them character by character.
        ''' </summary>
        Sub New()
            m_attributes = ResolverActionAttributes.Get
        End Sub

        Protected Overrides Sub InitializeMetadata()
            Dim a = New action_twoparam(ResolverActionAttributes.Get)
            _actions.Add(a)
        End Sub

        Public Overrides ReadOnly Property Name As String
            Get
                Return "OverlapMoves"
            End Get
        End Property

        Public Overrides ReadOnly Property ResultTypeIds As String
            Get
                Return StringType.Id
            End Get
        End Property

        Public Overrides ReadOnly Property SubjectTypeIds As String
            Get
                Return GoType.Id
            End Get
        End Property

        Public Overloads Shared ReadOnly Property Id As String
            Get
                Return "go.overlapmoves"
            End Get
        End Property

        Public Overrides ReadOnly Property TypeId As String
            Get
                Return Id
            End Get
        End Property


        Public Class action_twoparam
            Inherits ElementResolverAction

            Public Sub New(ByVal attributes As ResolverActionAttributes)
                MyBase.New("a2", attributes, GoType.Id, StringType.Id)

            End Sub

            Public Overrides Function CanHandle(resolver As IElementResolver, scope As Scope, context As ElementContext, accessor As ElementAccessor) As Boolean
                If accessor.Has2Params Then
                    Return True
                End If
                Return False
            End Function

            Public Overrides Function Execute(resolver As IElementResolver, scope As Scope, context As ElementContext, accessor As ElementAccessor) As Object
                If accessor.IsNotFirst Then
                    If accessor.prev.method = GoResolver.Id Then
                        If accessor.Has2Params Then
                            ' Both parameters are unquoted and upper-cased, so a difference in
                            ' letter case does not end the common prefix.
                            Dim param1 As String = (ScriptUtils.UndoubleQuotes(accessor.param1)).ToUpper
                            Dim param2 As String = (ScriptUtils.UndoubleQuotes(accessor.param2)).ToUpper
                            Dim rst = StringType.Result
                            If Not String.IsNullOrEmpty(param1) AndAlso Not String.IsNullOrEmpty(param2) Then
                                Dim s1 = param1.ToCharArray
                                Dim s2 = param2.ToCharArray
                                Dim strBuilder As New StringBuilder
                                ' Compares characters up to the shorter length and stops at the
                                ' first mismatch. Example: AB,CD,EF and AB,CD,GH share AB,CD,
                                ' (with the trailing comma).
                                For i = 0 To Math.Min(s1.Length, s2.Length) - 1
                                    If s1(i).Equals(s2(i)) Then
                                        strBuilder.Append(s1(i))
                                    Else
                                        Exit For   '' not handling unorderly path for now
                                    End If
                                Next
                                If strBuilder.Length > 0 Then
                                    Dim res = strBuilder.ToString
                                    ' Trimming removes the separator left when the match ends
                                    ' right after a move, so AB,CD, becomes AB,CD. A mismatch
                                    ' inside a move, as with AB,CD and AB,CE, leaves AB,C, which
                                    ' is kept only if IsValidMoveSTR accepts it; otherwise Val
                                    ' stays at the default.
                                    res = res.Trim(","c)
                                    If BoardInfo.IsValidMoveSTR(res) Then
                                        rst.Val = res
                                    End If
                                End If
                            End If
                            ' Resolves whenever two parameters follow GoResolver, even if either
                            ' is empty or nothing is shared; a failed match shows only in the
                            ' default Val.
                            accessor.result = rst
                            accessor.resolved = True
                        End If
                    End If
                End If
                Return accessor.result
            End Function
        End Class
    End Class

    '(action  '260' 1 param, result , goal get the last step type  '.')
    <Export(GetType(IElementResolver))>
    Public Class LastMoveResolver
        Inherits AbstractGoElementResolver

        ''' <summary>
        ''' Extracts the final move from a comma-separated move string passed as a parameter and
        ''' returns it as raw, unquoted text.
        ''' </summary>
        Sub New()
            m_attributes = ResolverActionAttributes.Get Or ResolverActionAttributes.Score03 Or ResolverActionAttributes.Constant
        End Sub

        Protected Overrides Sub InitializeMetadata()
            Dim a = New action_oneparam(ResolverActionAttributes.Get) 'param1
            _actions.Add(a)
        End Sub

        Public Overrides ReadOnly Property Name As String
            Get
                Return "LastMove"
            End Get
        End Property

        Public Overrides ReadOnly Property ResultTypeIds As String
            Get
                Return StringType.Id
            End Get
        End Property

        Public Overrides ReadOnly Property SubjectTypeIds As String
            Get
                Return GoType.Id
            End Get
        End Property

        Public Overloads Shared ReadOnly Property Id As String
            Get
                Return "go.lastmove"
            End Get
        End Property

        Public Overrides ReadOnly Property TypeId As String
            Get
                Return Id
            End Get
        End Property

        Public Overrides ReadOnly Property ImageKeys As String
            Get
                Return "lastmove"
            End Get
        End Property


        Public Class action_oneparam
            Inherits ElementResolverAction

            Public Sub New(ByVal attributes As ResolverActionAttributes)
                MyBase.New("a1", attributes, GoType.Id, StringType.Id)
            End Sub

            Public Overrides Function CanHandle(resolver As IElementResolver, scope As Scope, context As ElementContext, accessor As ElementAccessor) As Boolean
                If accessor.Has1Params Then
                    Return True
                End If
                Return False
            End Function

            Public Overrides Function Execute(resolver As IElementResolver, scope As Scope, context As ElementContext, accessor As ElementAccessor) As Object
                If Not accessor.IsFirst Then
                    ' As with the other Go-subject actions, the previous link is recognised by its
                    ' method id rather than by its result type.
                    If accessor.prev.method = GoResolver.Id Then
                        If accessor.Has1Params AndAlso accessor.param1 IsNot Nothing Then
                            Dim param1 As String = (ScriptUtils.UndoubleQuotes(accessor.param1)).ToUpper
                            ' Only text containing a comma is handled, so a single move with no
                            ' separator leaves the accessor unresolved. Example: AB,CD,EF keeps
                            ' the part after the last comma, EF.
                            If param1.Contains(",") Then
                                param1 = param1.Substring(param1.LastIndexOf(",") + 1)
                                ' Spaces around the last move are trimmed before validation; a
                                ' trailing comma leaves empty text here, and the accessor resolves
                                ' only if IsValidMoveSTR accepts it.
                                param1 = Trim(param1).Trim
                                If BoardInfo.IsValidMoveSTR(param1) Then
                                    accessor.result = StringType.Result(param1)
                                    accessor.resolved = True
                                End If
                            End If
                        End If
                    End If
                End If
                Return accessor.result
            End Function
        End Class
    End Class

End Namespace
