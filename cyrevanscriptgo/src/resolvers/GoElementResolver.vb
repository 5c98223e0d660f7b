' Script resolvers for a Go board: each concrete resolver is exported through MEF as an
' IElementResolver, declares its name, Id and subject and result type ids, and registers its
' actions in InitializeMetadata. Each action's CanHandle tests the parameter count on the
' ElementAccessor, and its Execute reads the previous element's result from that accessor and
' writes result and resolved back to it. The GoBotType resolvers take a BoardInfo from the
' previous result, act on it (save its image, mark moves, play moves) and pass the same result on,
' so script calls can be chained on one board. The GoType resolvers need the previous element to
' come from GoResolver and return a comma-separated move string as a StringType result.
Imports System.Text
Imports System.ComponentModel.Composition
Imports System.Resources
Imports System.Windows.Automation
Imports cyrevan.script.common
Imports cyrevan.script.go.utils

Namespace resolvers
  ''' <summary>
  ''' Shared base for the Go resolvers; its only addition is to point resource lookups at this
  ''' assembly's My.Resources, so every subclass reads the same resource set.
  ''' </summary>
  Public MustInherit Class AbstractGoElementResolver
    Inherits AbstractElementResolver

    Public Overrides ReadOnly Property GetResourceManager() As ResourceManager
      Get
        Return My.Resources.ResourceManager
      End Get
    End Property
  End Class

  ''' <summary>
  ''' The Export attribute lets a MEF composition container find this class as an IElementResolver
  ''' without it being registered by hand.
  ''' </summary>
  <Export(GetType(IElementResolver))>
  Public Class SaveBoardBWGImageResolver
    Inherits AbstractGoElementResolver

    ''' <summary>
    ''' The attributes set here match the one passed to each action in InitializeMetadata.
    ''' </summary>
    Sub New()
      m_attributes = ResolverActionAttributes.execute
    End Sub

    ''' <summary>
    ''' Registers one action per supported call shape: "a1" for one parameter, "a2" for two, both
    ''' taking and returning GoBotType.
    ''' </summary>
    Protected Overrides Sub InitializeMetadata()
      Dim action1 As New action_oneparam(ResolverActionAttributes.execute)
      Me._actions.Add(action1)
      Dim action2 As New action_twoparam(ResolverActionAttributes.execute)
      Me._actions.Add(action2)

    End Sub


    Public Overrides ReadOnly Property Name() As String
      Get
        Return "SaveBoardBWGImage"
      End Get
    End Property

    Public Overrides ReadOnly Property ResultTypeIds() As String
      Get
        Return GoBotType.Id
      End Get
    End Property

    Public Overrides ReadOnly Property SubjectTypeIds() As String
      Get
        Return GoBotType.Id
      End Get
    End Property

    Public Shared ReadOnly Property Id() As String
      Get
        Return "go.saveboardbwgimage"
      End Get
    End Property

    Public Overrides ReadOnly Property TypeId() As String
      Get
        Return Id
      End Get
    End Property

    ''' <summary>
    ''' Handles the one-parameter form (file path), but its Execute also carries the two-parameter
    ''' branch with a mark mode.
    ''' </summary>
    Public Class action_oneparam
      Inherits ElementResolverAction

      Sub New(ByVal attributes As ResolverActionAttributes)
        MyBase.New("a1", attributes, GoBotType.Id, GoBotType.Id)
      End Sub

      Public Overrides Function CanHandle(ByVal resolver As IElementResolver, ByVal scope As Scope, ByVal context As ElementContext, _
        ByVal accessor As ElementAccessor) As Boolean
        If accessor.Has1Params Then
          Return True
        End If
        Return False
      End Function
      Public Overrides Function Execute(ByVal resolver As IElementResolver, ByVal scope As Scope, ByVal context As ElementContext, _
              ByVal accessor As ElementAccessor) As Object
        ' A first element has no previous result to take a board from, so nothing happens and the
        ' unchanged accessor.result is returned.
        If Not accessor.IsFirst Then
          If accessor.Has1Params Then
            Dim filePath As String = ScriptUtils.UndoubleQuotes(accessor.param1)
            Dim board As BoardInfo = CType(accessor.prev.result.Obj, BoardInfo)

            ' With no image bytes captured, no file is written, yet the call still counts as
            ' resolved and passes the board on.
            If board.BoardBWGRImageBytes IsNot Nothing Then
              ' The image bytes are laid out for the board rectangle's width and height, so those
              ' two values must match the byte array for BitmapFromBytes.
              Dim boardRect As Rectangle = board.BoardRectangle
              Dim image As Bitmap = BitmapUtils.BitmapFromBytes(boardRect.Width, boardRect.Height, board.BoardBWGRImageBytes)
              image.Save(filePath)
              image.Dispose()
            End If

            ' The previous result is passed through unchanged, so a following call in the chain
            ' works on the same board.
            accessor.result = accessor.prev.result
            accessor.resolved = True
          ElseIf accessor.Has2Params Then
            Dim markMode As String = ScriptUtils.UndoubleQuotes(accessor.param1)
            Dim filePath As String = ScriptUtils.UndoubleQuotes(accessor.param2)
            Dim board As BoardInfo = accessor.prev.result.Obj

            If board.BoardBWGRImageBytes IsNot Nothing Then
              Dim boardRect As Rectangle = board.BoardRectangle
              ' Marks are drawn into a copy so the board's own BoardBWGRImageBytes stay unmarked
              ' for later saves or other resolvers.
              Dim bytes(board.BoardBWGRImageBytes.Length - 1) As Byte
              Array.Copy(board.BoardBWGRImageBytes, bytes, bytes.Length)

              Select Case markMode
                Case "markCenters"
                  If board.BoardPointInfos IsNot Nothing Then

                    For Each pointInfo As BoardPointInfo In board.BoardPointInfos
                      ' Four bytes per pixel, row-major: on a board 400 pixels wide, a point at cX
                      ' 10, cY 2 gives (2 * 400 + 10) * 4 = 3240, so bytes 3240 to 3242 are
                      ' written and the fourth byte of that pixel is left as it was.
                      Dim position As Integer = (pointInfo.cY * boardRect.Width + pointInfo.cX) * 4
                      bytes(position) = 0
                      bytes(position + 1) = 0
                      bytes(position + 2) = 255
                    Next
                  End If
                ' Any other mark mode saves the copied image with no marks.
                Case Else
              End Select
              Dim image As Bitmap = BitmapUtils.BitmapFromBytes(boardRect.Width, boardRect.Height, bytes)
              image.Save(filePath)
              image.Dispose()
            End If
            accessor.result = accessor.prev.result
            accessor.resolved = True
          End If
        End If
        Return accessor.result
      End Function
    End Class

    ''' <summary>
    ''' Handles the two-parameter form; its Execute body is the same as action_oneparam's, so both
    ''' forms behave alike whichever action runs.
    ''' </summary>
    Public Class action_twoparam
      Inherits ElementResolverAction
      Sub New(ByVal attributes As ResolverActionAttributes)
        MyBase.New("a2", attributes, GoBotType.Id, GoBotType.Id)
      End Sub

      Public Overrides Function CanHandle(ByVal resolver As IElementResolver, ByVal scope As Scope, ByVal context As ElementContext, _
              ByVal accessor As ElementAccessor) As Boolean
        If accessor.Has2Params Then
          Return True
        End If
        Return False
      End Function
      Public Overrides Function Execute(ByVal resolver As IElementResolver, ByVal scope As Scope, ByVal context As ElementContext, _
                ByVal accessor As ElementAccessor) As Object
        ' Same precondition as above: without a previous element there is no board, and nothing is
        ' saved.
        If Not accessor.IsFirst Then
          If accessor.Has1Params Then
            Dim filePath As String = ScriptUtils.UndoubleQuotes(accessor.param1)
            Dim board As BoardInfo = CType(accessor.prev.result.Obj, BoardInfo)

            If board.BoardBWGRImageBytes IsNot Nothing Then
              Dim boardRect As Rectangle = board.BoardRectangle
              Dim image As Bitmap = BitmapUtils.BitmapFromBytes(boardRect.Width, boardRect.Height, board.BoardBWGRImageBytes)
              image.Save(filePath)
              image.Dispose()
            End If

            accessor.result = accessor.prev.result
            accessor.resolved = True
          ElseIf accessor.Has2Params Then
            Dim markMode As String = ScriptUtils.UndoubleQuotes(accessor.param1)
            Dim filePath As String = ScriptUtils.UndoubleQuotes(accessor.param2)
            Dim board As BoardInfo = accessor.prev.result.Obj

            If board.BoardBWGRImageBytes IsNot Nothing Then
              Dim boardRect As Rectangle = board.BoardRectangle
              Dim bytes(board.BoardBWGRImageBytes.Length - 1) As Byte
              Array.Copy(board.BoardBWGRImageBytes, bytes, bytes.Length)

              Select Case markMode
                Case "markCenters"
                  If board.BoardPointInfos IsNot Nothing Then

                    For Each pointInfo As BoardPointInfo In board.BoardPointInfos
                      Dim position As Integer = (pointInfo.cY * boardRect.Width + pointInfo.cX) * 4
                      bytes(position) = 0
                      bytes(position + 1) = 0
                      bytes(position + 2) = 255
                    Next
                  End If
                Case Else
              End Select
              Dim image As Bitmap = BitmapUtils.BitmapFromBytes(boardRect.Width, boardRect.Height, bytes)
              image.Save(filePath)
              image.Dispose()
            End If
            accessor.result = accessor.prev.result
            accessor.resolved = True
          End If
        End If
        Return accessor.result
      End Function
    End Class

  End Class

  ''' <summary>
  ''' Returns one move, picked by its 1-based number, from a comma-separated move list given as the
  ''' first parameter.
  ''' </summary>
  <Export(GetType(IElementResolver))>
  Public Class GetMoveByNoResolver
    Inherits AbstractGoElementResolver

    ''' <summary>
    ''' The assert_get attribute is set both here and on the single action registered below.
    ''' </summary>
    Sub New()
      m_attributes = ResolverActionAttributes.assert_get
    End Sub

    Protected Overrides Sub InitializeMetadata()
      Dim action1 As New action_twoparam(ResolverActionAttributes.assert_get)
      Me._actions.Add(action1)
    End Sub

    Public Overrides ReadOnly Property Name() As String
      Get
        Return "GetMoveByNo"
      End Get
    End Property

    Public Overrides ReadOnly Property ResultTypeIds() As String
      Get
        Return StringType.Id
      End Get
    End Property

    Public Overrides ReadOnly Property SubjectTypeIds() As String
      Get
        Return GoType.Id
      End Get
    End Property

    Public Shared ReadOnly Property Id() As String
      Get
        Return "go.getmovebyno"
      End Get
    End Property

    Public Overrides ReadOnly Property TypeId() As String
      Get
        Return Id
      End Get
    End Property

    Public Class action_twoparam
      Inherits ElementResolverAction

      Sub New(ByVal attributes As ResolverActionAttributes)
        MyBase.New("a2", attributes, GoType.Id, StringType.Id)
      End Sub

      Public Overrides Function CanHandle(ByVal resolver As IElementResolver, ByVal scope As Scope, ByVal context As ElementContext, _
        ByVal accessor As ElementAccessor) As Boolean
        If accessor.Has2Params Then
          Return True
        End If
        Return False
      End Function
      Public Overrides Function Execute(ByVal resolver As IElementResolver, ByVal scope As Scope, ByVal context As ElementContext, _
                ByVal accessor As ElementAccessor) As Object
        ' Only runs when the previous element was resolved by GoResolver; otherwise the accessor
        ' stays unresolved.
        If Not accessor.IsFirst AndAlso accessor.prev.method = GoResolver.Id Then
          If accessor.Has2Params Then
            Dim moves As String = ScriptUtils.UndoubleQuotes(accessor.param1)
            ' Trimming leading and trailing commas keeps a list such as ",D4,Q16," from counting
            ' an empty move at either end; "D4,Q16" is what gets counted and validated.
            If Not String.IsNullOrEmpty(moves) Then moves = moves.Trim(","c)
            Dim moveNoStr As String = ScriptUtils.UndoubleQuotes(accessor.param2)
            Dim moveNo As Integer = 0
            ' The count is taken before the number is parsed, so the range check below compares
            ' against the trimmed list.
            Dim movesCount = BoardInfo.GetMovesCount(moves)
            ' Text that is not a whole number leaves moveNo at 0, which the range check below
            ' rejects.
            Integer.TryParse(moveNoStr, moveNo)
            ' With "D4,Q16,C3", move numbers 1 to 3 pass; 0, 4 or a negative number fail, and the
            ' accessor is left unresolved with its old result.
            If moveNo > 0 AndAlso moveNo <= movesCount AndAlso BoardInfo.IsValidMoveSTR(moves) Then
              Dim result As String = BoardInfo.GetMoves(moves, moveNo, 1)
              ' The extracted move is checked again, so a result that is not a valid move string
              ' leaves the accessor unresolved rather than returning it.
              If BoardInfo.IsValidMoveSTR(result) Then
                accessor.result = StringType.Result(result)
                accessor.resolved = True
              End If
            End If

          End If
        End If
        Return accessor.result
      End Function
    End Class

  End Class

  ''' <summary>
  ''' Marks moves on the board from the previous result and then passes that same result on; with a
  ''' second parameter only the move at that number is marked.
  ''' </summary>
  <Export(GetType(IElementResolver))>
  Public Class MarkMoveResolver
    Inherits AbstractGoElementResolver

    Sub New()
      m_attributes = ResolverActionAttributes.assert_get
    End Sub

    Protected Overrides Sub InitializeMetadata()
      Dim action1 As New action_oneparam(ResolverActionAttributes.assert_get)
      Me._actions.Add(action1)
      Dim action2 As New action_twoparam(ResolverActionAttributes.assert_get)
      Me._actions.Add(action2)

    End Sub

    Public Overrides ReadOnly Property Name() As String
      Get
        Return "MarkMove"
      End Get
    End Property

    Public Overrides ReadOnly Property ResultTypeIds() As String
      Get
        Return GoBotType.Id
      End Get
    End Property

    Public Overrides ReadOnly Property SubjectTypeIds() As String
      Get
        Return GoBotType.Id
      End Get
    End Property

    Public Shared ReadOnly Property Id() As String
      Get
        Return "go.markmove"
      End Get
    End Property

    Public Overrides ReadOnly Property TypeId() As String
      Get
        Return Id
      End Get
    End Property

    Public Class action_oneparam
      Inherits ElementResolverAction

      Sub New(ByVal attributes As ResolverActionAttributes)
        MyBase.New("a1", attributes, GoBotType.Id, GoBotType.Id)
      End Sub

      Public Overrides Function CanHandle(ByVal resolver As IElementResolver, ByVal scope As Scope, ByVal context As ElementContext, _
              ByVal accessor As ElementAccessor) As Boolean
        If accessor.Has1Params Then
          Return True
        End If
        Return False
      End Function
      Public Overrides Function Execute(ByVal resolver As IElementResolver, ByVal scope As Scope, ByVal context As ElementContext, _
                ByVal accessor As ElementAccessor) As Object
        ' Expects the previous element to hold a BoardInfo; this Execute has no IsFirst test, so
        ' it relies on a previous result being present.
        If accessor.Has1Params Then
          Dim board As BoardInfo = accessor.prev.result.Obj

          Dim moves As String = ScriptUtils.UndoubleQuotes(accessor.param1)
          If Not String.IsNullOrEmpty(moves) Then moves = moves.Trim(","c)
          Try
            ' An invalid move string marks nothing but still resolves, passing the board on
            ' unchanged.
            If BoardInfo.IsValidMoveSTR(moves) Then GoUtils.MarkMove(board, moves)
            accessor.result = accessor.prev.result
            accessor.resolved = True
          Catch ex As ElementNotAvailableException
            accessor.resolved = False
          End Try
        ElseIf accessor.Has2Params Then

          Dim board As BoardInfo = accessor.prev.result.Obj

          Dim moves As String = ScriptUtils.UndoubleQuotes(accessor.param1)
          If Not String.IsNullOrEmpty(moves) Then moves = moves.Trim(","c)
          Dim moveNoStr As String = ScriptUtils.UndoubleQuotes(accessor.param2)
          Dim moveNo As Integer = 0
          ' As in GetMoveByNo, moveNo must fall between 1 and the move count; text that is not a
          ' whole number parses to 0 and fails the check.
          Dim movesCount = BoardInfo.GetMovesCount(moves)
          Integer.TryParse(moveNoStr, moveNo)
          ' Out of range or invalid input sets neither result nor resolved, so the accessor keeps
          ' whatever state it had.
          If moveNo > 0 AndAlso moveNo <= movesCount AndAlso BoardInfo.IsValidMoveSTR(moves) Then
            ' The full list is replaced by just the selected move, so only that one move is
            ' marked.
            moves = BoardInfo.GetMoves(moves, moveNo, 1)
            Try
              If BoardInfo.IsValidMoveSTR(moves) Then GoUtils.MarkMove(board, moves)
              accessor.result = accessor.prev.result
              accessor.resolved = True
            Catch ex As ElementNotAvailableException
              accessor.resolved = False
            End Try
          End If
        End If
        Return accessor.result
      End Function
    End Class

    ''' <summary>
    ''' Two-parameter action whose Execute repeats action_oneparam's, including its one-parameter
    ''' branch.
    ''' </summary>
    Public Class action_twoparam
      Inherits ElementResolverAction
      Sub New(ByVal attributes As ResolverActionAttributes)
        MyBase.New("a2", attributes, GoBotType.Id, GoBotType.Id)
      End Sub

      Public Overrides Function CanHandle(ByVal resolver As IElementResolver, ByVal scope As Scope, ByVal context As ElementContext, _
              ByVal accessor As ElementAccessor) As Boolean
        If accessor.Has2Params Then
          Return True
        End If
        Return False
      End Function
      Public Overrides Function Execute(ByVal resolver As IElementResolver, ByVal scope As Scope, ByVal context As ElementContext, _
                ByVal accessor As ElementAccessor) As Object
        If accessor.Has1Params Then
          Dim board As BoardInfo = accessor.prev.result.Obj

          Dim moves As String = ScriptUtils.UndoubleQuotes(accessor.param1)
          If Not String.IsNullOrEmpty(moves) Then moves = moves.Trim(","c)
          Try
            If BoardInfo.IsValidMoveSTR(moves) Then GoUtils.MarkMove(board, moves)
            accessor.result = accessor.prev.result
            accessor.resolved = True
          Catch ex As ElementNotAvailableException
            accessor.resolved = False
          End Try
        ElseIf accessor.Has2Params Then
          Dim board As BoardInfo = accessor.prev.result.Obj

          Dim moves As String = ScriptUtils.UndoubleQuotes(accessor.param1)
          If Not String.IsNullOrEmpty(moves) Then moves = moves.Trim(","c)
          Dim moveNoStr As String = ScriptUtils.UndoubleQuotes(accessor.param2)
          Dim moveNo As Integer = 0
          Dim movesCount = BoardInfo.GetMovesCount(moves)
          Integer.TryParse(moveNoStr, moveNo)
          If moveNo > 0 AndAlso moveNo <= movesCount AndAlso BoardInfo.IsValidMoveSTR(moves) Then
            moves = BoardInfo.GetMoves(moves, moveNo, 1)
            Try
              If BoardInfo.IsValidMoveSTR(moves) Then GoUtils.MarkMove(board, moves)
              accessor.result = accessor.prev.result
              accessor.resolved = True
            Catch ex As ElementNotAvailableException
              accessor.resolved = False
            End Try
          End If
        End If
        Return accessor.result
      End Function
    End Class

  End Class

  ''' <summary>
  ''' Returns the moves from the first list that do not appear in the second, as a comma-separated
  ''' string.
  ''' </summary>
  <Export(GetType(IElementResolver))>
  Public Class ExtraMovesResolver
    Inherits AbstractGoElementResolver

    ''' <summary>
    ''' Uses the "last" attribute on both the resolver and its only action.
    ''' </summary>
    Sub New()
      m_attributes = ResolverActionAttributes.last
    End Sub

    Protected Overrides Sub InitializeMetadata()
      Dim action As New action_twoparam(ResolverActionAttributes.last)
      Me._actions.Add(action)
    End Sub

    Public Overrides ReadOnly Property Name() As String
      Get
        Return "ExtraMoves"
      End Get
    End Property

    Public Overrides ReadOnly Property ResultTypeIds() As String
      Get
        Return StringType.Id
      End Get
    End Property

    Public Overrides ReadOnly Property SubjectTypeIds() As String
      Get
        Return GoType.Id
      End Get
    End Property

    Public Shared ReadOnly Property Id() As String
      Get
        Return "go.extramoves"
      End Get
    End Property

    Public Overrides ReadOnly Property TypeId() As String
      Get
        Return Id
      End Get
    End Property

    Public Class action_twoparam
      Inherits ElementResolverAction

      Sub New(ByVal attributes As ResolverActionAttributes)
        MyBase.New("a2", attributes, GoType.Id, StringType.Id)
      End Sub

      Public Overrides Function CanHandle(ByVal resolver As IElementResolver, ByVal scope As Scope, ByVal context As ElementContext, _
        ByVal accessor As ElementAccessor) As Boolean
        If accessor.Has2Params Then
          Return True
        End If
        Return False
      End Function
      Public Overrides Function Execute(ByVal resolver As IElementResolver, ByVal scope As Scope, ByVal context As ElementContext, _
                ByVal accessor As ElementAccessor) As Object
        ' Same guard as GetMoveByNo: there must be a previous element, and it must come from
        ' GoResolver.
        If accessor.IsNotFirst AndAlso accessor.prev.method = GoResolver.Id Then
          If accessor.Has2Params Then
            ' Both lists are upper-cased so "d4" and "D4" count as the same move in the comparison
            ' below.
            Dim moves As String = ScriptUtils.UndoubleQuotes(accessor.param1).ToUpper()
            Dim movesRef As String = ScriptUtils.UndoubleQuotes(accessor.param2).ToUpper()
            ' RemoveEmptyEntries drops the empty pieces left by stray or doubled commas, so
            ' ",D4,,Q16," splits into just "D4" and "Q16".
            Dim movesA() As String = moves.Split(New Char() {","c}, StringSplitOptions.RemoveEmptyEntries)
            Dim movesRefA() As String = movesRef.Split(New Char() {","c}, StringSplitOptions.RemoveEmptyEntries)
            Dim sb As New StringBuilder
            ' Each move in the first list is searched for in the whole reference list, so order is
            ' kept and a duplicate in the first list is kept as often as it occurs. For example,
            ' "d4,q16,c3" against "D4,Q16" yields "C3".
            For Each moveA As String In movesA
              Dim found As Boolean = False
              For Each movereff As String In movesRefA
                If moveA = movereff Then
                  found = True
                  Exit For
                End If
              Next
              If Not found Then
                sb.Append(moveA).Append(",")
              End If
            Next
            ' The trailing comma added after each kept move is trimmed; if every move was found,
            ' the result is an empty string and the call still resolves.
            accessor.result = StringType.Result(sb.ToString.TrimEnd(","c))
            accessor.resolved = True
          End If
        End If
        Return accessor.result
      End Function
    End Class

  End Class

  ''' <summary>
  ''' Plays on the live board only the moves from the given list that the board does not already
  ''' show, then passes the previous result on.
  ''' </summary>
  <Export(GetType(IElementResolver))>
  Public Class PlayMoveDiffResolver
    Inherits AbstractGoElementResolver

    Sub New()
      m_attributes = ResolverActionAttributes.execute
    End Sub

    Protected Overrides Sub InitializeMetadata()
      Dim action As New action_oneparam(ResolverActionAttributes.execute)
      Me._actions.Add(action)
    End Sub

    Public Overrides ReadOnly Property Name() As String
      Get
        Return "PlayDiffMove"
      End Get
    End Property

    Public Overrides ReadOnly Property ResultTypeIds() As String
      Get
        Return GoBotType.Id
      End Get
    End Property

    Public Overrides ReadOnly Property SubjectTypeIds() As String
      Get
        Return GoBotType.Id
      End Get
    End Property

    Public Shared ReadOnly Property Id() As String
      Get
        Return "go.playdiffmove"
      End Get
    End Property

    Public Overrides ReadOnly Property TypeId() As String
      Get
        Return Id
      End Get
    End Property

    Public Class action_oneparam
      Inherits ElementResolverAction

      Sub New(ByVal attributes As ResolverActionAttributes)
        MyBase.New("a1", attributes, GoBotType.Id, GoBotType.Id)
      End Sub

      Public Overrides Function CanHandle(ByVal resolver As IElementResolver, ByVal scope As Scope, ByVal context As ElementContext, _
              ByVal accessor As ElementAccessor) As Boolean
        If accessor.Has1Params Then
          Return True
        End If
        Return False
      End Function
      Public Overrides Function Execute(ByVal resolver As IElementResolver, ByVal scope As Scope, ByVal context As ElementContext, _
                ByVal accessor As ElementAccessor) As Object
        If accessor.Has1Params Then
          Dim board As BoardInfo = CType(accessor.prev.result.Obj, BoardInfo)
          ' The board is re-read first, so AllMovesStr reflects the application's current position
          ' and not the state captured earlier in the chain. A board with no stones gives "".
          board = GoUtils.RefreshGoBoard(board)
          ' A Nothing AllMovesStr is turned into an empty string before it is compared with the
          ' requested moves.
          Dim movesStr As String = If(board.AllMovesStr, String.Empty)
          Dim moves As String = ScriptUtils.UndoubleQuotes(accessor.param1)
          ' Leading and trailing commas are trimmed here, in the same way as in the other
          ' resolvers, before the list is validated.
          If Not String.IsNullOrEmpty(moves) Then moves = moves.Trim(","c)
          Try
            If BoardInfo.IsValidMoveSTR(moves) Then
              ' The requested moves and the board's current moves go to BoardInfo.DiffMoves;
              ' GoUtils.PlayMove is called only when that returns a non-empty string, so an
              ' up-to-date board plays nothing.
              Dim diffMoves = BoardInfo.DiffMoves(moves, movesStr)
              If Not String.IsNullOrEmpty(diffMoves) Then GoUtils.PlayMove(board, diffMoves)
            End If
            ' The previous result is passed on, not the refreshed board, so the chain keeps the
            ' same result object.
            accessor.result = accessor.prev.result
            accessor.resolved = True
          Catch ex As ElementNotAvailableException
            accessor.result = accessor.prev.result
            accessor.resolved = False
          End Try
        End If
        Return accessor.result
      End Function
    End Class

  End Class

End Namespace
