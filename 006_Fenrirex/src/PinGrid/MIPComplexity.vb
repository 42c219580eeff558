' Scores a pin pattern on a square grid against complexity rules. The constructor turns a
' comma-separated list of 1-based cell numbers into two shared views: _arrayMatrix, a use count
' per cell indexed (row, column), and _coords, letter-and-row labels in entry order. The public
' checks read those views. Quadrant spread and repeat limits scan the counts, adjacency runs walk
' the labels pairwise, and the straight-line check combines step directions with IsSinglePlane.
' Several helpers share the _curX/_curY pointer, so a positioning call (GetFirstPosition,
' GetPosition or GetNextPosition) must come before the reads that depend on it.
Namespace PinGrid
Public Class MIPComplexity

    ''' <summary>
    ''' Flag set naming the rule checks; each Block/Restrict member has its own bit so checks
    ''' combine with Or, and None (0) means no check.
    ''' </summary>
    <Flags,System.Diagnostics.CodeAnalysis.SuppressMessage("Microsoft.Design", "CA1008:EnumsShouldHaveZeroValue")> Public Enum ComplexityChecks

        None = 0

        ''' <summary>
        ''' Bits 1, 2, 4, 8 and 16; the aliases below reuse these same values rather than adding new
        ''' bits.
        ''' </summary>
        BlockSequentialStraightLines = 1 << 0

        BlockSinglePlane = 1 << 1

        RestrictSequentialLinearAdjacencies = 1 << 2

        RestrictCellUsageInstances = 1 << 3

        RestrictQuadrantUsage = 1 << 4

        ' The names Core checks a pattern by.
        SequentialStraightLine = BlockSequentialStraightLines
        SinglePlane = BlockSinglePlane
        Adjacencies = RestrictSequentialLinearAdjacencies
        MultipleCellUsage = RestrictCellUsageInstances
        MinNumberofQuadrants = RestrictQuadrantUsage

    End Enum


    ''' <summary>
    ''' Use count per cell, indexed (row, column); a cell entered twice holds 2. The 11 by 11 size
    ''' here is replaced by InitialiseBlankMatrix with a matrixSize square.
    ''' </summary>
    Dim _arrayMatrix(10, 10) As Integer

    ''' <summary>
    ''' _matrixX and _matrixY hold the highest valid column and row index, matrixSize - 1.
    ''' </summary>
    Dim _matrixX As Integer

    Dim _matrixY As Integer

    ''' <summary>
    ''' Number of entries in the pattern, repeats included, so it equals the sum of every count in
    ''' _arrayMatrix.
    ''' </summary>
    Dim _MIPLength As Integer

    Dim _startX As Integer

    Dim _startY As Integer

    ''' <summary>
    ''' Column and row of the entry after the one GetPosition loaded, or -1 when that entry is the
    ''' last.
    ''' </summary>
    Dim _nextX As Integer

    Dim _nextY As Integer

    ''' <summary>
    ''' _curX/_curY is the shared cell pointer (column, row), written by the positioning helpers and
    ''' MoveNextPosition and read by IsSinglePlane, EnsureGap and the parallelogram test.
    ''' </summary>
    Dim _curX As Integer

    Dim _curY As Integer

    ''' <summary>
    ''' Cell labels in entry order: a column letter counted from A plus a 1-based row, e.g. cell
    ''' number 6 on a 4-wide grid becomes B2.
    ''' </summary>
    Dim _coords As Collections.ObjectModel.Collection(Of String) = New Collections.ObjectModel.Collection(Of String)

    Dim _matrixSize As Integer

    ''' <summary>
    ''' The pattern text as given; PlotCoords strips one trailing comma from it before splitting.
    ''' </summary>
    Dim _MIP As String

    ''' <summary>
    ''' Eight step directions numbered 1 to 8 clockwise from Up; CellUnhinged loops Up To UpLeft
    ''' over this range, so the numbering must stay contiguous.
    ''' </summary>
    Public Enum Directions

        None = 0

        Up = 1

        UpRight = 2

        Right = 3

        DownRight = 4

        Down = 5

        DownLeft = 6

        Left = 7

        UpLeft = 8

    End Enum

    ''' <summary>
    ''' Single-axis movement bits; a diagonal step is the sum of one horizontal and one vertical
    ''' bit, e.g. Down + Right = 6.
    ''' </summary>
    <Flags()> _
    Public Enum DirectionTypes

        None = 0

        Up = &H1

        Right = &H2

        Down = &H4

        Left = &H8

    End Enum

    ''' <summary>
    ''' matrixSize is the grid width; MIP lists cell numbers from 1 to matrixSize squared, counted
    ''' left to right, row by row. An empty or non-numeric entry fails the integer conversion in
    ''' PlotCoords, and a number outside that range fails the array index.
    ''' </summary>
    Public Sub New(ByVal matrixSize As Integer, ByVal MIP As String)

        _matrixSize = matrixSize

        _matrixX = matrixSize - 1 'Matrix Count starts at 0

        _matrixY = matrixSize - 1 'Matrix Count starts at 0

        ' _MIP keeps any trailing comma; only the local copy used for the length is trimmed here.
        _MIP = MIP

        'Trap for entering a MIP that has a comma on the end. Can cause the coords array to count an extra instance.
        If Strings.Right(MIP, 1) = "," Then MIP = Strings.Left(MIP, MIP.Length - 1)

        _MIPLength = Split(MIP, ",").Length

        ' Allocation must come before PlotCoords, since it replaces the array and would discard
        ' the counts.
        InitialiseBlankMatrix()

        PlotCoords()

        ' Loads the first entry into the pointer and the second into _nextX/_nextY.
        GetPosition(0)

    End Sub

    ''' <summary>
    ''' Parses the label at position into a zero-based column (letter minus A) and row (number minus
    ''' 1); e.g. C4 gives 2, 3. position must be within _coords.
    ''' </summary>
    Private Sub GetPosition(ByVal position As Integer)

        Dim coord As String = _coords.Item(position)

        _curX = Asc(Left(coord, 1)) - Asc("A")

        _curY = CType(Right(coord, coord.Length - 1), Integer) - 1

        If position + 1 < _coords.Count Then

            coord = _coords.Item(position + 1)

            _nextX = Asc(Left(coord, 1)) - Asc("A")

            _nextY = CType(Right(coord, coord.Length - 1), Integer) - 1

        Else

            _nextX = -1

            _nextY = -1

        End If


    End Sub


    ''' <summary>
    ''' Converts each cell number n to a zero-based index n - 1, then row = index \ width and column
    ''' = remainder; e.g. width 4, n = 7 gives index 6, row 1, column 2, so the count at (1, 2)
    ''' rises and label C2 is added.
    ''' </summary>
    Private Sub PlotCoords()

        Dim intCurrentBlock As Integer
        Dim intRow As Integer
        Dim intModulus As Integer

        ' Width of one grid row, the divisor that splits a cell index into row and column.
        Dim intDivisionary As Integer = _matrixY + 1
        Dim intModulous = _matrixY + 1

        If Strings.Right(_MIP, 1) = "," Then _MIP = Strings.Left(_MIP, _MIP.Length - 1)

        Dim arrSplit() As String = Split(_MIP, ",")

        For i As Integer = 0 To arrSplit.Length - 1

            intCurrentBlock = CType(arrSplit(i), Integer) - 1

            intRow = intCurrentBlock \ intDivisionary

            intModulus = intCurrentBlock - intRow * intDivisionary

            _arrayMatrix(intRow, intModulus) += 1

            _coords.Add(Chr(intModulus + Asc("A")) & (intRow + 1).ToString())

        Next

    End Sub

    ''' <summary>
    ''' Maps a zero-based cell to quadrant 1 (top-left), 2 (top-right), 3 (bottom-left) or 4
    ''' (bottom-right), comparing against half the width as a fractional value; on width 5 the half
    ''' is 2.5, so the middle column and row 2 fall in the left and top quadrants.
    ''' </summary>
    Private Function DetermineQuadrantofCell(ByVal xCoord As Integer, ByVal yCoord As Integer) As Integer

        'First Determine which quadrant the next start coord is starting


        If xCoord < _matrixSize / 2 And yCoord < _matrixSize / 2 Then

            Return 1

        ElseIf xCoord < _matrixSize / 2 And yCoord >= _matrixSize / 2 Then

            Return 3

        ElseIf xCoord >= _matrixSize / 2 And yCoord < _matrixSize / 2 Then

            Return 2

        ElseIf xCoord >= _matrixSize / 2 And yCoord >= _matrixSize / 2 Then

            Return 4

        Else

            Return 0

        End If


    End Function

    ''' <summary>
    ''' True when pins fall in fewer distinct quadrants than minQuadrants. Counts are summed per
    ''' quadrant, then only quadrants with a nonzero total are counted; e.g. pins all in the top
    ''' half of a 4-wide grid reach at most quadrants 1 and 2, so minQuadrants 3 returns True.
    ''' </summary>
    Public Function QuadrantUsageInsufficient(ByVal minQuadrants As Integer) As Boolean

        Dim quadrantCounts(3) As Integer
        Dim quadrantTotal As Integer

        For y As Integer = 0 To _matrixSize - 1

            For x As Integer = 0 To _matrixSize - 1

                If _arrayMatrix(y, x) <> 0 Then

                    ' The quadrant number 1 to 4 becomes array index 0 to 3.
                    quadrantCounts(DetermineQuadrantofCell(x, y) - 1) += _arrayMatrix(y, x)

                End If

            Next

        Next

        For i As Integer = 0 To 3

            If quadrantCounts(i) > 0 Then quadrantTotal += 1

        Next


        If quadrantTotal < minQuadrants Then

            Return True

        Else

            Return False

        End If


    End Function


    ''' <summary>
    ''' True as soon as any one cell's use count is above maximumRepeats; 1 rejects any cell entered
    ''' twice, while 0 rejects every non-empty pattern.
    ''' </summary>
    Public Function CellRepeatsExceeded(ByVal maximumRepeats As Integer) As Boolean

        For y As Integer = 0 To _matrixSize - 1

            For x As Integer = 0 To _matrixSize - 1

                If _arrayMatrix(y, x) > maximumRepeats Then Return True

            Next

        Next

        Return False

    End Function

    ''' <summary>
    ''' Renders the counts as text, one grid row per line, each value followed by a space.
    ''' </summary>
    Private Function DrawTempMatrix() As String

        Dim ret As String = ""

        For y = 0 To _matrixSize - 1

            For x = 0 To _matrixSize - 1

                ret &= _arrayMatrix(y, x).ToString() & " "

            Next

            ret &= vbCrLf

        Next

        Return ret

    End Function

    ''' <summary>
    ''' Tracks the longest run of touching steps in one direction. A touching step in the same
    ''' direction, or the first after a break, extends the count; a touching step that turns
    ''' restarts at 2, the two cells of the new step; a non-touching step resets to 1. E.g. A1, B1,
    ''' C1, D1 with maximumAdjacent 3 gives counts 2, 3, 4, so True on the third step.
    ''' </summary>
    Public Function SequencialLinearAdjancenciesExceeded(ByVal maximumAdjacent As Integer) As Boolean

        Dim adjacencyCount As Integer = 1

        Dim currentDirection As Directions = Directions.None

        ' Stops at Count - 2 because each step reads the entry after i; an empty or single-entry
        ' list returns False.
        For i As Integer = 0 To _coords.Count - 2

            If CellsTouching(_coords(i), _coords(i + 1)) Then


                ' Direction is by sign only, so A1 to C1 reads as Right though the cells are not
                ' neighbours; the CellsTouching test above keeps such jumps out of the run.
                If DetermineNextDirection(i) = currentDirection Or currentDirection = Directions.None Then

                    adjacencyCount += 1

                    currentDirection = DetermineNextDirection(i)

                Else

                    adjacencyCount = 2

                    currentDirection = DetermineNextDirection(i)

                End If

            Else

                currentDirection = Directions.None

                adjacencyCount = 1

            End If

            If adjacencyCount > maximumAdjacent Then

                Return True

            End If

        Next

        Return False

    End Function

    ''' <summary>
    ''' As above but ignoring direction: any chain of touching consecutive entries counts, e.g. A1,
    ''' B2, B3 reaches 3 with a diagonal then a vertical step.
    ''' </summary>
    Public Function SequentialAdjancenciesExceeded(ByVal maximumAdjacent As Integer) As Boolean

        Dim adjacencyCount As Integer = 1

        For i As Integer = 0 To _coords.Count - 2

            ' The same cell entered twice in a row is not touching, so it breaks the run.
            If CellsTouching(_coords(i), _coords(i + 1)) Then

                adjacencyCount += 1

            Else

                adjacencyCount = 1

            End If

            If adjacencyCount > maximumAdjacent Then

                Return True

            End If

        Next

        Return False

    End Function

    ''' <summary>
    ''' True when the pattern is a straight line: no cell repeated, every step in the same
    ''' sign-based direction, and all pins on one row, column or diagonal through the first cell.
    ''' Any repeat gives False straight away.
    ''' </summary>
    Public Function SequencialLinearExceeded() As Boolean

        Dim currentDirection As Directions
        Dim previousDirection As Directions

        Dim i As Integer = 0

        Dim sequenceBlocked As Boolean = True

        If RepeatCount() > 0 Then

            sequenceBlocked = False

        Else

            ' Loads the pointer; the direction loop below reads _coords directly.
            GetPosition(i)

            ' The first pass only records a direction; from the second on, any change clears the
            ' flag and stops. With one entry the loop never runs and the plane test alone decides.
            For i = 0 To _MIPLength - 2

                If i > 0 Then previousDirection = currentDirection

                currentDirection = DetermineNextDirection(i)

                If previousDirection <> currentDirection And i > 0 Then

                    sequenceBlocked = False

                    Exit For

                End If

            Next

            ' Same direction alone is not enough, since A1 to C2 and C2 to E3 both read as
            ' DownRight by sign; IsSinglePlane(False) requires the pins to share one line, which
            ' these do not.
            If sequenceBlocked Then sequenceBlocked = IsSinglePlane(False)

        End If

        Return sequenceBlocked

    End Function


    ''' <summary>
    ''' From the first used cell, finds the next used cell to its right on the same row, then the
    ''' nearest used cell on the exact down-right diagonal from it (or, failing that, down-left),
    ''' and returns whether the cell offset from the start by the same amount is used. E.g. pins A1,
    ''' C1, D2: right finds C1, down-right finds D2 with offset (1, 1), so the result is whether B2
    ''' is used.
    ''' </summary>
    Private Function DetectParrallelogram_Horizontal() As Boolean

        GetFirstPosition()

        Dim origX As Integer = _curX

        Dim origY As Integer = _curY

        Dim skipX As Integer = origX

        Dim skipY As Integer = origY

        Dim x1 As Integer
        Dim y1 As Integer

        'Can be tilted down and left
        If GetNextCoordinate(skipX, skipY, Directions.Right) = False Then

            Return False

        Else

            x1 = skipX

            y1 = skipY


            Dim diffY As Integer
            Dim diffX As Integer

            If GetNextCoordinate(x1, y1, Directions.DownRight) = False Then


                x1 = skipX

                y1 = skipY

                If GetNextCoordinate(x1, y1, Directions.DownLeft) = False Then

                    'Path is not a parrallelogram
                    Return False

                Else

                    diffX = skipX - x1

                    diffY = y1 - skipY

                    ' The down-left case mirrors the column offset: diffX is positive when the
                    ' lower cell lies to the left.
                    Return CellUsed(origX - diffX, origY + diffY)

                End If

            Else

                diffY = y1 - skipY

                diffX = x1 - skipX

                Return CellUsed(origX + diffX, origY + diffY)

            End If

        End If

    End Function

    ''' <summary>
    ''' Checks four lines through the first used cell in row-major order: its row, its column, its
    ''' down-right diagonal and its down-left diagonal. A line is complete when the counts along it
    ''' sum to _MIPLength, so every pin, repeats included, lies on it. With lookforGap True a line
    ''' must also have no empty cell between its first and last pins. E.g. width 4, MIP 1,6,11,16:
    ''' row and column sum to 1, the diagonal from A1 sums to 4, so True.
    ''' </summary>
    Public Function IsSinglePlane(ByVal lookforGap As Boolean) As Boolean

        'Check Horizontals
        Dim x As Integer = 0
        Dim y As Integer = 0
        Dim totalCount As Integer = 0
        Dim showComplete As Boolean = False
        Dim gapFound As Boolean = False

        GetFirstPosition()

        For x = 0 To _matrixX

            If _arrayMatrix(_curY, x) > 0 Then

                totalCount += _arrayMatrix(_curY, x)

            Else

                ' An empty cell after some but not all pins were counted marks a gap; empty cells
                ' before the first pin or after the last do not. E.g. MIP 1,3: B1 is empty with 1
                ' of 2 counted, so the row is complete but gapped.
                If totalCount > 0 And totalCount < _MIPLength Then

                    gapFound = True

                End If

            End If


        Next

        If totalCount = _MIPLength Then showComplete = True

        If lookforGap = False And showComplete = True Then

            Return True

        ElseIf lookforGap = True And gapFound = False And showComplete = True Then

            Return True

        End If
        ' The row failed, so the counters reset and the column through the first cell is tried
        ' next.
        totalCount = 0
        gapFound = False
        showComplete = False


        For y = 0 To _matrixY

            If _arrayMatrix(y, _curX) > 0 Then

                totalCount += _arrayMatrix(y, _curX)

            Else

                If totalCount > 0 And totalCount < _MIPLength Then

                    gapFound = True

                End If

            End If

        Next

        If totalCount = _MIPLength Then showComplete = True

        If lookforGap = False And showComplete = True Then

            Return True

        ElseIf lookforGap = True And gapFound = False And showComplete = True Then

            Return True

        End If

        GetFirstPosition()
        gapFound = False
        showComplete = False


        ' Both branches walk the same down-right diagonal; the first used cell lies in the topmost
        ' used row, so cells above it are empty and either start point gives the same sum.
        If _curX >= _curY Then

            'Start at top of y and left of X and traverse to the end
            x = Math.Abs(_curX - _curY)

            y = 0

            totalCount = 0

            Do While x <= _matrixX And y <= _matrixY

                If CellUsed(x, y) Then

                    totalCount += _arrayMatrix(y, x)

                Else

                    If totalCount > 0 And totalCount < _MIPLength Then

                        gapFound = True

                    End If

                End If

                y += 1

                x += 1

            Loop

        Else

            'start at left of x and top of y and traverse to the end
            x = _curX

            y = _curY


            totalCount = 0

            Do While x <= _matrixX And y <= _matrixY

                If CellUsed(x, y) Then

                    totalCount += _arrayMatrix(y, x)

                Else

                    If totalCount > 0 And totalCount < _MIPLength Then

                        gapFound = True

                    End If

                End If

                y += 1
                x += 1

            Loop

        End If

        If totalCount = _MIPLength Then showComplete = True

        If lookforGap = False And showComplete = True Then

            Return True

        ElseIf lookforGap = True And gapFound = False And showComplete = True Then

            Return True

        End If


        ' The down-left walk can start at the first cell for the same reason: nothing above it is
        ' used.
        GetFirstPosition()

        x = _curX
        y = _curY
        gapFound = False
        showComplete = False
        totalCount = 0

        Do While x >= 0 And y <= _matrixY


            If CellUsed(x, y) Then

                totalCount += _arrayMatrix(y, x)

            Else

                If totalCount > 0 And totalCount < _MIPLength Then

                    gapFound = True

                End If

            End If

            y += 1
            x -= 1

        Loop

        If totalCount = _MIPLength Then showComplete = True

        If lookforGap = False And showComplete = True Then

            Return True

        ElseIf lookforGap = True And gapFound = False And showComplete = True Then

            Return True

        End If

        Return False

    End Function

    ''' <summary>
    ''' Moves x, y (ByRef) to the nearest used cell in searchDirection and returns True, or leaves
    ''' them unchanged and returns False. Diagonal searches shift the column by one per row, so they
    ''' follow the exact 45-degree line; running off the side raises an index error, which ends the
    ''' search through the Try. Up has no case and always returns False.
    ''' </summary>
    Private Function GetNextCoordinate(ByRef x As Integer, ByRef y As Integer, ByVal searchDirection As Directions) As Boolean


        Dim ySearch As Integer
        Dim xSearch As Integer = 1

        GetNextCoordinate = False


        Select Case searchDirection

            Case Directions.UpLeft

                xSearch = -1

                Try

                    ' xSearch is the column offset and grows by one column per row moved, e.g.
                    ' from (3, 3) it tests (2, 2), then (1, 1), then (0, 0).
                    For ySearch = y - 1 To 0 Step -1


                        If _arrayMatrix(ySearch, x + xSearch) > 0 Then

                            y = ySearch

                            x = x + xSearch

                            Return True

                        End If

                        xSearch -= 1

                    Next

                Catch ex As Exception
                    'Do Nothing
                End Try

            Case Directions.DownLeft

                xSearch = -1

                Try

                    For ySearch = y + 1 To _matrixY

                        If _arrayMatrix(ySearch, x + xSearch) > 0 Then

                            y = ySearch

                            x = x + xSearch

                            Return True

                        End If

                        xSearch -= 1

                    Next

                Catch ex As Exception
                    'Do nothing
                End Try

            Case Directions.UpRight


                ' xSearch keeps its initial value 1 here and in DownRight.
                Try

                    For ySearch = y - 1 To 0 Step -1

                        If _arrayMatrix(ySearch, x + xSearch) > 0 Then

                            y = ySearch

                            x = x + xSearch

                            Return True

                        End If

                        xSearch += 1

                    Next

                Catch ex As Exception
                    'Do Nothing
                End Try

            Case Directions.DownRight

                Try

                    For ySearch = y + 1 To _matrixY

                        If _arrayMatrix(ySearch, x + xSearch) > 0 Then

                            y = ySearch

                            x = x + xSearch

                            Return True

                        End If

                        xSearch += 1

                    Next

                Catch ex As Exception
                    'Do Nothing
                End Try

            ' Straight searches stop at the grid edge by their loop bounds, so they need no Try.
            Case Directions.Down

                For ySearch = y + 1 To _matrixY

                    If _arrayMatrix(ySearch, x) > 0 Then

                        y = ySearch

                        Return True

                    End If

                Next

            Case Directions.Right

                For xSearch = x + 1 To _matrixX

                    If _arrayMatrix(y, xSearch) > 0 Then

                        x = xSearch

                        Return True

                    End If

                Next

            Case Directions.Left

                For xSearch = x - 1 To 0 Step -1

                    If _arrayMatrix(y, xSearch) > 0 Then

                        x = xSearch

                        Return True

                    End If

                Next

        End Select

        Return False

    End Function

    ''' <summary>
    ''' True when the two labels are neighbours, diagonals included: both axis differences at most 1
    ''' and not both 0. E.g. B2 and C3 give 1, 1 and True; B2 and B2 give False; B2 and D2 give
    ''' False.
    ''' </summary>
    Private Function CellsTouching(ByVal coord1 As String, ByVal coord2 As String) As Boolean

        Dim ret As Boolean = False

        Dim xSource As Integer = Asc(Left(coord1, 1)) - Asc("A")

        Dim ySource As Integer = CType(Right(coord1, coord1.Length - 1), Integer) - 1

        Dim xTarget As Integer = Asc(Left(coord2, 1)) - Asc("A")

        Dim yTarget As Integer = CType(Right(coord2, coord2.Length - 1), Integer) - 1

        Dim xDiff As Integer = Math.Abs(xSource - xTarget)

        Dim yDiff As Integer = Math.Abs(ySource - yTarget)

        'Is the diff between Cells both hori and vert 1 or less

        If xDiff <= 1 And yDiff <= 1 Then

            If xDiff > 0 Or yDiff > 0 Then

                Return True

            End If
        End If

        Return False

    End Function

    ''' <summary>
    ''' Returns the direction from entry currentPosition to the next using only the signs of the
    ''' column and row changes, so distance is ignored; e.g. A1 to C2 is DownRight. When there is no
    ''' next entry, the index error is caught and None is returned.
    ''' </summary>
    Private Function DetermineNextDirection(ByVal currentPosition As Integer) As Directions

        Try

            Dim curDirection As DirectionTypes = DirectionTypes.None

            Dim xSource As Integer = Asc(Left(_coords(currentPosition), 1)) - Asc("A")

            Dim ySource As Integer = CType(Right(_coords(currentPosition), _coords(currentPosition).Length - 1), Integer) - 1

            Dim xTarget As Integer = Asc(Left(_coords(currentPosition + 1), 1)) - Asc("A")

            Dim yTarget As Integer = CType(Right(_coords(currentPosition + 1), _coords(currentPosition + 1).Length - 1), Integer) - 1

            ' At most one horizontal and one vertical bit are added, since each pair of tests
            ' excludes the other, so + gives the same value as Or.
            If xTarget > xSource Then     'Move Right

                curDirection = curDirection + DirectionTypes.Right

            End If

            If xTarget < xSource Then     'Move Left

                curDirection = curDirection + DirectionTypes.Left

            End If

            If yTarget > ySource Then     'Move Down

                curDirection = curDirection + DirectionTypes.Down

            End If

            If yTarget < ySource Then     'Move Up

                curDirection = curDirection + DirectionTypes.Up

            End If

            If curDirection = 0 Then        'No movement detected, so return none

                Return Directions.None

            ElseIf (curDirection And DirectionTypes.Right) = DirectionTypes.Right Then

                'Right is involved

                If (curDirection And DirectionTypes.Down) = DirectionTypes.Down Then

                    Return Directions.DownRight

                ElseIf (curDirection And DirectionTypes.Up) = DirectionTypes.Up Then

                    Return Directions.UpRight

                Else

                    Return Directions.Right

                End If

            ElseIf (curDirection And DirectionTypes.Left) = DirectionTypes.Left Then

                If (curDirection And DirectionTypes.Down) = DirectionTypes.Down Then

                    Return Directions.DownLeft

                ElseIf (curDirection And DirectionTypes.Up) = DirectionTypes.Up Then

                    Return Directions.UpLeft

                Else

                    Return Directions.Left

                End If

            ElseIf (curDirection And DirectionTypes.Up) = DirectionTypes.Up Then

                If (curDirection And DirectionTypes.Left) = DirectionTypes.Left Then

                    Return Directions.UpLeft

                ElseIf (curDirection And DirectionTypes.Right) = DirectionTypes.Right Then

                    Return Directions.UpRight

                Else

                    Return Directions.Up

                End If


            ElseIf (curDirection And DirectionTypes.Down) = DirectionTypes.Down Then

                If (curDirection And DirectionTypes.Left) = DirectionTypes.Left Then

                    Return Directions.DownLeft

                ElseIf (curDirection And DirectionTypes.Right) = DirectionTypes.Right Then

                    Return Directions.DownRight

                Else

                    Return Directions.Down

                End If

            End If

        Catch ex As Exception

            Return Directions.None

        End Try

        Return Directions.None

    End Function

    ''' <summary>
    ''' Counts distinct cells used more than once, not extra uses: MIP 1,1,1,2 gives 1.
    ''' </summary>
    Private Function RepeatCount() As Integer

        Dim repeats As Integer

        For y As Integer = 0 To _matrixSize - 1

            For x As Integer = 0 To _matrixSize - 1

                If _arrayMatrix(y, x) > 1 Then

                    repeats += 1

                End If

            Next

        Next

        Return repeats

    End Function


    ''' <summary>
    ''' Replaces the field's initial array with a matrixSize square; the zero loop restates the
    ''' default of a new Integer array.
    ''' </summary>
    Private Sub InitialiseBlankMatrix()

        _arrayMatrix = New Integer(_matrixSize - 1, _matrixSize - 1) {}


        For intY = 0 To _matrixSize - 1

            For intX = 0 To _matrixSize - 1

                _arrayMatrix(intY, intX) = 0 'No Pin

            Next

        Next

    End Sub

    ''' <summary>
    ''' Sets the pointer to toCoord and returns the step from fromCoord as DirectionTypes bits, e.g.
    ''' B2 to A1 gives Left + Up = 9. A parse failure returns None.
    ''' </summary>
    Private Function MoveNextPosition(ByVal fromCoord As String, ByVal toCoord As String) As DirectionTypes

        Dim ret As DirectionTypes = DirectionTypes.None

        Try

            Dim xSource As Integer = Asc(Left(fromCoord, 1)) - Asc("A")

            Dim ySource As Integer = CType(Right(fromCoord, fromCoord.Length - 1), Integer) - 1

            _curX = Asc(Left(toCoord, 1)) - Asc("A")

            _curY = CType(Right(toCoord, toCoord.Length - 1), Integer) - 1

            If _curX > xSource Then     'Move Right

                ret += DirectionTypes.Right

            End If

            If _curX < xSource Then     'Move Left

                ret += DirectionTypes.Left

            End If

            If _curY > ySource Then     'Move Down

                ret += DirectionTypes.Down

            End If

            If _curY < ySource Then     'Move Up

                ret += DirectionTypes.Up

            End If

            Return ret

        Catch ex As Exception
            'Do nothing

            Return DirectionTypes.None


        End Try

    End Function

    ''' <summary>
    ''' Maps each character of pattern to its first position in matrix, a string laid out row by row
    ''' with matrixSize characters per row, and appends that cell's label to _coords after any
    ''' labels already there. Characters not in matrix add nothing. E.g. width 4, position 6: row (6
    ''' - 1) \ 4 = 1, column 6 - 4 = 2, giving B2.
    ''' </summary>
    Private Sub DetermineUserEnteredSequence(ByVal pattern As String, ByVal matrix As String)

        Dim usrC As Integer = 1

        Do While usrC <= pattern.Length

            For matC = 1 To matrix.Length

                If Mid(pattern, usrC, 1) = Mid(matrix, matC, 1) Then

                    Dim intDivisionary As Integer = (matC - 1) \ _matrixSize

                    Dim int As Integer = matC - intDivisionary * _matrixSize

                    ' + binds tighter than &, so the row number is incremented before it is
                    ' joined; Chr(64 + 1) is A.
                    Me._coords.Add(Chr(64 + int) & intDivisionary + 1)

                    Exit For

                End If

            Next

            usrC += 1

        Loop

    End Sub

    Private Sub MovePosition(ByVal intX As Integer, ByVal intY As Integer)
        'Current pointer of the matrix
        _curX = intX
        _curY = intY
    End Sub


    ''' <summary>
    ''' Moves the pointer to the MIPPosition-th used cell in row-major order, counting each cell
    ''' once however often it was entered, so the order follows the grid, not the entries. If there
    ''' are fewer used cells, the pointer stays where it was.
    ''' </summary>
    Private Sub GetNextPosition(ByVal MIPPosition As Integer)

        Dim m As Integer = 1

        'Go to the MIP position
        For intY = 0 To _matrixY

            For intX = 0 To _matrixX

                If _arrayMatrix(intY, intX) <> 0 Then

                    If m = MIPPosition Then

                        _curX = intX

                        _curY = intY

                        Exit Sub

                    Else

                        m += 1

                    End If

                End If

            Next

        Next

    End Sub


    ''' <summary>
    ''' Sets the pointer to the topmost, then leftmost used cell; on an empty grid the pointer is
    ''' left unchanged.
    ''' </summary>
    Private Sub GetFirstPosition()

        'Quickly get the first usable block of the sequence.

        For intY = 0 To _matrixY

            For intX = 0 To _matrixX

                If _arrayMatrix(intY, intX) > 0 Then

                    _curX = intX

                    _curY = intY

                    Exit Sub

                End If


            Next

        Next

    End Sub


    ''' <summary>
    ''' True only for patterns of at most four entries that use all four corners of the square inset
    ''' from each edge by inset; e.g. width 5, inset 1 needs B2, D2, B4 and D4.
    ''' </summary>
    Private Function DetectCorners(ByVal inset As Integer) As Boolean

        Dim maxX As Integer = _matrixX - inset
        Dim maxY As Integer = _matrixY - inset

        If _MIPLength > 4 Then

            'MIP Length is too long
            Return False

        End If

        Return CellUsed(inset, inset) And CellUsed(inset, maxY) And CellUsed(maxX, inset) And CellUsed(maxX, maxY)

    End Function

    ''' <summary>
    ''' Returns whether the neighbour in direction is used; a neighbour off the grid, or None, gives
    ''' False, so edge cells never index outside the array.
    ''' </summary>
    Private Function AdjacentCellUsed(ByVal curX As Integer, ByVal curY As Integer, ByVal direction As Directions) As Boolean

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
    ''' True when the cell is entered at most once and none of its eight neighbours is used, an
    ''' isolated pin. The result starts True, so finishing the loop returns True.
    ''' </summary>
    Private Function CellUnhinged(ByVal cell1X As Integer, ByVal cell1Y As Integer) As Boolean

        CellUnhinged = True

        If _arrayMatrix(cell1Y, cell1X) > 1 Then

            'Cell used more than once. Cannot be an unhinged cell.
            Return False

        End If

        For i As Integer = Directions.Up To Directions.UpLeft

            If AdjacentCellUsed(cell1X, cell1Y, i) Then

                Return False

            End If


        Next

    End Function


    ''' <summary>
    ''' True when any used cell is isolated in the sense of CellUnhinged. Cells are visited in grid
    ''' order through GetNextPosition; once i + 1 passes the number of distinct used cells the
    ''' pointer stops moving and the last cell is checked again.
    ''' </summary>
    Private Function EnsureGap() As Boolean

        GetFirstPosition()

        For i As Integer = 1 To _MIPLength

            Dim cell1X As Integer = _curX

            Dim cell1Y As Integer = _curY

            If CellUnhinged(cell1X, cell1Y) Then

                Return True

            End If

            GetNextPosition(i + 1)

        Next

        Return False

    End Function

    ''' <summary>
    ''' Reads the count with x as column and y as row, matching the (row, column) layout of
    ''' _arrayMatrix; coordinates outside the grid raise an index error.
    ''' </summary>
    Private Function CellUsed(ByVal x As Integer, ByVal y As Integer) As Boolean

        Return _arrayMatrix(y, x) > 0

    End Function
End Class
End Namespace
