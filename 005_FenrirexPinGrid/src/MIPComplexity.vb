' Scores a pin-style sequence entered on a square grid. A comma-separated list of 1-based cell
' numbers is plotted into a per-cell usage count matrix and into an ordered list of
' letter-plus-row coordinates. Public checks then ask whether the sequence is too simple: per-cell
' and total repeat use, runs of touching cells (in any direction or in one direction), a whole
' sequence moving one way, and whether all presses fall on one row, column or diagonal. The
' constructor must run first, because every check reads the matrix and the coordinate list it
' builds. The private helpers share a cursor (_curX, _curY) that each search routine overwrites,
' so its value is only read right after the call that sets it.
Option Explicit On
Imports System.Collections.ObjectModel

Public Class MIPComplexity
    ''' <summary>
    ''' Usage count per cell, indexed (row, column); the declared 11x11 size is replaced by ReDim
    ''' before use, so the bounds follow the grid size given.
    ''' </summary>
    Private _arrayMatrix(10, 10) As Integer
    ''' <summary>
    ''' Highest zero-based column and row index; the scans in IsSinglePlane, GetNextCoordinate and
    ''' the position finders use these as inclusive loop bounds.
    ''' </summary>
    Private _matrixX As Integer
    Private _matrixY As Integer
    ''' <summary>
    ''' Number of presses in the sequence, repeats included, so it can exceed the number of distinct
    ''' used cells.
    ''' </summary>
    Private _MIPLength As Integer
    Private _startX As Integer
    Private _startY As Integer
    Private _nextX As Integer
    Private _nextY As Integer
    ''' <summary>
    ''' Cursor shared by the position helpers; GetPosition, GetFirstPosition, GetNextPosition and
    ''' MoveNextPosition all overwrite it, so its value means something only right after one of
    ''' those calls.
    ''' </summary>
    Private _curX As Integer
    Private _curY As Integer
    ''' <summary>
    ''' Presses in entered order as column letter plus 1-based row, e.g. "C2"; the sequence checks
    ''' walk this list, while the matrix only holds counts.
    ''' </summary>
    Private _coords As New Collection(Of String)
    Private _matrixSize As Integer
    ''' <summary>
    ''' Raw sequence text; it may still carry a trailing comma, which PlotCoords removes in place.
    ''' </summary>
    Private _MIP As String

    ''' <summary>
    ''' Builds all state in a fixed order: a blank matrix sized to matrixSize, then the plot, then
    ''' the cursor on the first press.
    ''' </summary>
    Public Sub New(ByVal matrixSize As Integer, ByVal MIP As String)
        _matrixSize = matrixSize
        _matrixX = matrixSize - 1
        _matrixY = matrixSize - 1
        _MIP = MIP
        ' Only the local copy loses its trailing comma here, so the count matches the entries
        ' PlotCoords will add. Example: "1,5,9," counts 3, not 4 with an empty last entry.
        If Right(MIP, 1) = "," Then MIP = Left(MIP, MIP.Length - 1)
        _MIPLength = Split(MIP, ",").Length
        InitialiseBlankMatrix()
        PlotCoords()
        ' Leaves the cursor on the first press and the next-cell fields on its successor.
        GetPosition(0)
    End Sub

    ''' <summary>
    ''' Parses the coordinate at a zero-based press index into the cursor and, when a following
    ''' press exists, into the next-cell fields; for the last press the next cell is set to -1,-1 as
    ''' a no-next marker.
    ''' </summary>
    Private Sub GetPosition(ByVal position As Integer)
        Dim coord As String
        coord = _coords.Item(position)
        ' Column letter minus ASCII 'A' gives the zero-based column, and the row digits minus one
        ' give the zero-based row, so "B3" becomes x 1, y 2.
        _curX = Asc(Left(coord, 1)) - 65
        _curY = CInt(Right(coord, coord.Length - 1)) - 1
        If position + 1 < _coords.Count Then
            coord = _coords.Item(position + 1)
            _nextX = Asc(Left(coord, 1)) - 65
            _nextY = CInt(Right(coord, coord.Length - 1)) - 1
        Else
            _nextX = -1
            _nextY = -1
        End If
    End Sub

    ''' <summary>
    ''' Converts each 1-based cell number into (row, column) by dividing by the row width, counts it
    ''' in the matrix and appends its coordinate text, keeping _coords in entered order.
    ''' </summary>
    Private Sub PlotCoords()
        Dim arrayGridLocations() As String
        Dim intLocation, intRow As Integer
        Dim intColumns As Integer
        intColumns = _matrixY + 1
        intRow = _matrixY + 1
        If Right(_MIP, 1) = "," Then _MIP = Left(_MIP, _MIP.Length - 1)
        arrayGridLocations = Split(_MIP, ",")

        'Plot positions to matrix
        Dim intCol As Integer
        Dim value As String
        For Each value In arrayGridLocations
            intLocation = CInt(value) - 1
            ' "/" is floating division and Fix truncates it to a whole row. Example: on a 4-wide
            ' grid, cell 6 gives location 5, row Fix(1.25) = 1, column 5 - 4 = 1, stored as "B2".
            intRow = Fix(intLocation / intColumns)
            intCol = intLocation - (intRow * intColumns)
            ' Repeats add up here, so a cell pressed twice holds 2; the repeat checks depend on
            ' this count.
            _arrayMatrix(intRow, intCol) += 1
            _coords.Add(Chr(intCol + 65) & (intRow + 1).ToString)
        Next

    End Sub

    ''' <summary>
    ''' True as soon as any one cell is pressed more than maximumRepeats times; with no such cell
    ''' the function falls through and returns the default False.
    ''' </summary>
    Public Function CellRepeatsExceededPerCell(ByVal maximumRepeats As Integer) As Boolean
        For intRow As Integer = 0 To _matrixSize - 1
            For intCol As Integer = 0 To _matrixSize - 1
                If _arrayMatrix(intRow, intCol) > maximumRepeats Then
                    Return True
                End If
            Next
        Next
    End Function

    ''' <summary>
    ''' Counts only the extra presses beyond the first on each cell, summed over the whole grid, and
    ''' compares that total to the limit. Example: counts of 3 and 2 on two cells give 2 + 1 = 3
    ''' extra presses, so a limit of 2 returns True.
    ''' </summary>
    Public Function CellRepeatsExceeded(ByVal maximumRepeats As Integer) As Boolean
        Dim intRow, intCol, intRepeatUsage As Integer
        intRepeatUsage = 0
        For intRow = 0 To _matrixSize - 1
            For intCol = 0 To _matrixSize - 1
                If _arrayMatrix(intRow, intCol) > 1 Then
                    intRepeatUsage += _arrayMatrix(intRow, intCol) - 1
                End If
            Next
        Next

        If intRepeatUsage > maximumRepeats Then
            Return True
        End If
    End Function

    ''' <summary>
    ''' Renders the count matrix as space-separated numbers, one grid row per line, each line ended
    ''' by CRLF.
    ''' </summary>
    Private Function DrawTempMatrix() As String
        Dim strHTML As String
        strHTML = ""
        For intRow As Integer = 0 To _matrixSize - 1
            For intCol As Integer = 0 To _matrixSize - 1
                strHTML &= _arrayMatrix(intRow, intCol).ToString & " "
            Next
            strHTML &= vbCrLf
        Next
        Return strHTML
    End Function

    ''' <summary>
    ''' Tracks the length of the current run of consecutive presses that touch and move in the same
    ''' direction, counting cells rather than steps. Example: "A1,B1,C1" with maximumAdjacent 2
    ''' makes the first step Right, giving 2, then Right again, giving 3, which exceeds 2 and
    ''' returns True.
    ''' </summary>
    Public Function SequencialLinearAdjancenciesExceeded(ByVal maximumAdjacent As Integer) As Boolean
        Dim adjacentCount As Integer
        adjacentCount = 1
        Dim previousDirection As Directions
        previousDirection = Directions.None
        For intPosition As Integer = 0 To _coords.Count - 2
            If CellsTouching(_coords(intPosition), _coords(intPosition + 1)) Then
                ' None means no run is open yet, so the first touching step always extends the
                ' count; Or evaluates both sides.
                If DetermineNextDirection(intPosition) = previousDirection Or previousDirection = Directions.None Then
                    adjacentCount += 1
                    previousDirection = DetermineNextDirection(intPosition)
                Else
                    ' The touching step in a new direction starts a run of two cells.
                    adjacentCount = 2
                    previousDirection = DetermineNextDirection(intPosition)
                End If
            Else
                ' A non-touching step, including a repeat of the same cell, closes the run, so the
                ' next touching step starts fresh.
                previousDirection = Directions.None
                adjacentCount = 1
            End If
            If adjacentCount > maximumAdjacent Then
                Return True
            End If
        Next
    End Function

    ''' <summary>
    ''' Same run counting as the linear variant, but a change of direction keeps the run going; only
    ''' a jump or a repeated cell resets it. Example: "A1,B2,B1" counts 3, since each step moves to
    ''' one of the eight neighbours.
    ''' </summary>
    Public Function SequentialAdjancenciesExceeded(ByVal maximumAdjacent As Integer) As Boolean
        Dim adjacentCount As Integer
        adjacentCount = 1
        For intPosition As Integer = 0 To _coords.Count - 2
            If CellsTouching(_coords(intPosition), _coords(intPosition + 1)) Then
                adjacentCount += 1
            Else
                adjacentCount = 1
            End If
            If adjacentCount > maximumAdjacent Then
                Return True
            End If
        Next
    End Function

    ''' <summary>
    ''' True only when every step runs the same direction and all presses lie on one row, column or
    ''' diagonal through the first used cell. Steps may skip cells, so "A1,C1,D1" still counts as a
    ''' single Right direction.
    ''' </summary>
    Public Function SequencialLinearExceeded() As Boolean
        Dim currentDirection, previousDirection As Directions
        Dim currentPosition As Integer = 0
        Dim singleDirection As Boolean = True
        'Repeat cells could trick logic, so avoid
        If RepeatCount() > 0 Then
            Return False
        Else
            'Start sequence
            GetPosition(currentPosition)
            'Test for irregular patterns
            For currentPosition = 0 To _MIPLength - 2
                ' previousDirection only becomes meaningful from the second step, so the
                ' comparison at index 0 is guarded.
                If currentPosition > 0 Then previousDirection = currentDirection
                currentDirection = DetermineNextDirection(currentPosition)
                If (previousDirection <> currentDirection) And currentPosition > 0 Then
                    Return False
                End If
            Next
            ' Direction alone is not enough: "A1,C2,E3" steps DownRight each time yet sits on no
            ' diagonal, so IsSinglePlane confirms the presses share one straight line.
            If singleDirection Then Return IsSinglePlane(False)
        End If
        Return singleDirection
    End Function

    ''' <summary>
    ''' Rotates the count matrix a quarter turn so the horizontal parallelogram search can find the
    ''' same shape standing on its side, then rebuilds the unrotated plot from _coords.
    ''' </summary>
    Private Function DetectParrallelogram_Vertical() As Boolean
        Dim blueprintMatrix(10, 10) As Integer
        Dim row, col As Integer
        Dim coord As String
        ReDim blueprintMatrix(_matrixSize - 1, _matrixSize - 1)
        'Clear stored matrix and store temp
        For col = 0 To _matrixSize - 1
            For row = 0 To _matrixSize - 1
                blueprintMatrix(row, col) = _arrayMatrix(row, col)
                _arrayMatrix(row, col) = 0
            Next
        Next
        'Turn grid
        For row = 0 To _matrixSize - 1
            For col = 0 To _matrixSize - 1
                If blueprintMatrix(col, row) > 0 Then
                    ' The cell at row r, column c lands at row c, column size-1-r; on a 4 grid,
                    ' row 0 column 1 moves to row 1 column 3.
                    _arrayMatrix(row, _matrixSize - 1 - col) = blueprintMatrix(col, row)
                End If
            Next
        Next
        ' Assigning the function name sets the return value but keeps running, so the restore
        ' below still happens.
        DetectParrallelogram_Vertical = DetectParrallelogram_Horizontal()
        'Clear stored matrix and store temp
        For row = 0 To _matrixSize - 1
            For col = 0 To _matrixSize - 1
                _arrayMatrix(col, row) = 0
            Next
        Next
        'Saved transposed plot back to array
        For Each coord In _coords
            _arrayMatrix(CInt(Right(coord, coord.Length - 1)) - 1, Asc(Left(coord, 1)) - 65) += 1

        Next
        'Clean up memory
        blueprintMatrix = Nothing
    End Function

    ''' <summary>
    ''' Starting from the top-most, left-most used cell, finds the next used cell to its right on
    ''' the same row, then the nearest used cell on a diagonal below that one; the fourth corner,
    ''' offset from the first cell by the same diagonal step, must also be used. Example: A1 and B1,
    ''' then C2 down-right of B1 gives offset (1,1), so B2 completes the shape.
    ''' </summary>
    Private Function DetectParrallelogram_Horizontal() As Boolean
        Dim firstX, firstY As Integer
        Dim foundX, foundY As Integer
        Dim nextX, nextY As Integer
        GetFirstPosition()
        firstX = _curX
        firstY = _curY
        foundX = firstX
        foundY = firstY

        ' No second cell on the first row means no top edge, so there is no shape.
        If Not GetNextCoordinate(foundX, foundY, Directions.Right) Then Return False
        nextX = foundX : nextY = foundY
        If Not GetNextCoordinate(nextX _
                    , nextY _
                    , Directions.DownRight) Then
            nextX = foundX : nextY = foundY
            'Test for straight down (diamond reversed)
            If Not GetNextCoordinate(nextX, nextY, Directions.DownLeft) Then Return False
            Dim xDiff, yDiff As Integer
            xDiff = foundX - nextX
            yDiff = nextY - foundY
            'Test for remaining plane ie parallelogram
            Return CellUsed(firstX - xDiff, firstY + yDiff)
        Else
            Dim xDiff, yDiff As Integer
            xDiff = nextX - foundX
            yDiff = nextY - foundY
            'Test for remaining plane ie parallelogram
            Return CellUsed(firstX + xDiff, firstY + yDiff)
        End If
    End Function

    ''' <summary>
    ''' Tests four lines through the first used cell in order: its row, its column, the down-right
    ''' diagonal and the down-left diagonal. It returns True on the first line whose summed counts
    ''' equal _MIPLength, meaning every press, repeats included, lies on it. With lookforGap set, a
    ''' line also fails when an empty cell sits between used ones. The result is False when no line
    ''' holds all presses.
    ''' </summary>
    Public Function IsSinglePlane(ByVal lookforGap As Boolean) As Boolean
        Dim i, j, values As Integer
        Dim foundGap As Boolean = False
        Dim foundRectangle As Boolean = False
        i = 0
        j = 0
        values = 0

        'Test for line and 90 degree grouping
        GetFirstPosition()
        For j = 0 To _matrixX
            If _arrayMatrix(_curY, j) > 0 Then
                values += _arrayMatrix(_curY, j)
            Else
                ' An empty cell seen after some presses but before all are counted lies between
                ' used cells. Example: row "1 0 1" with two presses marks a gap at the middle,
                ' while empties after the total is reached do not.
                If values > 0 And values < _MIPLength Then foundGap = True
            End If
        Next
        If values = _MIPLength Then foundRectangle = True
        If Not lookforGap Then
            If foundRectangle Then Return True
        Else
            If Not foundGap Then
                If foundRectangle Then Return True
            End If
        End If

        values = 0
        foundGap = False
        foundRectangle = False
        For i = 0 To _matrixY
            If _arrayMatrix(i, _curX) > 0 Then
                values += _arrayMatrix(i, _curX)
            Else
                If values > 0 And values < _MIPLength Then foundGap = True
            End If
        Next
        If values = _MIPLength Then foundRectangle = True
        If Not lookforGap Then
            If foundRectangle Then Return True
        Else
            If Not foundGap Then
                If foundRectangle Then Return True
            End If
        End If

        'Test for top left diagional line
        GetFirstPosition()
        foundGap = False
        foundRectangle = False
        ' When the first cell is on or right of the main diagonal, the scan starts at row 0 of its
        ' diagonal; rows above the first used cell are empty, so starting there adds nothing.
        If _curX >= _curY Then
            j = Math.Abs(_curX - _curY)
            i = 0
            values = 0
            Do While j <= _matrixX And i <= _matrixY
                If CellUsed(j, i) Then
                    values += _arrayMatrix(i, j)
                Else
                    If values > 0 And values < _MIPLength Then foundGap = True
                End If
                i += 1 : j += 1
            Loop
        Else
            ' Otherwise the scan starts at the first cell itself, the top of what could hold
            ' presses on that diagonal.
            j = _curX : i = _curY
            values = 0
            Do While j <= _matrixX And i <= _matrixY
                If CellUsed(j, i) Then
                    values += _arrayMatrix(i, j)
                Else
                    If values > 0 And values < _MIPLength Then foundGap = True
                End If
                i += 1 : j += 1
            Loop
        End If
        If values = _MIPLength Then foundRectangle = True
        If Not lookforGap Then
            If foundRectangle Then Return True
        Else
            If Not foundGap Then
                If foundRectangle Then Return True
            End If
        End If

        'Test for top right diagional line
        GetFirstPosition()
        ' Walks down and left from the first cell; since it is the top-most used cell, nothing
        ' above it needs checking.
        j = _curX : i = _curY
        foundGap = False
        foundRectangle = False
        values = 0
        Do While j >= 0 And i <= _matrixY
            If CellUsed(j, i) Then
                values += _arrayMatrix(i, j)
            Else
                If values > 0 And values < _MIPLength Then foundGap = True
            End If
            i += 1 : j -= 1
        Loop
        If values = _MIPLength Then foundRectangle = True
        If Not lookforGap Then
            If foundRectangle Then Return True
        Else
            If Not foundGap Then
                If foundRectangle Then Return True
            End If
        End If

    End Function

    ''' <summary>
    ''' Moves x,y ByRef to the nearest used cell in the given direction and returns True; on no hit
    ''' it leaves them unchanged and returns False. Diagonal searches step one column per row, so
    ''' they visit only cells exactly on the diagonal.
    ''' </summary>
    Private Function GetNextCoordinate( _
                    ByRef x As Integer _
                    , ByRef y As Integer _
                    , ByVal searchDirection As Directions) As Boolean
        Dim i As Integer
        Dim intAdjustmentCount As Integer = 1
        Select Case searchDirection
            Case Directions.UpLeft
                intAdjustmentCount = -1
                ' Leaving the grid sideways throws an index error, which is swallowed so the
                ' search ends as not found; the loop itself keeps the row bounds.
                Try
                    For i = y - 1 To 0 Step -1
                        If _arrayMatrix(i, x + intAdjustmentCount) > 0 Then
                            y = i : x = x + intAdjustmentCount
                            Return True
                        Else
                            intAdjustmentCount -= 1
                        End If
                    Next
                Catch ex As Exception
                End Try
            Case Directions.DownLeft
                intAdjustmentCount = -1
                Try
                    For i = y + 1 To _matrixY
                        If _arrayMatrix(i, x + intAdjustmentCount) > 0 Then
                            y = i : x = x + intAdjustmentCount
                            Return True
                        Else
                            intAdjustmentCount -= 1
                        End If
                    Next
                Catch ex As Exception
                End Try
            Case Directions.UpRight
                Try
                    For i = y - 1 To 0 Step -1
                        If _arrayMatrix(i, x + intAdjustmentCount) > 0 Then
                            y = i : x = x + intAdjustmentCount
                            Return True
                        Else
                            intAdjustmentCount += 1
                        End If
                    Next
                Catch ex As Exception
                End Try
            Case Directions.DownRight
                Try
                    For i = y + 1 To _matrixY
                        If _arrayMatrix(i, x + intAdjustmentCount) > 0 Then
                            y = i : x = x + intAdjustmentCount
                            Return True
                        Else
                            intAdjustmentCount += 1
                        End If
                    Next
                Catch ex As Exception
                End Try
            ' Up has no case here, so a search Up returns False.
            Case Directions.Down
                For i = y + 1 To _matrixY
                    If _arrayMatrix(i, x) > 0 Then
                        y = i
                        Return True
                    End If
                Next
            Case Directions.Right
                For i = x + 1 To _matrixX
                    If _arrayMatrix(y, i) > 0 Then
                        x = i
                        Return True
                    End If
                Next
            Case Directions.Left
                For i = x - 1 To 0 Step -1
                    If _arrayMatrix(y, i) > 0 Then
                        x = i
                        Return True
                    End If
                Next
        End Select
    End Function

    ''' <summary>
    ''' True only for the eight neighbours of a cell: each axis may differ by at most one and at
    ''' least one must differ, so the same cell twice is not touching. Example: "B2" and "C3" touch,
    ''' while "B2" and "D2" do not.
    ''' </summary>
    Private Function CellsTouching(ByVal coord1 As String _
                    , ByVal coord2 As String) As Boolean
        CellsTouching = False
        'Convert coord to array x and y
        Dim oldX, oldY As Integer
        oldY = CInt(Right(coord1, coord1.Length - 1)) - 1
        oldX = Asc(Left(coord1, 1)) - 65

        Dim newX, newY As Integer
        newY = CInt(Right(coord2, coord2.Length - 1)) - 1
        newX = Asc(Left(coord2, 1)) - 65

        'Require at least 1 difference when comparing and allow adjacent values
        Dim xDiff As Integer = Math.Abs(oldX - newX)
        Dim yDiff As Integer = Math.Abs(oldY - newY)
        If xDiff <= 1 And yDiff <= 1 And (xDiff > 0 Or yDiff > 0) Then
            Return True
        End If
    End Function

    ''' <summary>
    ''' Builds the step from press currentPosition to the next as Up/Right/Down/Left flags, then
    ''' maps the combination to one of the eight Directions. Rows grow downward, so a larger row
    ''' number is Down. Example: "A1" to "B2" sets Right and Down, value 6, giving DownRight.
    ''' </summary>
    Private Function DetermineNextDirection(ByVal currentPosition As Integer) As Directions
        Dim oldX, oldY, newY, newX As Integer
        Dim directionAccumulator As DirectionTypes = DirectionTypes.None
        Try
            'Convert coord to array x and y
            oldX = Asc(Left(_coords(currentPosition), 1)) - 65
            oldY = CInt(Right(_coords(currentPosition), _coords(currentPosition).Length - 1)) - 1

            newX = Asc(Left(_coords(currentPosition + 1), 1)) - 65
            newY = CInt(Right(_coords(currentPosition + 1), _coords(currentPosition + 1).Length - 1)) - 1

            'Determine direction travelling from current to proposed next
            If newX > oldX Then directionAccumulator += DirectionTypes.Right
            If newX < oldX Then directionAccumulator += DirectionTypes.Left
            If newY > oldY Then directionAccumulator += DirectionTypes.Down
            If newY < oldY Then directionAccumulator += DirectionTypes.Up
            If directionAccumulator = DirectionTypes.None Then
                Return Directions.None
            Else
                If (directionAccumulator And DirectionTypes.Right) = DirectionTypes.Right Then
                    If (directionAccumulator And DirectionTypes.Down) = DirectionTypes.Down Then
                        Return Directions.DownRight
                    ElseIf (directionAccumulator And DirectionTypes.Up) = DirectionTypes.Up Then
                        Return Directions.UpRight
                    Else
                        Return Directions.Right
                    End If
                ElseIf (directionAccumulator And DirectionTypes.Left) = DirectionTypes.Left Then
                    If (directionAccumulator And DirectionTypes.Down) = DirectionTypes.Down Then
                        Return Directions.DownLeft
                    ElseIf (directionAccumulator And DirectionTypes.Up) = DirectionTypes.Up Then
                        Return Directions.UpLeft
                    Else
                        Return Directions.Left
                    End If
                ElseIf (directionAccumulator And DirectionTypes.Up) = DirectionTypes.Up Then
                    If (directionAccumulator And DirectionTypes.Left) = DirectionTypes.Left Then
                        Return Directions.UpLeft
                    ElseIf (directionAccumulator And DirectionTypes.Right) = DirectionTypes.Right Then
                        Return Directions.UpRight
                    Else
                        Return Directions.Up
                    End If
                ElseIf (directionAccumulator And DirectionTypes.Down) = DirectionTypes.Down Then
                    If (directionAccumulator And DirectionTypes.Left) = DirectionTypes.Left Then
                        Return Directions.DownLeft
                    ElseIf (directionAccumulator And DirectionTypes.Right) = DirectionTypes.Right Then
                        Return Directions.DownRight
                    Else
                        Return Directions.Down
                    End If
                End If
            End If
        Catch ex As Exception
            ' An index past the last press throws on _coords, and this returns None, which the
            ' callers treat as no direction.
            Return Directions.None
        End Try

    End Function

    ''' <summary>
    ''' Counts cells used more than once, not extra presses, so a cell pressed three times adds one;
    ''' the function-name variable starts at 0.
    ''' </summary>
    Private Function RepeatCount() As Integer
        Dim row, col As Integer
        For row = 0 To _matrixSize - 1
            For col = 0 To _matrixSize - 1
                If _arrayMatrix(row, col) > 1 Then
                    RepeatCount += 1
                End If
            Next
        Next
    End Function

    Private Sub InitialiseBlankMatrix()
        ' ReDim without Preserve already gives a zero-filled array; the loop below zeroes it
        ' again.
        ReDim _arrayMatrix(_matrixSize - 1, _matrixSize - 1)
        Dim row, col As Integer
        For col = 0 To _matrixSize - 1
            For row = 0 To _matrixSize - 1
                _arrayMatrix(row, col) = 0
            Next
        Next
    End Sub

    ''' <summary>
    ''' Returns the raw direction flags from one coordinate to another and, as a side effect, moves
    ''' the cursor to the destination; on a parse error it returns None and the cursor may be only
    ''' partly updated.
    ''' </summary>
    Private Function MoveNextPosition(ByVal fromCoord As String, ByVal toCoord As String) As DirectionTypes
        Dim oldX, oldY As Integer
        Dim directionAccumulator As DirectionTypes = DirectionTypes.None
        Try
            'Convert coord to array x and y
            oldX = Asc(Left(fromCoord, 1)) - 65
            oldY = CInt(Right(fromCoord, fromCoord.Length - 1)) - 1

            _curX = Asc(Left(toCoord, 1)) - 65
            _curY = CInt(Right(toCoord, toCoord.Length - 1)) - 1

            If _curX > oldX Then directionAccumulator += DirectionTypes.Right
            If _curX < oldX Then directionAccumulator += DirectionTypes.Left
            If _curY > oldY Then directionAccumulator += DirectionTypes.Down
            If _curY < oldY Then directionAccumulator += DirectionTypes.Up
            Return directionAccumulator
        Catch ex As Exception
            Return DirectionTypes.None
        End Try

    End Function

    ''' <summary>
    ''' Looks up each pattern character at its first position in matrix, a row-major string of grid
    ''' symbols, and appends that cell's coordinate to _coords; characters missing from matrix add
    ''' nothing, and the count matrix is not touched.
    ''' </summary>
    Private Sub DetermineUserEnteredSequence( _
                    ByVal pattern As String _
                    , ByVal matrix As String)
        Dim row, col As Integer
        Dim patternCounter, matrixCounter As Integer
        patternCounter = 1
        Do While patternCounter <= (pattern.Length)
            For matrixCounter = 1 To matrix.Length
                If Mid(pattern, patternCounter, 1) = Mid(matrix, matrixCounter, 1) Then
                    ' matrixCounter is 1-based, so col is 1-based too and Chr(col + 64) gives 'A'
                    ' for the first column. Example: size 3, the 5th character gives row Fix(4/3)
                    ' = 1 and col 5 - 3 = 2, stored as "B2".
                    row = Fix((matrixCounter - 1) / _matrixSize)
                    col = matrixCounter - (row * _matrixSize)
                    _coords.Add(Chr(col + 64) & (row + 1))
                    Exit For
                End If
            Next matrixCounter
            patternCounter += 1
        Loop

    End Sub

    ''' <summary>
    ''' Resets the grid bounds and sizes the count matrix from the given dimensions, then loads
    ''' coordinates written like "B2" into it. False means a coordinate failed to parse or fit, or
    ''' fewer coordinates than MipLength were given. With complexity 0 it returns True at once,
    ''' leaving the new matrix blank.
    ''' </summary>
    Private Function DeterminePatternComplexity(ByVal MIPComplexity As Integer _
                    , ByVal coordinates As String _
                    , ByVal matrixHSize As Integer _
                    , ByVal matrixVSize As Integer _
                    , ByVal MipLength As Integer) As Boolean
        Dim coordinateList As Collection(Of String)
        _MIPLength = MipLength
        _matrixX = matrixHSize - 1
        _matrixY = matrixVSize - 1
        ReDim _arrayMatrix(matrixHSize - 1, matrixVSize - 1)
        If MIPComplexity = 0 Then Return True

        Dim coord As String
        Try
            coordinateList = New Collection(Of String)
            For Each coord In coordinates.Split(","c)
                ' Row comes from the digits and column from the letter, as in GetPosition; the
                ' local list serves only the count check below, and _coords is left unchanged.
                _arrayMatrix(CInt(Right(coord, coord.Length - 1)) - 1, Asc(Left(coord, 1)) - 65) += 1
                coordinateList.Add(coord)
            Next
        Catch ex As Exception
            Return False
        End Try

        Try
            If coordinateList.Count < MipLength Then
                Return False
            End If
        Catch ex As Exception
            Return False
        End Try
        Return True
    End Function

    Private Sub MovePosition(ByVal intX As Integer, ByVal intY As Integer)
        _curX = intX
        _curY = intY
    End Sub

    ''' <summary>
    ''' Moves the cursor to the MIPPosition-th used cell (1-based) in row-major order; each distinct
    ''' cell counts once whatever its repeat count, and if fewer exist the cursor is left where it
    ''' was.
    ''' </summary>
    Private Sub GetNextPosition(ByVal MIPPosition As Integer)
        Dim positionCounter As Integer = 1
        Dim row, col As Integer
        For row = 0 To _matrixY
            For col = 0 To _matrixX
                If _arrayMatrix(row, col) <> 0 Then
                    If positionCounter = MIPPosition Then
                        _curX = col
                        _curY = row
                        Exit Sub
                    End If
                    positionCounter += 1
                End If
            Next
        Next
    End Sub

    ''' <summary>
    ''' Finds the top-most, then left-most used cell; an empty matrix leaves the cursor unchanged.
    ''' Several checks rely on this cell being the top of every line they scan.
    ''' </summary>
    Private Sub GetFirstPosition()
        Dim row, col As Integer
        For row = 0 To _matrixY
            For col = 0 To _matrixX
                If _arrayMatrix(row, col) > 0 Then
                    _curX = col
                    _curY = row
                    Exit Sub
                End If
            Next
        Next
    End Sub

    ''' <summary>
    ''' Applies only to sequences of at most four presses, and is True when all four corners of the
    ''' square shrunk by inset on each side are used. Example: on a 4 grid, inset 1 needs B2, B3, C2
    ''' and C3.
    ''' </summary>
    Private Function DetectCorners(ByVal inset As Integer) As Boolean
        Dim maxX As Integer = _matrixX - inset
        Dim maxY As Integer = _matrixY - inset
        If _MIPLength > 4 Then Return False
        If CellUsed(inset, inset) And CellUsed(inset, maxY) And CellUsed(maxX, inset) And CellUsed(maxX, maxY) Then
            Return True
        End If
    End Function

    ''' <summary>
    ''' Bounds are checked before reading, so a neighbour outside the grid counts as unused instead
    ''' of throwing.
    ''' </summary>
    Private Function AdjacentCellUsed(ByVal curX As Integer _
                    , ByVal curY As Integer _
                    , ByVal direction As Directions) As Boolean
        Select Case direction
            Case Directions.Up
                If curY > 0 Then Return CellUsed(curX, curY - 1)
            Case Directions.UpRight
                If curY > 0 And curX < _matrixX Then Return CellUsed(curX + 1, curY - 1)
            Case Directions.Right
                If curX < _matrixX Then Return CellUsed(curX + 1, curY)
            Case Directions.DownRight
                If curX < _matrixX And curY < _matrixY Then Return CellUsed(curX + 1, curY + 1)
            Case Directions.Down
                If curY < _matrixY Then Return CellUsed(curX, curY + 1)
            Case Directions.DownLeft
                If curY < _matrixY And curX > 0 Then Return CellUsed(curX - 1, curY + 1)
            Case Directions.Left
                If curX > 0 Then Return CellUsed(curX - 1, curY)
            Case Directions.UpLeft
                If curX > 0 And curY > 0 Then Return CellUsed(curX - 1, curY - 1)
        End Select
        Return False
    End Function

    ''' <summary>
    ''' A cell is isolated when it is pressed only once and none of its eight neighbours is used;
    ''' the loop relies on Up through UpLeft being the eight Directions values 1 to 8.
    ''' </summary>
    Private Function CellUnhinged(ByVal cell1X As Integer, ByVal cell1Y As Integer) As Boolean
        If _arrayMatrix(cell1Y, cell1X) > 1 Then Return False
        For direction As Directions = Directions.Up To Directions.UpLeft
            If AdjacentCellUsed(cell1X, cell1Y, direction) Then Return False
        Next
        Return True
    End Function

    ''' <summary>
    ''' True at the first isolated used cell, walking distinct cells in row-major order. The loop
    ''' runs _MIPLength times; with repeats there are fewer distinct cells, and GetNextPosition then
    ''' leaves the cursor on the last one, so that cell is tested again.
    ''' </summary>
    Private Function EnsureGap() As Boolean
        Dim x, y As Integer
        Dim unhinged As Boolean = False
        GetFirstPosition()
        For position As Integer = 1 To _MIPLength
            x = _curX
            y = _curY
            unhinged = CellUnhinged(x, y)
            If unhinged Then Return True
            GetNextPosition(position + 1)
        Next
    End Function

    ''' <summary>
    ''' Takes x as column and y as row, so the matrix is read as (y, x).
    ''' </summary>
    Private Function CellUsed(ByVal x As Integer, ByVal y As Integer) As Boolean
        If _arrayMatrix(y, x) > 0 Then Return True
        Return False
    End Function

    ''' <summary>
    ''' Powers of two, so several checks can be combined into one value with Or.
    ''' </summary>
    Enum ComplexityChecks
        None = 0
        BlockSequentialStraightLines = 1
        BlockSinglePlane = 2
        RestrictSequentialLinearAdjacencies = 4
        RestrictCellRepeatUsage = 8
    End Enum

    ''' <summary>
    ''' Single-bit flags that DetermineNextDirection and MoveNextPosition add together; a diagonal
    ''' step carries two of them.
    ''' </summary>
    Enum DirectionTypes As Integer
        None = 0
        Up = 1
        Right = 2
        Down = 4
        Left = 8
    End Enum

    ''' <summary>
    ''' Unlike DirectionTypes, these are plain sequential values; None is 0, the default value, and
    ''' Up to UpLeft run through the eight neighbours in clockwise order.
    ''' </summary>
    Enum Directions
        None
        Up
        UpRight
        Right
        DownRight
        Down
        DownLeft
        Left
        UpLeft
    End Enum
End Class
