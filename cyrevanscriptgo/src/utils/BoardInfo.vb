' Describes a Go board captured from another window's UI and converts its stones and recorded
' steps to and from comma-separated move strings such as "BQ16,WD4". Screen-capture data, lines,
' colours and template bitmaps are held in public fields that other code fills in; the methods
' here only read the board grid and step lists. The grid is BoardPointInfos, 361 points in
' row-major order from the top-left (A19) to the bottom-right (T1), and MoveIndex2Str and
' Str2MoveIndex convert between that index and a coordinate. The shared string helpers
' (IsValidMoveSTR, IsOrderlyMoveSTR, GetBlackMoves, GetWhiteMoves, GetMoves, GetMovesCount,
' DiffMoves) all first uppercase the text and trim outer commas and spaces, so they accept the
' strings the instance properties produce. Step history is split into BaselineSteps and
' NormalSteps, and LastStepNumber, SetLastStepNumber and LatestMovesSince must agree on how
' NormalStepsStartNumber offsets them.
Imports System.Windows.Automation
Imports System.Drawing
Imports cyrevan.utils.imaging
Imports cyrevan.utils.winapi
Imports cyrevan.utils.extensions

Namespace utils
    ''' <summary>
    ''' data class
    ''' </summary>
    ''' <remarks></remarks>
    Public Class BoardInfo
        ''' <summary>
        ''' Shared, so a single setting applies to every BoardInfo instance at once.
        ''' </summary>
        Public Shared DebugMode As Boolean = True


        ''' <summary>
        ''' Does nothing: every field starts from its initialiser, and callers fill in the element,
        ''' images and grid afterwards.
        ''' </summary>
        Public Sub New()

        End Sub

        ''' <summary>
        ''' The automation element whose bounding rectangle is the origin for BoardRectangle and
        ''' CrossingsRectangle; BoardBoundingRectangle adds that origin back.
        ''' </summary>
        Public Element As AutomationElement
        Public ElementProcessName As String = String.Empty
        Public ElementBoundingRectangle As Rectangle = Rectangle.Empty
        Public IsBoundsChanged As Boolean = True
        Public WindowElement As AutomationElement
        ''' <summary>
        ''' IntPtr.Zero means no window handle is known yet, and HasWindowHandle tests exactly that.
        ''' </summary>
        Public WindowElementHandle As IntPtr = IntPtr.Zero
        Public ReadOnly Property HasWindowHandle() As Boolean
            Get
                Return WindowElementHandle <> IntPtr.Zero
            End Get
        End Property

        ''' <summary>
        ''' Offsets BoardRectangle, which is relative to the element, by the element's origin.
        ''' Example: ElementBoundingRectangle at (100,50) and BoardRectangle (10,20,300,300) give
        ''' (110,70,300,300); the size is copied unchanged.
        ''' </summary>
        Public Function BoardBoundingRectangle() As Rectangle
            Return New Rectangle(ElementBoundingRectangle.X + BoardRectangle.Left, ElementBoundingRectangle.Y + BoardRectangle.Top, BoardRectangle.Width, BoardRectangle.Height)
        End Function

        ''' <summary>
        ''' Created with the instance, so it is an empty list rather than Nothing until a caller
        ''' replaces it.
        ''' </summary>
        Public Patterns As New List(Of BoardPattern)

        Public BoardRegion As Rectangle = Rectangle.Empty
        Public BoardRectangle As Rectangle = Rectangle.Empty ' relavent to Element
        ''' <summary>
        ''' The rectangle for the pattern of board line crossings.
        ''' think: BoardRectangle - border/gridsouter line half-width
        ''' </summary>
        ''' <remarks>rect.X, rect.Y, rect.X + rect.Width, rect.Y + rect.Height</remarks>
        Public CrossingsRectangle As Rectangle = Rectangle.Empty ' relavent to Element

        ' refresh per board element bounding change
        Public HoriLines As IEnumerable(Of cyrevan.ocr.Line) = Nothing
        Public VertLines As IEnumerable(Of cyrevan.ocr.Line) = Nothing

        ''' <summary>
        ''' These default to 19, but the move-string helpers below hard-code 19 columns and rows
        ''' (361 points) and do not read these counts.
        ''' </summary>
        Public HorizontalLinesCount As Integer = 19
        Public VerticalLinesCount As Integer = 19
        Public HorizontalLinesSpacing As Double
        Public VerticalLinesSpacing As Double
        Public BoardBackgroundColor As Color = Color.Empty
        Public WhiteColor As Color = Color.Empty
        Public Shared ReadOnly HorizontalLetters() As Char = "ABCDEFGHJKLMNOPQRST".ToCharArray
        ''' <summary>
        ''' Each move entry starts with one of these markers, e.g. "BQ16" or "WD4"; the string
        ''' helpers uppercase their input before comparing against them.
        ''' </summary>
        Public Shared ReadOnly BlackMarker As Char = "B"c
        Public Shared ReadOnly WhiteMarker As Char = "W"c
        Public DarkGreenValue As Byte ' 0 - 255
        Public BrightGreenValue As Byte ' 0 - 255, ex.79 for #004f00
        Public DarkBlueValue As Byte ' 0 - 255, ex.74 for #004a4a
        Public BrightBlueValue As Byte ' 0 - 255, ex.75 for #004b4b

        Public StoneWidth As Integer = 0
        Public StoneHeight As Integer = 0
        Public StoneNWOff As Integer = 0

        Public BoardImage As Bitmap = Nothing
        Public BoardBWImage As Bitmap = Nothing
        ' image after black-and-white with white node masked
        Public BoardBWGImage As Bitmap = Nothing
        Public BoardPosterizedImage As Bitmap = Nothing

        Public CrossImage As Bitmap = Nothing
        Public HeavyCrossImage As Bitmap = Nothing
        Public LeftTopAngleImage As Bitmap = Nothing
        Public RightTopAngleImage As Bitmap = Nothing
        Public LeftBottomAngleImage As Bitmap = Nothing
        Public RightBottomAngleImage As Bitmap = Nothing
        Public LeftBorderImage As Bitmap = Nothing
        Public TopBorderImage As Bitmap = Nothing
        Public RightBorderImage As Bitmap = Nothing
        Public BottomBorderImage As Bitmap = Nothing

        Public BlackStoneImage As Bitmap = Nothing
        Public WhiteStoneImage As Bitmap = Nothing
        Public CurrentBlackStoneImage As Bitmap = Nothing
        Public CurrentWhiteStoneImage As Bitmap = Nothing

        Public BoardImageBytes As Byte()
        Public BoardBWImageBytes As Byte()
        ' image after black-and-white with white node masked
        Public BoardBWGRImageBytes As Byte()
        Public BoardPosterizedImageBytes As Byte()

        Public CrossImageBytes As Byte()
        Public HeavyCrossImageBytes As Byte()
        Public LeftTopAngleImageBytes As Byte()
        Public RightTopAngleImageBytes As Byte()
        Public LeftBottomAngleImageBytes As Byte()
        Public RightBottomAngleImageBytes As Byte()
        Public LeftBorderImageBytes As Byte()
        Public TopBorderImageBytes As Byte()
        Public RightBorderImageBytes As Byte()
        Public BottomBorderImageBytes As Byte()

        Public BlackStoneImageBytes As Byte()
        Public WhiteStoneImageBytes As Byte()
        Public CurrentBlackStoneImageBytes As Byte()
        Public CurrentWhiteStoneImageBytes As Byte()


        ''' <summary>
        ''' Returns the entries of moves1 that do not appear in moves2. When those entries do not
        ''' alternate in colour, the result is rebuilt as the longest alternating tail that ends
        ''' with the last differing entry's colour. Entries are compared as exact text after
        ''' splitting, so "BA1" and " BA1" or "ba1" count as different moves.
        ''' </summary>
        Public Shared Function DiffMoves(moves1 As String, moves2 As String) As String
            Dim ms1 = moves1.Split(",")
            Dim ms2 = moves2.Split(",")
            Dim sb As New System.Text.StringBuilder
            Dim bAppended As Boolean = False
            For Each m In ms1
                ' Linear Contains over the array; a duplicate entry in moves1 that is missing from
                ' moves2 is added once for each time it appears.
                If Not ms2.Contains(m) Then ' in ms1, but not in ms2
                    If bAppended Then
                        sb.Append(",").Append(m)
                    Else
                        sb.Append(m)
                    End If
                    bAppended = True
                End If
            Next
            Dim sDiffSTR As String = sb.ToString()
            ' Every entry of moves1 also appears in moves2, including when both strings are
            ' identical.
            If String.IsNullOrEmpty(sDiffSTR) Then Return String.Empty
            ' An already alternating diff such as "BA1,WB2,BC3" is returned unchanged.
            If Not IsOrderlyMoveSTR(sDiffSTR) Then
                ' obtain orderly sDiffSTR
                Dim ms As String() = sDiffSTR.Split(",")
                ' The last differing entry fixes which colour the rebuilt sequence must end with.
                Dim sCurrent As String = ms.Last
                ' Split into per-colour lists, each keeping the original relative order; these
                ' helpers also normalise case and remove spaces after the marker.
                Dim moves1Black As String = GetBlackMoves(sDiffSTR)
                Dim moves1White As String = GetWhiteMoves(sDiffSTR)
                Dim ms1BlackArr As String() = moves1Black.Split(",")
                Dim bc As Integer = ms1BlackArr.Length
                Dim ms1WhiteArr As String() = moves1White.Split(",")
                Dim wc As Integer = ms1WhiteArr.Length
                Dim ls As New List(Of String)
                Dim bi As Integer = bc - 1
                Dim wi As Integer = wc - 1
                ' Pairs are taken from the newest end. Example: diff "BA1,BB2,WC3,BD4" is not
                ' orderly; black = BA1,BB2,BD4 and white = WC3, so BD4 and WC3 are added, then one
                ' extra black BB2, giving "BB2,WC3,BD4" after reversing. BA1 is dropped.
                If sCurrent.StartsWith(BlackMarker) Then
                    Do While (wi > -1 AndAlso bi > -1)
                        ls.Add(ms1BlackArr(bi))
                        bi -= 1
                        ls.Add(ms1WhiteArr(wi))
                        wi -= 1
                    Loop
                    ' One more move of the ending colour fits before the earliest kept move of the
                    ' other colour, so the sequence still alternates.
                    If bi > -1 Then
                        ls.Add(ms1BlackArr(bi))
                        bi -= 1
                    End If
                ElseIf sCurrent.StartsWith(WhiteMarker) Then
                    Do While (wi > -1 AndAlso bi > -1)
                        ls.Add(ms1WhiteArr(wi))
                        wi -= 1
                        ls.Add(ms1BlackArr(bi))
                        bi -= 1
                    Loop
                    If wi > -1 Then
                        ls.Add(ms1WhiteArr(wi))
                        wi -= 1
                    End If
                End If
                If ls.Count > 0 Then
                    Dim sb1 As New System.Text.StringBuilder
                    bAppended = False
                    ' The list was filled newest-first, so it is reversed to restore oldest-first
                    ' order.
                    ls.Reverse()
                    For Each m In ls
                        If bAppended Then
                            sb1.Append(",")
                        Else
                            bAppended = True
                        End If
                        sb1.Append(m)
                    Next
                    Return sb1.ToString
                Else
                    Return String.Empty
                End If
            Else
                Return sDiffSTR
            End If
        End Function

        ''' <summary>
        ''' Builds a plausible move order from the stones on the board, because the board itself
        ''' records no order. Stones are taken alternately black, white, black… in board-index
        ''' order, any surplus of one colour follows, and the current move is always placed last.
        ''' Returns Nothing when the grid is missing or holds no stones.
        ''' </summary>
        Public ReadOnly Property AllMovesStr() As String
            Get
                ' Leaving the current move out here lets it be appended at the very end below,
                ' regardless of its colour.
                If BoardPointInfos Is Nothing Then Return Nothing
                ' retrieve moves from board that has both black/white moves but doesn't have order entry
                Dim normalMoves As New List(Of BoardPointInfo)
                For Each bpi In BoardPointInfos
                    If bpi.State = BoardPointStateShapes.Black OrElse bpi.State = BoardPointStateShapes.White Then
                        If bpi.Index <> Me.CurrentMoveIndex Then
                            normalMoves.Add(bpi)
                        End If
                    End If
                Next
                Dim ls As New List(Of BoardPointInfo)
                ' re-calculate the move list
                ' add current move and all black
                ' black stones go first
                Dim bHasMoreStones As Boolean = True
                Dim bBlack As Boolean = True
                ' Each pass takes the first remaining stone of the colour wanted and flips the
                ' colour. The loop ends at the first pass that finds none. Example: black at
                ' indices 0, 5 and 20 with white at 3 gives B0, W3, B5, then stops because no
                ' white is left.
                Do While bHasMoreStones
                    bHasMoreStones = False
                    If bBlack Then
                        For Each bpi In normalMoves
                            If bpi.State = BoardPointStateShapes.Black Then
                                ls.Add(bpi)
                                ' Exit For runs straight after Remove, so the For Each never moves
                                ' on over the list it just changed and does not throw.
                                normalMoves.Remove(bpi)
                                bHasMoreStones = True
                                bBlack = False
                                Exit For
                            End If
                        Next
                    Else
                        For Each bpi In normalMoves
                            If bpi.State = BoardPointStateShapes.White Then
                                ls.Add(bpi)
                                normalMoves.Remove(bpi)
                                bHasMoreStones = True
                                bBlack = True
                                Exit For
                            End If
                        Next
                    End If
                Loop
                Dim bAppended As Boolean = False
                Dim sb As New System.Text.StringBuilder
                If ls.Count > 0 Then
                    For I As Integer = 0 To ls.Count - 1
                        Dim bpi = ls(I)
                        If bAppended Then
                            sb.Append(",")
                        Else
                            bAppended = True
                        End If
                        If bpi.State = BoardPointStateShapes.Black Then ' not condition
                            sb.Append(BlackMarker)
                        ElseIf bpi.State = BoardPointStateShapes.White Then ' not condition
                            sb.Append(WhiteMarker)
                        End If
                        sb.Append(MoveIndex2Str(bpi.Index))
                    Next
                End If
                ' Whatever the alternation could not place (one colour's surplus) follows in
                ' board-index order. In the example above, black 20 ends up here, giving
                ' "BA19,WD19,BF19,BB18".
                If normalMoves.Count > 0 Then
                    ' add others randomly
                    For I As Integer = 0 To normalMoves.Count - 1
                        Dim bpi = normalMoves(I)
                        If bAppended Then
                            sb.Append(",")
                        Else
                            bAppended = True
                        End If
                        If bpi.State = BoardPointStateShapes.Black Then ' not condition
                            sb.Append(BlackMarker)
                        ElseIf bpi.State = BoardPointStateShapes.White Then ' not condition
                            sb.Append(WhiteMarker)
                        End If
                        sb.Append(MoveIndex2Str(bpi.Index))
                    Next
                End If
                ' add current move
                If Me.CurrentMoveIndex <> -1 Then ' has current move
                    ' Indexes BoardPointInfos by CurrentMoveIndex directly, so list position must
                    ' equal point index. A current move that is no longer a stone is skipped.
                    Dim bpi = BoardPointInfos(Me.CurrentMoveIndex)
                    If bpi.State = BoardPointStateShapes.Black OrElse
                        bpi.State = BoardPointStateShapes.White Then ' not condition
                        If bAppended Then
                            sb.Append(",")
                        End If
                        If bpi.State = BoardPointStateShapes.Black Then ' not condition
                            sb.Append(BlackMarker)
                        ElseIf bpi.State = BoardPointStateShapes.White Then ' not condition
                            sb.Append(WhiteMarker)
                        End If
                        sb.Append(MoveIndex2Str(bpi.Index))
                    End If
                End If
                ' Nothing, rather than an empty string, signals that there are no stones.
                If sb.Length > 0 Then
                    Return sb.ToString
                Else
                    Return Nothing
                End If
            End Get
        End Property

        ''' <summary>
        ''' Same alternating reconstruction as AllMovesStr, except the current move gets no special
        ''' handling and takes its place in board-index order like every other stone.
        ''' </summary>
        Public ReadOnly Property AllStepsStr() As String
            Get
                If BoardPointInfos IsNot Nothing Then
                    ' retrieve moves from board that has both black/white moves but doesn't have order entry
                    Dim bpiList As New List(Of BoardPointInfo)
                    For Each bpi In BoardPointInfos
                        If bpi.State = BoardPointStateShapes.Black Then
                            bpiList.Add(bpi)
                        ElseIf bpi.State = BoardPointStateShapes.White Then
                            bpiList.Add(bpi)
                        End If
                    Next
                    If bpiList.Count > 0 Then
                        Dim ls As New List(Of BoardPointInfo)
                        ' re-calculate the move list
                        ' black stones go first
                        Dim bHasMoreStones As Boolean = True
                        Dim bBlack As Boolean = True
                        Do While bHasMoreStones
                            bHasMoreStones = False
                            If bBlack Then
                                For Each bpi In bpiList
                                    If bpi.State = BoardPointStateShapes.Black Then
                                        ls.Add(bpi)
                                        ' Removing and then leaving the For Each at once keeps the
                                        ' enumerator from reading the changed list.
                                        bpiList.Remove(bpi)
                                        bHasMoreStones = True
                                        bBlack = False
                                        Exit For
                                    End If
                                Next
                            Else
                                For Each bpi In bpiList
                                    If bpi.State = BoardPointStateShapes.White Then
                                        ls.Add(bpi)
                                        bpiList.Remove(bpi)
                                        bHasMoreStones = True
                                        bBlack = True
                                        Exit For
                                    End If
                                Next
                            End If
                        Loop
                        Dim sb As New System.Text.StringBuilder
                        If ls.Count > 0 Then
                            For I As Integer = 0 To ls.Count - 1
                                Dim bpi = ls(I)
                                If I > 0 Then
                                    sb.Append(",")
                                End If
                                If bpi.State = BoardPointStateShapes.Black Then ' not condition
                                    sb.Append(BlackMarker)
                                ElseIf bpi.State = BoardPointStateShapes.White Then ' not condition
                                    sb.Append(WhiteMarker)
                                End If
                                sb.Append(MoveIndex2Str(bpi.Index))
                            Next
                        End If
                        ' The surplus of one colour is appended in board-index order; sb.Length
                        ' decides whether a separator is needed because the alternating part may
                        ' have added nothing.
                        If bpiList.Count > 0 Then
                            ' add others randomly
                            For I As Integer = 0 To bpiList.Count - 1
                                Dim bpi = bpiList(I)
                                If sb.Length > 0 Then
                                    sb.Append(",")
                                End If
                                If bpi.State = BoardPointStateShapes.Black Then ' not condition
                                    sb.Append(BlackMarker)
                                ElseIf bpi.State = BoardPointStateShapes.White Then ' not condition
                                    sb.Append(WhiteMarker)
                                End If
                                sb.Append(MoveIndex2Str(bpi.Index))
                            Next
                        End If
                        If sb.Length > 0 Then
                            Return sb.ToString
                        End If
                    End If
                End If
                Return Nothing
            End Get
        End Property

        ''' <summary>
        ''' Lists black stone coordinates in board-index order without colour markers (e.g.
        ''' "A19,F19"), unlike GetBlackMoves, which keeps the "B" prefix. Returns Nothing when there
        ''' is no grid or no black stone.
        ''' </summary>
        Public ReadOnly Property BlackMovesStr() As String
            Get
                If BoardPointInfos IsNot Nothing Then
                    Dim ls As New List(Of BoardPointInfo)
                    For Each bpi In BoardPointInfos
                        If bpi.State = BoardPointStateShapes.Black Then
                            ls.Add(bpi)
                        End If
                    Next
                    If ls.Count > 0 Then
                        Dim sb As New System.Text.StringBuilder
                        For I As Integer = 0 To ls.Count - 1
                            Dim bpi = ls(I)
                            If I > 0 Then
                                sb.Append(",")
                            End If
                            sb.Append(MoveIndex2Str(bpi.Index))
                        Next
                        Return sb.ToString
                    End If
                End If
                Return Nothing
            End Get
        End Property

        ''' <summary>
        ''' White counterpart of BlackMovesStr: unmarked coordinates in board-index order, or
        ''' Nothing.
        ''' </summary>
        Public ReadOnly Property WhiteMovesStr() As String
            Get
                If BoardPointInfos IsNot Nothing Then
                    Dim ls As New List(Of BoardPointInfo)
                    For Each bpi In BoardPointInfos
                        If bpi.State = BoardPointStateShapes.White Then
                            ls.Add(bpi)
                        End If
                    Next
                    If ls.Count > 0 Then
                        Dim sb As New System.Text.StringBuilder
                        For I As Integer = 0 To ls.Count - 1
                            Dim bpi = ls(I)
                            If I > 0 Then
                                sb.Append(",")
                            End If
                            sb.Append(MoveIndex2Str(bpi.Index))
                        Next
                        Return sb.ToString
                    End If
                End If
                Return Nothing
            End Get
        End Property

        ''' <summary>
        ''' Returns the number of comma-separated entries when the whole string validates, and 0 for
        ''' Nothing, empty or invalid input.
        ''' </summary>
        Public Shared Function GetMovesCount(s As String) As Integer
            If s Is Nothing Then Return 0
            If String.IsNullOrEmpty(s) Then Return 0
            ' Outer commas are removed first, so ",BA1,WB2," counts as 2.
            s = s.Trim(",").Trim
            If String.IsNullOrEmpty(s) Then Return 0
            s = Trim(s.ToUpper).Trim
            If IsValidMoveSTR(s) Then
                If s.Contains(",") Then
                    Return s.Split(",").Length
                Else
                    Return 1
                End If
            Else
                Return 0
            End If
        End Function

        ''' <summary>
        ''' Extracts the black entries from a move string and returns them re-joined with the "B"
        ''' marker. White and unmarked entries are skipped, and the result is String.Empty if any
        ''' black entry is malformed.
        ''' </summary>
        Public Shared Function GetBlackMoves(s As String) As String
            If s Is Nothing Then Return String.Empty
            If String.IsNullOrEmpty(s) Then Return String.Empty
            s = s.Trim(",").Trim
            If String.IsNullOrEmpty(s) Then Return String.Empty
            s = Trim(s.ToUpper).Trim
            If s.Contains(",") Then
                Dim sb As New System.Text.StringBuilder
                Dim bAppended As Boolean = False
                Dim ms = s.Split(",")
                For Each str As String In ms
                    str = str.Trim
                    ' Entries of one character or less, such as the empty piece between two
                    ' adjacent commas, are ignored.
                    If str.Length > 1 Then
                        Dim bValid As Boolean = False
                        Dim s0 = str.Substring(0, 1)
                        If s0.Equals(BlackMarker) Then
                            str = str.Substring(1).Trim
                            Dim sX = str.Substring(0, 1)
                            Dim sY = str.Substring(1)
                            ' Column must be one of HorizontalLetters and row a number from 1 to
                            ' 19; "BI5" or "BA20" fail here.
                            If HorizontalLetters.Contains(sX) Then
                                If IsNumeric(sY) Then
                                    Dim iY = Integer.Parse(sY)
                                    If iY > 0 AndAlso iY < 20 Then
                                        bValid = True
                                    End If
                                End If
                            End If
                            If Not bValid Then
                                ' One bad black entry empties the whole result instead of only
                                ' dropping that entry.
                                Return String.Empty
                            End If
                            If bAppended Then
                                sb.Append(",")
                            Else
                                bAppended = True
                            End If
                            ' Rebuilt from the trimmed coordinate, so "B A1" comes out as "BA1".
                            sb.Append(BlackMarker & str)
                        End If
                    End If
                Next
                Return sb.ToString
            Else
                ' The single-entry form returns the entry only if it is a valid black move,
                ' otherwise String.Empty.
                If s.Length > 1 Then
                    Dim s0 = s.Substring(0, 1)
                    If s0.Equals(BlackMarker) Then
                        s = s.Substring(1).Trim
                        Dim sX = s.Substring(0, 1).ToUpper
                        Dim sY = s.Substring(1)
                        If HorizontalLetters.Contains(sX) Then
                            If IsNumeric(sY) Then
                                Dim iY = Integer.Parse(sY)
                                If iY > 0 AndAlso iY < 20 Then
                                    Return BlackMarker & s
                                End If
                            End If
                        End If
                    End If
                End If
                Return String.Empty
            End If
        End Function

        ''' <summary>
        ''' Mirror of GetBlackMoves for the "W" marker: keeps valid white entries, skips the others,
        ''' and returns String.Empty if any white entry is malformed.
        ''' </summary>
        Public Shared Function GetWhiteMoves(s As String) As String
            If s Is Nothing Then Return String.Empty
            If String.IsNullOrEmpty(s) Then Return String.Empty
            s = s.Trim(",").Trim
            If String.IsNullOrEmpty(s) Then Return String.Empty
            s = Trim(s.ToUpper).Trim
            If s.Contains(",") Then
                Dim sb As New System.Text.StringBuilder
                Dim bAppended As Boolean = False
                Dim ms = s.Split(",")
                For Each str As String In ms
                    str = str.Trim
                    If str.Length > 1 Then
                        Dim bValid As Boolean = False
                        Dim s0 = str.Substring(0, 1)
                        If s0.Equals(WhiteMarker) Then
                            str = str.Substring(1).Trim
                            Dim sX = str.Substring(0, 1)
                            Dim sY = str.Substring(1)
                            If HorizontalLetters.Contains(sX) Then
                                If IsNumeric(sY) Then
                                    Dim iY = Integer.Parse(sY)
                                    If iY > 0 AndAlso iY < 20 Then
                                        bValid = True
                                    End If
                                End If
                            End If
                            ' As in GetBlackMoves, one malformed white entry discards the whole
                            ' result.
                            If Not bValid Then
                                Return String.Empty
                            End If
                            If bAppended Then
                                sb.Append(",")
                            Else
                                bAppended = True
                            End If
                            sb.Append(WhiteMarker & str)
                        End If
                    End If
                Next
                Return sb.ToString
            Else
                If s.Length > 1 Then
                    Dim s0 = s.Substring(0, 1)
                    If s0.Equals(WhiteMarker) Then
                        s = s.Substring(1).Trim
                        Dim sX = s.Substring(0, 1).ToUpper
                        Dim sY = s.Substring(1)
                        If HorizontalLetters.Contains(sX) Then
                            If IsNumeric(sY) Then
                                Dim iY = Integer.Parse(sY)
                                If iY > 0 AndAlso iY < 20 Then
                                    Return WhiteMarker & s
                                End If
                            End If
                        End If
                    End If
                End If
                Return String.Empty
            End If
        End Function

        ''' <summary>
        ''' Returns c consecutive entries starting at the 1-based position n. Out-of-range requests
        ''' and invalid strings return String.Empty. Entries are copied after uppercasing, but each
        ''' entry is not trimmed on its own.
        ''' </summary>
        Public Shared Function GetMoves(s As String, n As Integer, c As Integer) As String
            If s Is Nothing Then Return String.Empty
            If String.IsNullOrEmpty(s) Then Return String.Empty
            If n <= 0 Then Return String.Empty
            s = s.Trim(",").Trim
            If String.IsNullOrEmpty(s) Then Return String.Empty
            s = Trim(s.ToUpper).Trim
            If IsValidMoveSTR(s) Then
                ' A single move with no comma is a list of one entry.
                If s.Contains(",") OrElse (n = 1 AndAlso c = 1) Then
                    Dim ms = s.Split(",")
                    Dim iLen As Integer = ms.Length
                    ' Bounds check. Example: "BA1,WB2,BC3" with n=2, c=2 passes because 2 <= 3 and
                    ' 4 <= 4, and yields "WB2,BC3"; n=3, c=2 fails because 5 > 4.
                    If n <= ms.Length AndAlso n + c <= iLen + 1 Then
                        Dim sb As New System.Text.StringBuilder
                        ' Loops over zero-based indices n-1 through n+c-2, so a c of 0 or less
                        ' runs no iterations and returns an empty string.
                        For I As Integer = n - 1 To n + c - 2
                            If I > n - 1 Then
                                sb.Append(",")
                            End If
                            sb.Append(ms(I))
                        Next
                        Return sb.ToString
                    End If
                End If
            End If
            Return String.Empty
        End Function

        ''' <summary>
        ''' True when every entry is an optional B/W marker followed by a column letter from
        ''' HorizontalLetters and a row from 1 to 19. Entries of one character or less are skipped,
        ''' so "BA1,,WB2" still validates.
        ''' </summary>
        Public Shared Function IsValidMoveSTR(s As String) As Boolean
            If s Is Nothing Then Return False
            If String.IsNullOrEmpty(s) Then Return False
            s = s.Trim(",").Trim
            If String.IsNullOrEmpty(s) Then Return False
            s = Trim(s.ToUpper).Trim
            If s.Contains(",") Then
                Dim ms = s.Split(",")
                For Each str As String In ms
                    s = str.Trim
                    If s.Length > 1 Then
                        Dim bValid As Boolean = False
                        Dim s0 = s.Substring(0, 1)
                        ' A leading B or W is always taken as the colour marker before the
                        ' coordinate is checked.
                        If s0.Equals(BlackMarker) Then
                            s = s.Substring(1).Trim
                        ElseIf s0.Equals(WhiteMarker) Then
                            s = s.Substring(1).Trim
                        Else
                            ' none
                        End If
                        Dim s1 = s.Substring(0, 1)
                        Dim s2 = s.Substring(1)
                        If HorizontalLetters.Contains(s1) Then
                            If IsNumeric(s2) Then
                                Dim iY = Integer.Parse(s2)
                                ' Rows outside 1..19 fail, e.g. "A0" or "A20".
                                If iY > 0 AndAlso iY < 20 Then
                                    bValid = True
                                End If
                            End If
                        End If
                        If Not bValid Then
                            Return False
                        End If
                    End If
                Next
                ' Reached only if no entry returned False.
                Return True
            Else
                ' Single entry without a comma: valid only if its coordinate passes the same
                ' column and row checks.
                If s.Length > 1 Then
                    Dim s0 = s.Substring(0, 1)
                    If s0.Equals(BlackMarker) Then
                        s = s.Substring(1).Trim
                    ElseIf s0.Equals(WhiteMarker) Then
                        s = s.Substring(1).Trim
                    Else
                        ' none
                    End If
                    Dim s1 = s.Substring(0, 1).ToUpper
                    Dim s2 = s.Substring(1)
                    If HorizontalLetters.Contains(s1) Then
                        If IsNumeric(s2) Then
                            Dim iY = Integer.Parse(s2)
                            If iY > 0 AndAlso iY < 20 Then
                                Return True
                            End If
                        End If
                    End If
                End If
            End If
            Return False
        End Function


        ''' <summary>
        ''' Checks that a comma list is valid and strictly alternates in colour, starting with
        ''' either colour. A single entry needs no alternation and is accepted when its coordinate
        ''' is valid.
        ''' </summary>
        Public Shared Function IsOrderlyMoveSTR(s As String) As Boolean
            If s Is Nothing Then Return False
            If String.IsNullOrEmpty(s) Then Return False
            s = s.Trim(",").Trim
            If String.IsNullOrEmpty(s) Then Return False
            s = Trim(s.ToUpper).Trim
            Dim nCount As Integer = 0
            Dim bValid As Boolean = True
            Dim bShouldBeBlack As Boolean = True
            If s.Contains(",") Then
                Dim ms = s.Split(",")
                For Each str As String In ms
                    s = str.Trim
                    If s.Length > 1 Then
                        Dim bValid0 As Boolean = False
                        Dim s0 = s.Substring(0, 1)
                        If s0.Equals(BlackMarker) Then
                            s = s.Substring(1).Trim
                        ElseIf s0.Equals(WhiteMarker) Then
                            s = s.Substring(1).Trim
                        Else
                            ' none
                        End If
                        Dim s1 = s.Substring(0, 1)
                        Dim s2 = s.Substring(1)
                        If HorizontalLetters.Contains(s1) Then
                            If IsNumeric(s2) Then
                                Dim iY = Integer.Parse(s2)
                                If iY > 0 AndAlso iY < 20 Then
                                    bValid0 = True
                                End If
                            End If
                        End If
                        If Not bValid0 Then
                            Return False
                        End If

                        ' bShouldBeBlack holds whether the previous entry was black. The first
                        ' entry only sets it; each later entry must carry the opposite marker.
                        If nCount = 0 Then
                            If s0.Equals(BlackMarker) Then
                                bShouldBeBlack = True
                            Else
                                bShouldBeBlack = False
                            End If
                        Else
                            ' After a black entry the next one must be white. "BA1,BB2" returns
                            ' False here, as does an unmarked later entry.
                            If bShouldBeBlack Then
                                If s0.Equals(WhiteMarker) Then
                                    bShouldBeBlack = False
                                Else
                                    Return False
                                End If
                            Else
                                If s0.Equals(BlackMarker) Then
                                    bShouldBeBlack = True
                                Else
                                    Return False
                                End If
                            End If
                        End If
                        ' Counts only entries that were actually checked, so skipped short entries
                        ' do not affect which entry counts as the first.
                        nCount += 1
                    End If
                Next
            Else
                ' Single-entry case: no alternation is possible, so only the coordinate is
                ' checked.
                If s.Length > 1 Then
                    Dim s0 = s.Substring(0, 1)
                    If s0.Equals(BlackMarker) Then
                        s = s.Substring(1).Trim
                    ElseIf s0.Equals(WhiteMarker) Then
                        s = s.Substring(1).Trim
                    Else
                        ' none
                    End If
                    Dim s1 = s.Substring(0, 1).ToUpper
                    Dim s2 = s.Substring(1)
                    If HorizontalLetters.Contains(s1) Then
                        If IsNumeric(s2) Then
                            Dim iY = Integer.Parse(s2)
                            If iY > 0 AndAlso iY < 20 Then
                                Return True
                            End If
                        End If
                    End If
                End If
            End If
            Return bValid
        End Function

        ''' <summary>
        ''' Converts a 0..360 board index to a coordinate: the column is i Mod 19 and the row counts
        ''' up from 1 at the bottom. Example: 0 → "A19", 20 → "B18", 360 → "T1".
        ''' </summary>
        Public Shared Function MoveIndex2Str(ByVal i As Integer) As String
            Return HorizontalLetters(i Mod 19) & (((361 - (i + 1)) \ 19) + 1)
        End Function

        ''' <summary>
        ''' Accepts "Q16" or a marked "BQ16"/"WQ16" and returns its board index by splitting it into
        ''' column letter and row text.
        ''' </summary>
        Public Shared Function Str2MoveIndex(ByVal s As String) As Integer
            s = Trim(s.ToUpper.Trim)
            Dim s0 = s.Substring(0, 1).Trim
            ' A leading B or W is always read as the colour marker, so only the text after it is
            ' treated as the coordinate.
            If s0.Equals(BlackMarker) Then
                s = s.Substring(1).Trim
                Dim sX1 = s.Substring(0, 1).Trim
                Dim sY1 = s.Substring(1).Trim
                Return Str2MoveIndex(sX1, sY1)
            ElseIf s0.Equals(WhiteMarker) Then
                s = s.Substring(1).Trim
                Dim sX2 = s.Substring(0, 1).Trim
                Dim sY2 = s.Substring(1).Trim
                Return Str2MoveIndex(sX2, sY2)
            Else
                ' none
            End If
            Dim sX = s.Substring(0, 1).Trim
            Dim sY = s.Substring(1).Trim
            Return Str2MoveIndex(sX, sY)
        End Function

        ''' <summary>
        ''' Inverse of MoveIndex2Str: index = (19 - row) * 19 + column. Throws ArgumentException
        ''' when the row text is not numeric.
        ''' </summary>
        Public Shared Function Str2MoveIndex(ByVal sX As String, ByVal sY As String) As Integer
            ' find sX
            Dim iX As Integer = -1
            For I As Integer = 0 To HorizontalLetters.Length - 1
                ' A letter not found in HorizontalLetters leaves iX at -1.
                If HorizontalLetters(I) = sX Then
                    iX = I
                End If
            Next
            Dim iY As Integer = -1
            If IsNumeric(sY) Then
                iY = Integer.Parse(sY)
                ' Example: "Q16" gives column 15 and row 16, so (19-16)*19+15 = 72.
                Return (19 - iY) * 19 + iX
            Else
                Throw New ArgumentException("sY = " & sY & " is not valid!")
            End If
        End Function

        ''' <summary>
        ''' Indexes BoardPointInfos with the parsed index, so the grid must be filled and ordered by
        ''' point index.
        ''' </summary>
        Public Function BoardPointInfoByStr(s As String) As BoardPointInfo
            Return Me.BoardPointInfos(Str2MoveIndex(s))
        End Function

        Public Function BoardPointInfoByStr(ByVal sX As String, ByVal sY As String) As BoardPointInfo
            Return Me.BoardPointInfos(Str2MoveIndex(sX, sY))
        End Function

        Public Function BoardPointInfoByIndex(ByVal i As Integer) As BoardPointInfo
            Return Me.BoardPointInfos(i)
        End Function

        ''' <summary>
        ''' iX is the zero-based column and iY the row number as printed (1 at the bottom). Example:
        ''' iX=3, iY=16 gives (19-16)*19+3 = 60.
        ''' </summary>
        Public Function BoardPointInfoByIndex(ByVal iX As Integer, ByVal iY As Integer) As BoardPointInfo
            ' (19 - iY) * 19 + iX
            Return Me.BoardPointInfos((19 - iY) * 19 + iX)
        End Function


        ''' <summary>
        ''' The 361-point grid in index order, row 19 first; every lookup and move string in this
        ''' class assumes a point's list position equals its index.
        ''' </summary>
        Public BoardPointInfos As IList(Of BoardPointInfo) = Nothing

        Public Snapshots As IList(Of BoardSnapshotInfo) = Nothing

        Public NormalSteps As IList(Of StepInfo) = Nothing
        ''' <summary>
        ''' -1 means NormalSteps continue straight after BaselineSteps. A positive value shifts step
        ''' numbering in LatestMovesSince.
        ''' </summary>
        Public NormalStepsStartNumber As Integer = -1
        Public BaselineSteps As IList(Of StepInfo) = Nothing
        ''' <summary>
        ''' -1 means no current move; CurrentMove, CurrentMoveStr and LatestMovesSince all check
        ''' this first.
        ''' </summary>
        Public CurrentMoveIndex As Integer = -1
        Public ClickAndRestore As Boolean = False

        Public CurrentMoveDecoration As CurrentMoveDecorationEnum = CurrentMoveDecorationEnum.Unknown

        ''' <summary>
        ''' Nothing when there is no current move; otherwise the grid point at CurrentMoveIndex.
        ''' </summary>
        Public ReadOnly Property CurrentMove() As BoardPointInfo
            Get
                If Me.CurrentMoveIndex = -1 Then
                    Return Nothing
                Else
                    Return Me.BoardPointInfos(Me.CurrentMoveIndex)
                End If
            End Get
        End Property

        ''' <summary>
        ''' Marked coordinate of the current move, e.g. "WD4", or String.Empty when there is no
        ''' current move or that point holds no stone.
        ''' </summary>
        Public ReadOnly Property CurrentMoveStr() As String
            Get
                If Me.CurrentMoveIndex = -1 Then
                    Return String.Empty
                Else
                    Dim bpi = Me.BoardPointInfos(Me.CurrentMoveIndex)
                    If bpi.State = BoardPointStateShapes.Black Then
                        Return BlackMarker & MoveIndex2Str(Me.CurrentMoveIndex)
                    ElseIf bpi.State = BoardPointStateShapes.White Then
                        Return WhiteMarker & MoveIndex2Str(Me.CurrentMoveIndex)
                    Else
                        Return String.Empty
                    End If
                End If
            End Get
        End Property

        ''' <summary>
        ''' Get the latest step number, 0 based, the first step has order number = 1
        ''' </summary>
        ''' <value>-1 if unknown</value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public ReadOnly Property LastStepNumber() As Integer
            Get
                ' Starts at -1, returned when neither list yields a number.
                Dim n As Integer = -1
                If Me.NormalSteps IsNot Nothing Then
                    If Me.NormalSteps.Count > 0 Then
                        ' Without a start number, steps are counted across both lists. Example: 5
                        ' baseline and 3 normal steps give 8.
                        If Me.NormalStepsStartNumber = -1 Then
                            Dim i As Integer = 0
                            If Me.BaselineSteps IsNot Nothing Then
                                i += Me.BaselineSteps.Count
                            End If
                            i += Me.NormalSteps.Count
                            Return i
                        Else
                            ' With a start number set, the last normal step's own OrderNumber is
                            ' trusted instead of a count.
                            Return Me.NormalSteps.Last.OrderNumber
                        End If
                    End If
                End If
                ' Only baseline steps exist (NormalSteps empty or Nothing): their count is the
                ' last step number, unless a start number is set, which yields -1.
                If Me.BaselineSteps IsNot Nothing Then
                    If Me.NormalStepsStartNumber = -1 Then
                        If Me.BaselineSteps.Count > 0 Then
                            Return Me.BaselineSteps.Count
                        End If
                    End If
                End If
                Return n
            End Get
        End Property

        ''' <summary>
        ''' Set the last step number if it's valid
        ''' </summary>
        ''' <param name="iStepNumber"></param>
        ''' <returns>true if it's valid</returns>
        ''' <remarks></remarks>
        Public Function SetLastStepNumber(ByVal iStepNumber As Integer) As Boolean
            ' Truncates NormalSteps to iStepNumber entries and drops snapshots recorded after the
            ' new last step. Returns True only when the truncation happened.
            Dim bValid As Boolean = False
            If Me.NormalSteps IsNot Nothing Then
                If Me.NormalSteps.Count > 0 Then
                    If Me.NormalStepsStartNumber = -1 Then
                        ' iStepNumber counts NormalSteps alone, not baseline steps, and must be
                        ' between 1 and Count-1. Example: 10 normal steps and iStepNumber 6
                        ' removes the last 4.
                        If iStepNumber > 0 AndAlso iStepNumber < Me.NormalSteps.Count Then
                            Do While (Me.NormalSteps.Count > iStepNumber)
                                Me.NormalSteps.RemoveAt(Me.NormalSteps.Count - 1)
                            Loop
                            bValid = True
                        End If
                    End If

                    ' This runs whenever NormalSteps is non-empty, even when the truncation above
                    ' was refused.
                    If Me.Snapshots IsNot Nothing Then
                        If Me.Snapshots.Count > 0 Then
                            Dim bFoundSnapshot As Boolean = False
                            For I As Integer = Me.Snapshots.Count - 1 To 0 Step -1
                                If Me.Snapshots(I).DiffSteps.Count > 0 Then
                                    ' Matches by object identity, so snapshots must share the very
                                    ' StepInfo instances held in NormalSteps. If no snapshot
                                    ' matches, none are removed.
                                    If Object.ReferenceEquals(Me.Snapshots(I).DiffSteps.Last, Me.NormalSteps.Last) Then
                                        bFoundSnapshot = True
                                        Do While Me.Snapshots.Count <> I + 1
                                            Me.Snapshots.RemoveAt(Me.Snapshots.Count - 1)
                                        Loop
                                        Exit For
                                    End If
                                End If
                            Next
                        End If
                    End If
                End If
            End If
            Return bValid
        End Function

        ''' <summary>
        ''' Retrieve latest moves from last specified step number
        ''' </summary>
        ''' <param name="iStepNumber"></param>
        ''' <returns></returns>
        ''' <remarks>iStepNumber is 1 based</remarks>
        Default Public ReadOnly Property LatestMovesSince(ByVal iStepNumber As Integer) As String
            Get
                ' iStepNumber is the number of steps already known; the result lists the steps
                ' after that point as a marked move string.
                Debug.Assert(iStepNumber >= 0)
                ' Without a current move this returns Nothing before looking at any step list.
                If Me.CurrentMoveIndex = -1 Then
                    Return Nothing
                Else
                    Dim ls As New List(Of StepInfo)
                    ' With no start number, baseline and normal steps form one combined list, and
                    ' iStepNumber is an index into it.
                    If Me.NormalStepsStartNumber = -1 Then
                        Dim iBaseCount As Integer = 0
                        If Me.BaselineSteps IsNot Nothing Then
                            iBaseCount = Me.BaselineSteps.Count
                        End If
                        ' Example: 4 baseline and 3 normal steps. iStepNumber 2 gives baseline
                        ' 2..3 plus all 3 normal (5 moves); iStepNumber 5 gives normal 1..2. If
                        ' iStepNumber reaches the baseline count, NormalSteps is read without a
                        ' Nothing check, so it must be set.
                        If iStepNumber < iBaseCount Then
                            '  in BaselineSteps
                            For I As Integer = iStepNumber To iBaseCount - 1
                                ls.Add(Me.BaselineSteps(I))
                            Next
                            If Me.NormalSteps IsNot Nothing Then
                                If Me.NormalSteps.Count > 0 Then
                                    For I As Integer = 0 To Me.NormalSteps.Count - 1
                                        ls.Add(Me.NormalSteps(I))
                                    Next
                                End If
                            End If
                        Else
                            ' in NormalSteps
                            For I As Integer = iStepNumber - iBaseCount To Me.NormalSteps.Count - 1
                                ls.Add(Me.NormalSteps(I))
                            Next
                        End If
                    ElseIf Me.NormalStepsStartNumber > 0 Then
                        ' With a start number the offset is iStepNumber - NormalStepsStartNumber -
                        ' 1. Example: start 10 and iStepNumber 12 begin at NormalSteps index 1.
                        Debug.Assert(iStepNumber >= Me.NormalStepsStartNumber + 1)
                        For I As Integer = iStepNumber - Me.NormalStepsStartNumber - 1 To Me.NormalSteps.Count - 1
                            ls.Add(Me.NormalSteps(I))
                        Next
                    End If
                    ' ls stays empty when iStepNumber is past the last step, or when
                    ' NormalStepsStartNumber is 0 or below -1 (neither branch runs); both return
                    ' Nothing.
                    If ls.Count > 0 Then
                        Dim sb As New System.Text.StringBuilder
                        Dim bAppended As Boolean = False
                        For Each step0 In ls
                            If bAppended Then
                                sb.Append(",")
                            End If
                            ' The colour comes from each step's State, not from the grid, so
                            ' earlier steps keep their colour even if their stones have since been
                            ' captured.
                            If step0.State = BoardPointStateShapes.Black Then
                                sb.Append(BlackMarker)
                            ElseIf step0.State = BoardPointStateShapes.White Then
                                sb.Append(WhiteMarker)
                            Else
                                Debug.Assert(False)
                            End If
                            ' PositionIndex uses the same 0..360 layout as the grid, so
                            ' MoveIndex2Str turns it into a coordinate.
                            sb.Append(MoveIndex2Str(step0.PositionIndex))
                            bAppended = True
                        Next
                        If sb.Length > 0 Then
                            Return sb.ToString
                        End If
                    End If
                    Return Nothing
                End If
            End Get
        End Property

    End Class

End Namespace
