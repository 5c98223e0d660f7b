Imports System.Globalization
Imports System.IO
Imports System.Threading
Imports System.Windows.Automation
Imports cyrevan.ocr
Imports cyrevan.script.winapp
Imports cyrevan.utils

Namespace utils
    ''' <summary>
    ''' Reads a Go program's board off the screen and plays on it.
    ''' A board is found in the picture of a window by its grid: 19 evenly spaced dark lines each
    ''' way on a plain background. Each intersection is then read from the pixels around it: a black
    ''' stone is mostly dark there, a white stone mostly bright, anything else is an empty point
    ''' (Cross); the last move is the stone with a coloured (red) mark in its centre. Moves are played
    ''' by clicking their intersections on the screen.
    ''' Coordinates: the grid lines and BoardRectangle are relative to the element, the points'
    ''' cX/cY relative to BoardRectangle.
    ''' </summary>
    Public Class GoUtils
        Private Const LinesCount As Integer = 19
        ''' <summary>A line pixel is darker by this much (luminance) than the pixels 2 away across the line.</summary>
        Private Const LineContrast As Integer = 32
        ''' <summary>How long a click may take to show its stone before the next click.</summary>
        Private Const ClickTimeoutMs As Integer = 2000
        Private Const PollMs As Integer = 30
        ''' <summary>How long the cursor rests on each move but the last that MarkMove points at.</summary>
        Private Const MarkPauseMs As Integer = 300

        ''' <summary>
        ''' Finds a 19x19 board in the element's picture from scratch (grid lines, spacing,
        ''' colours) and reads its points. Throws ElementNotAvailableException when the element is
        ''' gone, GoBoardUnavailableException when no board shows in it.
        ''' </summary>
        Public Shared Function FindGoBoard_prototype(ByVal element As AutomationElement) As BoardInfo
            Return FindGoBoard(element, Rectangle.Empty, Nothing)
        End Function

        ''' <summary>
        ''' Finds the board in the element as a board pattern file describes it (what SaveBoard
        ''' writes): path is that file, or a folder whose first pattern file that fits the element
        ''' is taken. With no path, or a folder that holds no pattern file, the board is found from
        ''' scratch. rect, unless empty, is the part of the element (relative to it) that the board
        ''' must lie in.
        ''' </summary>
        Public Shared Function FindGoBoard(ByVal element As AutomationElement, ByVal rect As Rectangle, ByVal path As String) As BoardInfo
            Dim patterns As List(Of BoardPattern) = PatternsAt(path)
            Dim board As BoardInfo = NewBoard(element)
            Dim picture As Picture = CaptureElement(board.ElementBoundingRectangle)
            Dim area As New Rectangle(0, 0, picture.Width, picture.Height)
            If Not rect.IsEmpty Then area.Intersect(rect)
            If patterns.Count = 0 Then
                If Not Detect(board, picture, area) Then Throw New GoBoardUnavailableException()
            Else
                Dim pattern As BoardPattern = patterns.FirstOrDefault(Function(p) ApplyPattern(board, picture, area, p))
                If pattern Is Nothing Then Throw New GoBoardUnavailableException()
                board.Patterns.Add(pattern)
            End If
            Return ReadBoard(board, picture)
        End Function

        ''' <summary>
        ''' Reads the board again, in place: the state of every point, the last move, and the new
        ''' stones as steps. If the element's size changed, its grid is found again first.
        ''' </summary>
        Public Shared Function RefreshGoBoard(ByVal board As BoardInfo) As BoardInfo
            Dim bounds As Rectangle = ElementBounds(board.Element)
            board.IsBoundsChanged = bounds.Size <> board.ElementBoundingRectangle.Size
            board.ElementBoundingRectangle = bounds
            Dim picture As Picture = CaptureElement(bounds)
            If board.IsBoundsChanged Then
                If Not Detect(board, picture, New Rectangle(0, 0, picture.Width, picture.Height)) Then
                    Throw New GoBoardUnavailableException()
                End If
            ElseIf Not BackgroundMatches(board, picture, GridXs(board), GridYs(board)) Then
                ' Covered, scrolled away or no longer drawn.
                Throw New GoBoardUnavailableException()
            End If
            Return ReadBoard(board, picture)
        End Function

        ''' <summary>Clicks each move's intersection, in order, each once the one before shows its stone.</summary>
        Public Shared Sub PlayMove(ByVal board As BoardInfo, ByVal moves As String)
            For Each index As Integer In MoveIndexes(moves, Nothing)
                ClickMove(board, index, False)
            Next
        End Sub

        ''' <summary>As PlayMove, but each intersection is clicked twice, for programs that want a move confirmed.</summary>
        Public Shared Sub PlayMove2(ByVal board As BoardInfo, ByVal moves As String)
            For Each index As Integer In MoveIndexes(moves, Nothing)
                ClickMove(board, index, True)
            Next
        End Sub

        ''' <summary>Plays the moves of the list meant for black: every entry but those marked white.</summary>
        Public Shared Sub PlayBlackMoves(ByVal board As BoardInfo, ByVal moves As String)
            For Each index As Integer In MoveIndexes(moves, BoardInfo.WhiteMarker)
                ClickMove(board, index, False)
            Next
        End Sub

        ''' <summary>Plays the moves of the list meant for white: every entry but those marked black.</summary>
        Public Shared Sub PlayWhiteMoves(ByVal board As BoardInfo, ByVal moves As String)
            For Each index As Integer In MoveIndexes(moves, BoardInfo.BlackMarker)
                ClickMove(board, index, False)
            Next
        End Sub

        ''' <summary>Points the cursor at each move's intersection in turn, without clicking; it stays on the last.</summary>
        Public Shared Sub MarkMove(ByVal board As BoardInfo, ByVal moves As String)
            Dim first As Boolean = True
            For Each index As Integer In MoveIndexes(moves, Nothing)
                If Not first Then Thread.Sleep(MarkPauseMs)
                Dim p As Point = ScreenPoint(board, index)
                MouseUtils.SetCursorPosition(p.X, p.Y)
                first = False
            Next
        End Sub

        ' ---- the board's element and its picture ----

        Private Shared Function NewBoard(ByVal element As AutomationElement) As BoardInfo
            Dim info As AutomationElement.AutomationElementInformation = element.Current
            Dim board As New BoardInfo()
            board.Element = element
            board.WindowElement = element
            board.WindowElementHandle = New IntPtr(info.NativeWindowHandle)
            board.ElementProcessName = UIAUtils.ProcessNameFromProcessID(info.ProcessId)
            board.ElementBoundingRectangle = ElementBounds(element)
            Return board
        End Function

        ''' <summary>The element's screen rectangle; ElementNotAvailableException when it is gone.</summary>
        Private Shared Function ElementBounds(ByVal element As AutomationElement) As Rectangle
            Dim r As System.Windows.Rect = element.Current.BoundingRectangle
            If r.IsEmpty Then Return Rectangle.Empty
            Return New Rectangle(CInt(Math.Round(r.X)), CInt(Math.Round(r.Y)), CInt(Math.Round(r.Width)), CInt(Math.Round(r.Height)))
        End Function

        ''' <summary>The element's pixels; GoBoardUnavailableException when it is too small to hold a board.</summary>
        Private Shared Function CaptureElement(ByVal bounds As Rectangle) As Picture
            If bounds.Width < LinesCount * 2 OrElse bounds.Height < LinesCount * 2 Then
                Throw New GoBoardUnavailableException()
            End If
            Return Capture(bounds)
        End Function

        ''' <summary>The screen's pixels in rect.</summary>
        Private Shared Function Capture(ByVal rect As Rectangle) As Picture
            Using bmp As New Bitmap(rect.Width, rect.Height, Imaging.PixelFormat.Format32bppArgb)
                Using g As Graphics = Graphics.FromImage(bmp)
                    g.CopyFromScreen(rect.Location, Point.Empty, rect.Size)
                End Using
                Return New Picture(bmp)
            End Using
        End Function

        ''' <summary>A picture as packed B, G, R, A bytes.</summary>
        Private Class Picture
            Public ReadOnly Width As Integer
            Public ReadOnly Height As Integer
            Public ReadOnly Bytes As Byte()

            Public Sub New(ByVal bmp As Bitmap)
                Width = bmp.Width
                Height = bmp.Height
                Bytes = BitmapUtils.BytesFromBitmap(bmp)
            End Sub

            Public Function Pixel(ByVal x As Integer, ByVal y As Integer) As Color
                Dim i As Integer = (y * Width + x) * 4
                Return Color.FromArgb(Bytes(i + 2), Bytes(i + 1), Bytes(i))
            End Function

            ''' <summary>The luminance of every pixel, row by row.</summary>
            Public Function Luma() As Integer()
                Dim l(Width * Height - 1) As Integer
                For i As Integer = 0 To l.Length - 1
                    l(i) = (Bytes(i * 4 + 2) * 299 + Bytes(i * 4 + 1) * 587 + Bytes(i * 4) * 114) \ 1000
                Next
                Return l
            End Function
        End Class

        ' ---- finding the grid ----

        ''' <summary>Finds the grid in area of the picture and sets the board's geometry and colours from it.</summary>
        Private Shared Function Detect(ByVal board As BoardInfo, ByVal picture As Picture, ByVal area As Rectangle) As Boolean
            Dim luma As Integer() = picture.Luma()
            Dim ys As Integer() = FindLines(LineScores(picture, luma, area, True), area.Top)
            Dim xs As Integer() = FindLines(LineScores(picture, luma, area, False), area.Left)
            If ys Is Nothing OrElse xs Is Nothing Then Return False
            Dim dy As Double = (ys(LinesCount - 1) - ys(0)) / (LinesCount - 1)
            Dim dx As Double = (xs(LinesCount - 1) - xs(0)) / (LinesCount - 1)
            ' The points of a board are square (or nearly), and its lines run from edge to edge.
            If Math.Abs(dx - dy) > 0.2 * Math.Max(dx, dy) OrElse Not GridShows(picture, luma, xs, ys) Then Return False
            SetGrid(board, picture, xs, ys)
            SetColours(board, BackgroundAt(picture, xs, ys))
            Return True
        End Function

        ''' <summary>Whether the pixel is darker than the pixels 2 away on both sides across a horizontal (or vertical) line.</summary>
        Private Shared Function IsLinePixel(ByVal picture As Picture, ByVal luma As Integer(), ByVal x As Integer, ByVal y As Integer, ByVal horizontal As Boolean) As Boolean
            Dim w As Integer = picture.Width
            Dim l As Integer = luma(y * w + x) + LineContrast
            If horizontal Then
                Return y >= 2 AndAlso y < picture.Height - 2 AndAlso l <= luma((y - 2) * w + x) AndAlso l <= luma((y + 2) * w + x)
            End If
            Return x >= 2 AndAlso x < w - 2 AndAlso l <= luma(y * w + x - 2) AndAlso l <= luma(y * w + x + 2)
        End Function

        ''' <summary>For each row (or column) of area, how many of its pixels are line pixels.</summary>
        Private Shared Function LineScores(ByVal picture As Picture, ByVal luma As Integer(), ByVal area As Rectangle, ByVal horizontal As Boolean) As Integer()
            Dim scores(If(horizontal, area.Height, area.Width) - 1) As Integer
            For i As Integer = 0 To scores.Length - 1
                For j As Integer = 0 To If(horizontal, area.Width, area.Height) - 1
                    If horizontal Then
                        If IsLinePixel(picture, luma, area.Left + j, area.Top + i, True) Then scores(i) += 1
                    ElseIf IsLinePixel(picture, luma, area.Left + i, area.Top + j, False) Then
                        scores(i) += 1
                    End If
                Next
            Next
            Return scores
        End Function

        ''' <summary>
        ''' The positions (offset added) of 19 evenly spaced lines among the rows that score high
        ''' enough, or Nothing. Adjacent rows make one line; of several sets of 19 the one whose
        ''' lines score highest wins.
        ''' </summary>
        Private Shared Function FindLines(ByVal scores As Integer(), ByVal offset As Integer) As Integer()
            If scores.Length = 0 Then Return Nothing
            Dim threshold As Integer = Math.Max(LinesCount * 2, scores.Max() \ 10)
            Dim centres As New List(Of Double)
            Dim weights As New List(Of Integer)
            Dim i As Integer = 0
            While i < scores.Length
                If scores(i) >= threshold Then
                    Dim sum As Double = 0
                    Dim weight As Integer = 0
                    While i < scores.Length AndAlso scores(i) >= threshold
                        sum += i * CDbl(scores(i))
                        weight += scores(i)
                        i += 1
                    End While
                    centres.Add(sum / weight + offset)
                    weights.Add(weight)
                Else
                    i += 1
                End If
            End While

            Dim best As Integer() = Nothing
            Dim bestWeight As Long = 0
            For a As Integer = 0 To centres.Count - 1
                For b As Integer = a + LinesCount - 1 To centres.Count - 1
                    Dim spacing As Double = (centres(b) - centres(a)) / (LinesCount - 1)
                    If spacing < 4 Then Continue For
                    Dim tolerance As Double = Math.Max(1.5, spacing * 0.12)
                    Dim lines(LinesCount - 1) As Integer
                    Dim weight As Long = 0
                    Dim j As Integer = a
                    Dim found As Boolean = True
                    For k As Integer = 0 To LinesCount - 1
                        Dim target As Double = centres(a) + k * spacing
                        While j + 1 <= b AndAlso Math.Abs(centres(j + 1) - target) <= Math.Abs(centres(j) - target)
                            j += 1
                        End While
                        If Math.Abs(centres(j) - target) > tolerance Then
                            found = False
                            Exit For
                        End If
                        lines(k) = CInt(Math.Round(centres(j)))
                        weight += weights(j)
                    Next
                    If found AndAlso weight > bestWeight Then
                        best = lines
                        bestWeight = weight
                    End If
                Next
            Next
            Return best
        End Function

        ''' <summary>Whether at least half of the 19 lines each way show along at least a quarter of the grid (stones hide the rest).</summary>
        Private Shared Function GridShows(ByVal picture As Picture, ByVal luma As Integer(), ByVal xs As Integer(), ByVal ys As Integer()) As Boolean
            Dim rows As Integer = 0
            Dim cols As Integer = 0
            For k As Integer = 0 To LinesCount - 1
                If LineCoverage(picture, luma, ys(k), xs(0), xs(LinesCount - 1), True) >= 0.25 Then rows += 1
                If LineCoverage(picture, luma, xs(k), ys(0), ys(LinesCount - 1), False) >= 0.25 Then cols += 1
            Next
            Return rows * 2 >= LinesCount AndAlso cols * 2 >= LinesCount
        End Function

        ''' <summary>The share of the pixels from one end to the other of a line (within a pixel across it) that are line pixels.</summary>
        Private Shared Function LineCoverage(ByVal picture As Picture, ByVal luma As Integer(), ByVal pos As Integer, ByVal fromPos As Integer, ByVal toPos As Integer, ByVal horizontal As Boolean) As Double
            Dim hits As Integer = 0
            For t As Integer = fromPos To toPos
                For d As Integer = -1 To 1
                    Dim x As Integer = If(horizontal, t, pos + d)
                    Dim y As Integer = If(horizontal, pos + d, t)
                    If x >= 0 AndAlso y >= 0 AndAlso x < picture.Width AndAlso y < picture.Height AndAlso IsLinePixel(picture, luma, x, y, horizontal) Then
                        hits += 1
                        Exit For
                    End If
                Next
            Next
            Return hits / (toPos - fromPos + 1)
        End Function

        ''' <summary>Sets the lines, spacing, rectangles and the 361 points (kept if the board has them) from the grid.</summary>
        Private Shared Sub SetGrid(ByVal board As BoardInfo, ByVal picture As Picture, ByVal xs As Integer(), ByVal ys As Integer())
            Dim last As Integer = LinesCount - 1
            board.HorizontalLinesSpacing = (ys(last) - ys(0)) / last
            board.VerticalLinesSpacing = (xs(last) - xs(0)) / last
            board.CrossingsRectangle = Rectangle.FromLTRB(xs(0), ys(0), xs(last) + 1, ys(last) + 1)
            ' The board reaches half a spacing beyond the outer lines, where the edge stones end.
            Dim mx As Integer = CInt(board.VerticalLinesSpacing / 2)
            Dim my As Integer = CInt(board.HorizontalLinesSpacing / 2)
            board.BoardRectangle = Rectangle.Intersect(Rectangle.FromLTRB(xs(0) - mx, ys(0) - my, xs(last) + mx + 1, ys(last) + my + 1),
                                                       New Rectangle(0, 0, picture.Width, picture.Height))
            board.HoriLines = ys.Select(Function(y) New Line With {.A = New Point(xs(0), y), .B = New Point(xs(last), y)}).ToList()
            board.VertLines = xs.Select(Function(x) New Line With {.A = New Point(x, ys(0)), .B = New Point(x, ys(last))}).ToList()
            If board.BoardPointInfos Is Nothing Then
                board.BoardPointInfos = New List(Of BoardPointInfo)
                For i As Integer = 0 To LinesCount * LinesCount - 1
                    board.BoardPointInfos.Add(New BoardPointInfo With {.Index = i})
                Next
            End If
            For Each bpi As BoardPointInfo In board.BoardPointInfos
                Dim row As Integer = bpi.Index \ LinesCount
                Dim col As Integer = bpi.Index Mod LinesCount
                bpi.X = xs(col)
                bpi.Y = ys(row)
                bpi.cX = xs(col) - board.BoardRectangle.X
                bpi.cY = ys(row) - board.BoardRectangle.Y
                bpi.XName = BoardInfo.HorizontalLetters(col)
                bpi.YName = (LinesCount - row).ToString()
            Next
        End Sub

        Private Shared Function GridXs(ByVal board As BoardInfo) As Integer()
            Return board.VertLines.Select(Function(l) l.A.X).ToArray()
        End Function

        Private Shared Function GridYs(ByVal board As BoardInfo) As Integer()
            Return board.HoriLines.Select(Function(l) l.A.Y).ToArray()
        End Function

        ''' <summary>The board's colour: the median of the centres of the grid's squares, where no stone reaches.</summary>
        Private Shared Function BackgroundAt(ByVal picture As Picture, ByVal xs As Integer(), ByVal ys As Integer()) As Color
            Dim samples As New List(Of Color)
            For r As Integer = 0 To LinesCount - 2
                For c As Integer = 0 To LinesCount - 2
                    Dim x As Integer = (xs(c) + xs(c + 1)) \ 2
                    Dim y As Integer = (ys(r) + ys(r + 1)) \ 2
                    If x >= 0 AndAlso y >= 0 AndAlso x < picture.Width AndAlso y < picture.Height Then samples.Add(picture.Pixel(x, y))
                Next
            Next
            If samples.Count = 0 Then Return Color.Empty
            Dim median = Function(channel As Func(Of Color, Integer)) samples.Select(channel).OrderBy(Function(v) v).ElementAt(samples.Count \ 2)
            Return Color.FromArgb(255, median(Function(c) c.R), median(Function(c) c.G), median(Function(c) c.B))
        End Function

        Private Shared Function BackgroundMatches(ByVal board As BoardInfo, ByVal picture As Picture, ByVal xs As Integer(), ByVal ys As Integer()) As Boolean
            Dim seen As Color = BackgroundAt(picture, xs, ys)
            Dim bc As Color = board.BoardBackgroundColor
            Return Not seen.IsEmpty AndAlso Math.Abs(CInt(seen.R) - bc.R) + Math.Abs(CInt(seen.G) - bc.G) + Math.Abs(CInt(seen.B) - bc.B) <= 90
        End Function

        ''' <summary>
        ''' The background and the thresholds a point is read with: dark (black stones, lines) is
        ''' green at most half the background's and blue no brighter than the background's; bright
        ''' (white stones) is green at least the background's and blue halfway from the
        ''' background's to white.
        ''' </summary>
        Private Shared Sub SetColours(ByVal board As BoardInfo, ByVal background As Color)
            board.BoardBackgroundColor = background
            board.DarkGreenValue = CByte(background.G \ 2)
            board.DarkBlueValue = CByte(Math.Max(background.B, background.G \ 2))
            board.BrightGreenValue = background.G
            board.BrightBlueValue = CByte((background.B + 255) \ 2)
        End Sub

        ' ---- board patterns ----

        ''' <summary>The pattern file at path, or the pattern files in the folder path; none for no path.</summary>
        Private Shared Function PatternsAt(ByVal path As String) As List(Of BoardPattern)
            Dim patterns As New List(Of BoardPattern)
            If String.IsNullOrEmpty(path) Then Return patterns
            If File.Exists(path) Then
                patterns.Add(BoardPattern.Parse(File.ReadAllText(path)))
            ElseIf Directory.Exists(path) Then
                For Each file As String In Directory.GetFiles(path).OrderBy(Function(f) f, StringComparer.OrdinalIgnoreCase)
                    ' A pattern file is a few lines of text that starts with the bounds line.
                    Try
                        If New FileInfo(file).Length > 65536 OrElse Not If(IO.File.ReadLines(file).FirstOrDefault(), "").StartsWith("bounds" & vbTab) Then Continue For
                        Dim pattern As BoardPattern = BoardPattern.Parse(IO.File.ReadAllText(file))
                        If pattern.horilines.Length > 0 AndAlso pattern.vertlines.Length > 0 Then patterns.Add(pattern)
                    Catch ex As Exception When TypeOf ex Is IOException OrElse TypeOf ex Is UnauthorizedAccessException
                        ' unreadable: not a pattern
                    End Try
                Next
            Else
                Throw New GoBoardUnavailableException()
            End If
            Return patterns
        End Function

        ''' <summary>
        ''' Sets the board from the pattern if it fits: same class, id and process (where it names
        ''' them), its 19 lines each way inside area and showing in the picture on its background.
        ''' </summary>
        Private Shared Function ApplyPattern(ByVal board As BoardInfo, ByVal picture As Picture, ByVal area As Rectangle, ByVal pattern As BoardPattern) As Boolean
            Dim info As AutomationElement.AutomationElementInformation = board.Element.Current
            If pattern.class.Length > 0 AndAlso pattern.class <> info.ClassName Then Return False
            If pattern.id.Length > 0 AndAlso pattern.id <> info.AutomationId Then Return False
            If pattern.process.Length > 0 AndAlso pattern.process <> board.ElementProcessName Then Return False
            Dim hori As List(Of Integer()) = ParseNumbers(pattern.horilines, ";"c, 4)
            Dim vert As List(Of Integer()) = ParseNumbers(pattern.vertlines, ";"c, 4)
            Dim colour As List(Of Integer()) = ParseNumbers(pattern.backgroundcolor, ";"c, 4)
            Dim thresholds As Byte() = {pattern.darkblue, pattern.darkgreen, pattern.brightblue, pattern.brightgreen}.Select(
                Function(s)
                    Dim b As Byte
                    Return If(Byte.TryParse(s.Trim(), b), b, CByte(0))
                End Function).ToArray()
            If hori Is Nothing OrElse vert Is Nothing OrElse colour Is Nothing OrElse hori.Count <> LinesCount OrElse vert.Count <> LinesCount Then Return False
            Dim ys As Integer() = hori.Select(Function(l) l(1)).OrderBy(Function(v) v).ToArray()
            Dim xs As Integer() = vert.Select(Function(l) l(0)).OrderBy(Function(v) v).ToArray()
            If xs(0) < area.Left OrElse ys(0) < area.Top OrElse xs(LinesCount - 1) >= area.Right OrElse ys(LinesCount - 1) >= area.Bottom Then Return False
            Dim c As Integer() = colour(0)
            board.BoardBackgroundColor = Color.FromArgb(c(0), c(1), c(2), c(3))
            If Not BackgroundMatches(board, picture, xs, ys) OrElse Not GridShows(picture, picture.Luma(), xs, ys) Then Return False
            board.DarkBlueValue = thresholds(0)
            board.DarkGreenValue = thresholds(1)
            board.BrightBlueValue = thresholds(2)
            board.BrightGreenValue = thresholds(3)
            SetGrid(board, picture, xs, ys)
            Return True
        End Function

        ''' <summary>"(a,b,c,d);(e,f,g,h)" as groups of count numbers, or Nothing if it is not that.</summary>
        Private Shared Function ParseNumbers(ByVal s As String, ByVal separator As Char, ByVal count As Integer) As List(Of Integer())
            Dim groups As New List(Of Integer())
            For Each group As String In s.Split(separator)
                Dim parts As String() = group.Trim().TrimStart("("c).TrimEnd(")"c).Split(","c)
                Dim values(count - 1) As Integer
                If parts.Length <> count Then Return Nothing
                For i As Integer = 0 To count - 1
                    Dim v As Double
                    If Not Double.TryParse(parts(i).Trim(), NumberStyles.Float, CultureInfo.InvariantCulture, v) Then Return Nothing
                    values(i) = CInt(Math.Round(v))
                Next
                groups.Add(values)
            Next
            Return groups
        End Function

        ' ---- reading the points ----

        Private Shared Function IsDark(ByVal board As BoardInfo, ByVal p As Color) As Boolean
            Return p.G <= board.DarkGreenValue AndAlso p.B <= board.DarkBlueValue
        End Function

        Private Shared Function IsBright(ByVal board As BoardInfo, ByVal p As Color) As Boolean
            Return p.G >= board.BrightGreenValue AndAlso p.B >= board.BrightBlueValue
        End Function

        ''' <summary>A strongly red pixel, as the last move's mark is drawn.</summary>
        Private Shared Function IsMark(ByVal p As Color) As Boolean
            Return CInt(p.R) - Math.Max(p.G, p.B) >= 80
        End Function

        ''' <summary>
        ''' Reads the point centred at (cx, cy) of the picture from a ring around its centre (which
        ''' leaves out a mark and a star point): Black when it is mostly dark, White when mostly
        ''' bright, else Cross. markPixels counts the mark pixels near the centre.
        ''' </summary>
        Private Shared Function ReadPoint(ByVal board As BoardInfo, ByVal picture As Picture, ByVal cx As Integer, ByVal cy As Integer, ByRef markPixels As Integer) As BoardPointStateShapes
            Dim spacing As Double = Math.Min(board.HorizontalLinesSpacing, board.VerticalLinesSpacing)
            Dim inner As Double = spacing * 0.18
            Dim outer As Double = spacing * 0.38
            Dim markRadius As Double = spacing * 0.3
            Dim reach As Integer = CInt(Math.Ceiling(outer))
            Dim dark As Integer = 0
            Dim bright As Integer = 0
            Dim total As Integer = 0
            markPixels = 0
            For dy As Integer = -reach To reach
                For dx As Integer = -reach To reach
                    Dim x As Integer = cx + dx
                    Dim y As Integer = cy + dy
                    If x < 0 OrElse y < 0 OrElse x >= picture.Width OrElse y >= picture.Height Then Continue For
                    Dim d2 As Integer = dx * dx + dy * dy
                    Dim p As Color = picture.Pixel(x, y)
                    If d2 <= markRadius * markRadius AndAlso IsMark(p) Then markPixels += 1
                    If d2 >= inner * inner AndAlso d2 <= outer * outer Then
                        total += 1
                        If IsMark(p) Then
                        ElseIf IsDark(board, p) Then
                            dark += 1
                        ElseIf IsBright(board, p) Then
                            bright += 1
                        End If
                    End If
                Next
            Next
            If total > 0 AndAlso dark >= total * 0.6 Then Return BoardPointStateShapes.Black
            If total > 0 AndAlso bright >= total * 0.6 Then Return BoardPointStateShapes.White
            Return BoardPointStateShapes.Cross
        End Function

        ''' <summary>
        ''' Reads every point and the last move from the element's picture, makes the board's
        ''' black/white/grey/red image, and records the new stones as steps.
        ''' </summary>
        Private Shared Function ReadBoard(ByVal board As BoardInfo, ByVal picture As Picture) As BoardInfo
            Dim readTime As Date = Date.Now
            Dim markedIndex As Integer = -1
            Dim mostMark As Integer = 2
            For Each bpi As BoardPointInfo In board.BoardPointInfos
                Dim markPixels As Integer
                Dim state As BoardPointStateShapes = ReadPoint(board, picture, board.BoardRectangle.X + bpi.cX, board.BoardRectangle.Y + bpi.cY, markPixels)
                If state <> bpi.State Then
                    bpi.State = state
                    bpi.StateUpdateTime = readTime
                End If
                If state <> BoardPointStateShapes.Cross AndAlso markPixels > mostMark Then
                    markedIndex = bpi.Index
                    mostMark = markPixels
                End If
            Next
            board.CurrentMoveIndex = markedIndex

            Dim rect As Rectangle = board.BoardRectangle
            Dim bytes(rect.Width * rect.Height * 4 - 1) As Byte
            For y As Integer = 0 To rect.Height - 1
                For x As Integer = 0 To rect.Width - 1
                    Dim p As Color = picture.Pixel(rect.X + x, rect.Y + y)
                    Dim i As Integer = (y * rect.Width + x) * 4
                    If IsMark(p) Then
                        bytes(i + 2) = 255
                    ElseIf IsBright(board, p) Then
                        bytes(i) = 255 : bytes(i + 1) = 255 : bytes(i + 2) = 255
                    ElseIf Not IsDark(board, p) Then
                        bytes(i) = 128 : bytes(i + 1) = 128 : bytes(i + 2) = 128
                    End If
                    bytes(i + 3) = 255
                Next
            Next
            board.BoardBWGRImageBytes = bytes
            board.IsBoundsChanged = False
            RecordSteps(board)
            Return board
        End Function

        ' ---- steps ----

        ''' <summary>
        ''' Takes a snapshot of the states. If it differs from the last one, the stones that are new
        ''' since then become steps, numbered on from the last step and ordered as they were most
        ''' likely played (colours alternating, the last move last); the same StepInfos go to the
        ''' snapshot's DiffSteps and to NormalSteps.
        ''' </summary>
        Private Shared Sub RecordSteps(ByVal board As BoardInfo)
            Dim snapshot As New BoardSnapshotInfo(LinesCount, LinesCount)
            For i As Integer = 0 To snapshot.BoardPointSnapshotInfos.Count - 1
                snapshot.BoardPointSnapshotInfos(i).State = board.BoardPointInfos(i).State
            Next
            snapshot.CurrentMoveIndex = board.CurrentMoveIndex
            snapshot.HorizontalLinesCount = LinesCount
            snapshot.VerticalLinesCount = LinesCount
            If board.Snapshots Is Nothing Then board.Snapshots = New List(Of BoardSnapshotInfo)
            If board.NormalSteps Is Nothing Then board.NormalSteps = New List(Of StepInfo)
            Dim previous As BoardSnapshotInfo = board.Snapshots.LastOrDefault()
            If previous IsNot Nothing AndAlso previous.Equals(snapshot) Then
                previous.LastSnapshotTime = snapshot.SnapshotTime
                Return
            End If

            Dim added As New List(Of BoardPointInfo)
            For Each bpi As BoardPointInfo In board.BoardPointInfos
                If (bpi.State = BoardPointStateShapes.Black OrElse bpi.State = BoardPointStateShapes.White) AndAlso
                   (previous Is Nothing OrElse previous.BoardPointSnapshotInfos(bpi.Index).State <> bpi.State) Then
                    added.Add(bpi)
                End If
            Next
            Dim number As Integer
            If board.NormalStepsStartNumber = -1 Then
                number = If(board.BaselineSteps Is Nothing, 0, board.BaselineSteps.Count) + board.NormalSteps.Count
            Else
                number = If(board.NormalSteps.Count > 0, board.NormalSteps.Last().OrderNumber, board.NormalStepsStartNumber)
            End If
            snapshot.DiffSteps = New List(Of StepInfo)
            For Each bpi As BoardPointInfo In InPlayOrder(added, board.CurrentMoveIndex)
                number += 1
                Dim stepItem As New StepInfo With {.OrderNumber = number, .PositionIndex = bpi.Index, .State = bpi.State}
                snapshot.DiffSteps.Add(stepItem)
                board.NormalSteps.Add(stepItem)
            Next
            board.Snapshots.Add(snapshot)
        End Sub

        ''' <summary>
        ''' The stones in the order they were most likely played: built from the end, the last
        ''' move (if among them) last, then alternating colours, each colour's stones taken from
        ''' the highest index down; the stones of the more numerous colour left over come first.
        ''' </summary>
        Private Shared Function InPlayOrder(ByVal stones As List(Of BoardPointInfo), ByVal currentIndex As Integer) As List(Of BoardPointInfo)
            Dim blacks As List(Of BoardPointInfo) = stones.Where(Function(s) s.State = BoardPointStateShapes.Black AndAlso s.Index <> currentIndex).ToList()
            Dim whites As List(Of BoardPointInfo) = stones.Where(Function(s) s.State = BoardPointStateShapes.White AndAlso s.Index <> currentIndex).ToList()
            Dim order As New List(Of BoardPointInfo)
            Dim current As BoardPointInfo = stones.FirstOrDefault(Function(s) s.Index = currentIndex)
            Dim nextColour As BoardPointStateShapes = If(blacks.Count > whites.Count, BoardPointStateShapes.Black, BoardPointStateShapes.White)
            If current IsNot Nothing Then
                order.Add(current)
                nextColour = If(current.State = BoardPointStateShapes.Black, BoardPointStateShapes.White, BoardPointStateShapes.Black)
            End If
            While blacks.Count + whites.Count > 0
                Dim source As List(Of BoardPointInfo) = If(nextColour = BoardPointStateShapes.Black, blacks, whites)
                If source.Count = 0 Then source = If(source Is blacks, whites, blacks)
                Dim taken As BoardPointInfo = source.Last()
                source.RemoveAt(source.Count - 1)
                order.Add(taken)
                nextColour = If(taken.State = BoardPointStateShapes.Black, BoardPointStateShapes.White, BoardPointStateShapes.Black)
            End While
            order.Reverse()
            Return order
        End Function

        ' ---- playing ----

        ''' <summary>The board indexes of the entries of a move list, leaving out entries marked skipMarker.</summary>
        Private Shared Function MoveIndexes(ByVal moves As String, ByVal skipMarker As Char?) As List(Of Integer)
            Dim indexes As New List(Of Integer)
            For Each entry As String In moves.Split(","c)
                Dim m As String = entry.Trim().ToUpper()
                If m.Length < 2 Then Continue For
                If skipMarker.HasValue AndAlso m(0) = skipMarker.Value Then Continue For
                indexes.Add(BoardInfo.Str2MoveIndex(m))
            Next
            Return indexes
        End Function

        ''' <summary>The screen point of a board point, where the element is now; ElementNotAvailableException when it is gone.</summary>
        Private Shared Function ScreenPoint(ByVal board As BoardInfo, ByVal index As Integer) As Point
            board.ElementBoundingRectangle.Location = ElementBounds(board.Element).Location
            Dim rect As Rectangle = board.BoardBoundingRectangle()
            Dim bpi As BoardPointInfo = board.BoardPointInfos(index)
            Return New Point(rect.X + bpi.cX, rect.Y + bpi.cY)
        End Function

        ''' <summary>
        ''' Clicks the point (twice with confirm), putting the cursor back afterwards with
        ''' ClickAndRestore, then waits until the point shows a stone or ClickTimeoutMs passed.
        ''' </summary>
        Private Shared Sub ClickMove(ByVal board As BoardInfo, ByVal index As Integer, ByVal confirm As Boolean)
            Dim p As Point = ScreenPoint(board, index)
            Dim saved As Point = Point.Empty
            If board.ClickAndRestore Then saved = MouseUtils.GetCursorPosition()
            MouseUtils.Click(p.X, p.Y)
            If confirm Then
                Thread.Sleep(PollMs)
                MouseUtils.Click(p.X, p.Y)
            End If
            If board.ClickAndRestore Then MouseUtils.SetCursorPosition(saved.X, saved.Y)

            Dim reach As Integer = CInt(Math.Ceiling(Math.Max(board.HorizontalLinesSpacing, board.VerticalLinesSpacing) / 2))
            Dim square As New Rectangle(p.X - reach, p.Y - reach, 2 * reach + 1, 2 * reach + 1)
            Dim watch As Stopwatch = Stopwatch.StartNew()
            Do
                Dim markPixels As Integer
                If ReadPoint(board, Capture(square), reach, reach, markPixels) <> BoardPointStateShapes.Cross Then Exit Do
                Thread.Sleep(PollMs)
            Loop While watch.ElapsedMilliseconds < ClickTimeoutMs
        End Sub

    End Class
End Namespace
