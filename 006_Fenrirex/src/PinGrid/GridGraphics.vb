' Draws a square grid of 6, 8 or 10 cells per side into a bitmap, fills each quarter of the grid
' with its own colour, and, when given a character string, writes one character per cell in row
' order; the same layout can also be built as an HTML table or as spaced plain text. Each
' GenerateMatrix overload checks the size or string length, stores the cells per side, and calls
' CalculateMatrixCellSize to set the cell size, quadrant gap and start fields. It then calls
' MakeChallengeMatrix, which walks the cells and calls DrawRectangle and PlotOTP, and both read
' those fields, so the size step must run before any drawing. The glyph font is cached in Shared
' fields keyed only by size and loaded from an embedded resource into unmanaged memory, so every
' instance shares one font. The HTML and text builders are Shared and use no instance state.
Imports System.Drawing
Imports System.Drawing.Text
Imports System.Drawing.Drawing2D
Imports System.Drawing.Imaging
Imports System.IO

Namespace PinGrid
Public Class GridGraphics
    ''' <summary>
    ''' _quadrantGap is set by CalculateMatrixCellSize; the outer margin and the wider space between
    ''' quadrants are both built from it.
    ''' </summary>
    Private _imageRows1, _quadrantGap As Integer
    Private _startYPosition, _startXPosition As Integer
    Private _plotCharXStart, _plotCharYStart As Integer
    Private _fontStyle As New System.Drawing.FontStyle()

    Private _quadrant1Colour As Color
    Private _quadrant2Colour As Color
    Private _quadrant3Colour As Color
    Private _quadrant4Colour As Color

    ''' <summary>
    ''' Cells per side (6, 8 or 10), stored by GenerateMatrix and read by CalculateMatrixCellSize
    ''' when it is passed a count of 0.
    ''' </summary>
    Private _MIPMatrixSize As Integer
    Private _matrixSizeDPI As Integer
    ''' <summary>
    ''' Pixel distance from one cell's origin to the next, which is also the unshrunk side of a
    ''' square; the glyph size is derived from it.
    ''' </summary>
    Private _matrixCellSize As Integer
    Private _matrixMajorColour As Color
    Private _matrixMinorColour As Color
    Private _matrixBarColour As Color
    Private _matrixTheme As MatrixThemes
    Private _backColour As Color

    ''' <summary>
    ''' These Shared fields form one font cache for all instances: the font, the collection that
    ''' owns its family, the pixel size it was made at, and the unmanaged block holding the font
    ''' file bytes.
    ''' </summary>
    Private Shared _sharedFont As Font
    Private Shared _sharedFontCollection As PrivateFontCollection
    Private Shared _sharedFontSize As Integer
    Private Shared _sharedFontMemory As IntPtr

    ''' <summary>
    ''' These defaults are read when an instance is constructed without colours and by
    ''' IsDefaultColors, so changing them affects only instances created afterwards.
    ''' </summary>
    Public Shared Property MatrixColourQuadrant1Default As Integer = Color.FromArgb(236, 83, 32).ToArgb()
    Public Shared Property MatrixColourQuadrant2Default As Integer = Color.FromArgb(245, 185, 14).ToArgb()
    Public Shared Property MatrixColourQuadrant3Default As Integer = Color.FromArgb(5, 170, 233).ToArgb()
    Public Shared Property MatrixColourQuadrant4Default As Integer = Color.FromArgb(127, 200, 44).ToArgb()

    Enum MatrixThemes
        White       'Matrix appears in white
        Transparent 'Matrix appears in transparent (newly generated) 
        Black       'Matrix appears in black (negative)
        RingLarge   'Matrix for the logon screen's tile (004): no background of its own
    End Enum
    ''' <summary>
    ''' White is the default theme, and the quadrant colours come from the current Shared defaults.
    ''' </summary>
    Public Sub New(matrixSizeDPI As Integer)
        Me.New(MatrixThemes.White, matrixSizeDPI)
    End Sub

    Public Sub New(theme As MatrixThemes, matrixSizeDPI As Integer)
        Me.New(theme, matrixSizeDPI, MatrixColourQuadrant1Default, MatrixColourQuadrant2Default, MatrixColourQuadrant3Default, MatrixColourQuadrant4Default)
    End Sub

    Public Sub New(theme As MatrixThemes, matrixSizeDPI As Integer, matrixColourQuadrant1 As Integer, matrixColourQuadrant2 As Integer, matrixColourQuadrant3 As Integer, matrixColourQuadrant4 As Integer)
        _matrixSizeDPI = matrixSizeDPI
        ' A Double assigned to an Integer is rounded: 448 / 6.4 gives 70. GenerateMatrix
        ' recomputes this for 6-, 8- and 10-cell grids.
        _matrixCellSize = matrixSizeDPI / 6.4
        _quadrant1Colour = Color.FromArgb(matrixColourQuadrant1)
        _quadrant2Colour = Color.FromArgb(matrixColourQuadrant2)
        _quadrant3Colour = Color.FromArgb(matrixColourQuadrant3)
        _quadrant4Colour = Color.FromArgb(matrixColourQuadrant4)
        _matrixTheme = theme
        ' Theme and BackgroundColour both write _backColour, so whichever is set last decides the
        ' background.
        _backColour = GetBackgroundColour(theme)

    End Sub

    ''' <summary>
    ''' The setter only stores the value; the next GenerateMatrix call recomputes the cell size and
    ''' gap from it and uses it as the bitmap's width and height in pixels.
    ''' </summary>
    Public Property MatrixSizeDPI As Integer
        Get
            Return _matrixSizeDPI
        End Get
        Set(value As Integer)
            _matrixSizeDPI = value
        End Set
    End Property
    ''' <summary>
    ''' Setting the theme replaces any colour set earlier through BackgroundColour.
    ''' </summary>
    Public Property MatrixTheme As MatrixThemes
        Get
            Return _matrixTheme
        End Get
        Set(value As MatrixThemes)
            _matrixTheme = value
            _backColour = GetBackgroundColour(value)
        End Set
    End Property

    ''' <summary>
    ''' The colour is exposed as a packed ARGB integer, as are the quadrant colours, and
    ''' Color.FromArgb unpacks it again.
    ''' </summary>
    Public Property BackgroundColour As Integer
        Get
            Return _backColour.ToArgb()
        End Get
        Set(value As Integer)
            _backColour = Color.FromArgb(value)
        End Set
    End Property

    Public Property MatrixColourQuadrant1 As Integer
        Get
            Return _quadrant1Colour.ToArgb()
        End Get
        Set(value As Integer)
            _quadrant1Colour = Color.FromArgb(value)
        End Set
    End Property
    Public Property MatrixColourQuadrant2 As Integer
        Get
            Return _quadrant2Colour.ToArgb()
        End Get
        Set(value As Integer)
            _quadrant2Colour = Color.FromArgb(value)
        End Set
    End Property
    Public Property MatrixColourQuadrant3 As Integer
        Get
            Return _quadrant3Colour.ToArgb()
        End Get
        Set(value As Integer)
            _quadrant3Colour = Color.FromArgb(value)
        End Set
    End Property
    Public Property MatrixColourQuadrant4 As Integer
        Get
            Return _quadrant4Colour.ToArgb()
        End Get
        Set(value As Integer)
            _quadrant4Colour = Color.FromArgb(value)
        End Set
    End Property

    ''' <summary>
    ''' RingLarge matches no case, so the function falls through and returns the default Color
    ''' value, Color.Empty, which has ARGB 0.
    ''' </summary>
    Private Function GetBackgroundColour(gridTheme As MatrixThemes) As Color
        Select Case gridTheme
            Case MatrixThemes.Black
                Return Color.Black
            Case MatrixThemes.Transparent
                Return Color.Transparent
            Case MatrixThemes.White
                Return Color.White

        End Select

    End Function
    ''' <summary>
    ''' The comparison is on packed ARGB integers against the current values of the Shared default
    ''' properties.
    ''' </summary>
    Public Shared Function IsDefaultColors(color1 As Integer, color2 As Integer, color3 As Integer, color4 As Integer) As Boolean
        Return (color1 = MatrixColourQuadrant1Default AndAlso color2 = MatrixColourQuadrant2Default AndAlso color3 = MatrixColourQuadrant3Default AndAlso color4 = MatrixColourQuadrant4Default)
    End Function

    ''' <summary>
    ''' In VB, a Nothing string compares equal to "", so grid slots that were never filled also give
    ''' a non-breaking space, which keeps the table cell from collapsing.
    ''' </summary>
    Private Shared Function GetHTMLCellText(ByRef matrix(,) As String, x As Integer, y As Integer) As String
        If matrix(x, y) = "" Then
            Return "&nbsp;"
        Else
            Return "<b><font face=""Arial"">" & matrix(x, y) & "</font></b>"
        End If
    End Function

    ''' <summary>
    ''' x selects the left (1) or right (2) half and y the top (1) or bottom (2) half; the table
    ''' holds half the cells per side. For a 6-cell grid with x = 2 and y = 2 it reads matrix(3..5,
    ''' 3..5); other x or y values give empty cells.
    ''' </summary>
    Private Shared Function DrawQuadrant(ByRef matrix(,) As String, matrixSize As Integer, x As Integer, y As Integer, cellSize As Integer) As String
        Dim strReturn As String = ""
        Dim tableString As String = "<table border=""1"" bordercolor=""#000000"">" & vbCrLf
        Dim tableEndString As String = "</table>" & vbCrLf
        Dim rowString As String = "<tr>" & vbCrLf
        Dim rowEndString As String = "</tr>" & vbCrLf
        Dim cellString As String = "<td width=" & """" & cellSize.ToString & """" & " height=" & """" & cellSize.ToString & """" & " align=""center"">" & vbCrLf
        Dim cellEndString As String = "</td>" & vbCrLf

        strReturn += tableString

        ' Rows are the outer loop and the matrix is indexed (column, row), matching the layout
        ' written by PlotMatrixLocations.
        For row As Integer = 0 To (matrixSize \ 2) - 1
            strReturn += rowString
            For col As Integer = 0 To (matrixSize \ 2) - 1
                strReturn += cellString
                Select Case y
                    Case 1
                        If x = 1 Then
                            strReturn += GetHTMLCellText(matrix, col, row)
                        ElseIf x = 2 Then
                            strReturn += GetHTMLCellText(matrix, col + (matrixSize \ 2), row)
                        End If
                    Case 2
                        If x = 1 Then
                            strReturn += GetHTMLCellText(matrix, col, row + (matrixSize \ 2))
                        ElseIf x = 2 Then
                            strReturn += GetHTMLCellText(matrix, col + (matrixSize \ 2), row + matrixSize \ 2)
                        End If
                End Select
                strReturn += cellEndString
            Next col
            strReturn += rowEndString
        Next row

        strReturn += tableEndString
        Return strReturn
    End Function

    ''' <summary>
    ''' Lays the string out in row order with the first index as column: character k goes to (k Mod
    ''' n, k \ n), so in a 6-cell grid index 7 lands at (1, 1).
    ''' </summary>
    Private Shared Function PlotMatrixLocations(matrixSize As Integer, CAP As String) As String(,)
        Dim scratch1, scratch2 As Integer
        If matrixSize < 1 Then
            Throw New ApplicationException("The matrix size has not been set.")
        End If

        ' VB array bounds are upper bounds, so this gives n by n slots, all starting as Nothing.
        Dim matrix(matrixSize - 1, matrixSize - 1) As String

        ' Characters past n*n would step the row index past the array; GetHTMLMatrix chooses a
        ' size large enough that this cannot happen.
        For x As Integer = 0 To CAP.Length - 1
            matrix(scratch1, scratch2) = CAP.Substring(x, 1)
            scratch1 += 1
            If scratch1 = matrixSize Then
                scratch1 = 0
                scratch2 += 1
            End If
        Next x
        Return matrix
    End Function

    ''' <summary>
    ''' Builds a complete HTML page: an outer bordered table with one cell, holding a borderless 2
    ''' by 2 table whose cells each contain one quadrant table from DrawQuadrant.
    ''' </summary>
    Public Shared Function GetHTMLMatrix(CAP As String, Optional cellSize As Integer = 35) As String
        Dim strReturn As String
        Dim cellLength As Integer
        Dim matrixSize As Integer
        Dim fontHeight As Integer = cellSize / 4
        If CAP.Length > 0 Then
            ' The square root is rounded up to an even size, so 36 gives 6 and a length such as 40
            ' or 49 gives 8, leaving the cells past the CAP empty. An empty CAP leaves the size at 0
            ' and PlotMatrixLocations throws.
            matrixSize = CInt(Math.Ceiling(Math.Sqrt(CAP.Length) / 2)) * 2
        End If

        Dim rowString As String = "<tr>" & vbCrLf
        Dim rowEndString As String = "</tr>" & vbCrLf
        Dim cellString As String = "<td>" & vbCrLf
        Dim cellEndString As String = "</td>" & vbCrLf

        ' The grid is filled once here and shared by all four DrawQuadrant calls.
        Dim matrix(,) As String = PlotMatrixLocations(matrixSize, CAP)
        strReturn = "<html><head><meta http-equiv=""Content-Type"" content=""text/html; charset=windows-1252"" url="""" name=""""><title></title></head><body>"
        strReturn += "<table border=""1"" bordercolor=""#000000"" bordercolordark=""#000000"" cellspacing=""0"" cellpadding=""0"" bordercolorlight=""#000000"">" & vbCrLf

        strReturn += rowString
        strReturn += cellString

        strReturn += "<table border=""0"" width=""100%"" height=""100%"" cellspacing=""0"" cellpadding=""0"">"
        ' Rows 1 and 2 emit the two quadrant rows: column 1 opens a cell, column 2 closes it and
        ' opens the next, and column 3 closes the second. Row 3 skips every column and only closes
        ' the last table row. Each quadrant receives (col, row) as its (x, y).
        For row As Integer = 1 To 3
            If row = 1 Then
                strReturn += rowString
            End If
            If row = 2 Then
                strReturn += rowEndString
                strReturn += rowString
            End If
            For col As Integer = 1 To 3
                Select Case row
                    Case 3
                        Continue For
                    Case Else
                        Select Case col
                            Case 1
                                strReturn += cellString
                                strReturn += DrawQuadrant(matrix, matrixSize, col, row, cellSize)
                            Case 2
                                strReturn += cellEndString
                                strReturn += cellString
                                strReturn += DrawQuadrant(matrix, matrixSize, col, row, cellSize)
                            Case 3
                                strReturn += cellEndString
                        End Select
                End Select
            Next col
            If row = 3 Then
                strReturn += rowEndString
            End If
        Next



        strReturn += "</table>"

        strReturn += cellEndString
        strReturn += rowEndString
        strReturn += "</table>"

        strReturn += "</body></html>"

        Return strReturn
    End Function

    ''' <summary>
    ''' Returns one text line per grid row, each ending in a line break, including the last.
    ''' </summary>
    Public Shared Function GenerateTextBasedMatrix(CAP As String) As String
        If String.IsNullOrEmpty(CAP) Then
            Return String.Empty
        End If
        Dim charPos As Integer = 0
        Dim strReturn As String = String.Empty


        ' Only lengths 36, 64 and 100 produce output; any other length returns an empty string.
        ' The separators shrink as the grid grows: two spaces for 6 columns, one for 8, none for
        ' 10.
        Select Case CAP.Length
            Case 36
                For y As Integer = 0 To 5
                    For x As Integer = 0 To 5
                        strReturn += CAP.Substring(charPos, 1)
                        ' No separator is written after the last character of a row.
                        If x < 5 Then strReturn += "  "
                        charPos += 1
                    Next x
                    strReturn += vbCrLf
                Next y
            Case 64
                For outerCount As Integer = 0 To 7
                    For innerCount = 0 To 7
                        strReturn += CAP.Substring(charPos, 1)
                        If innerCount < 7 Then strReturn += " "
                        charPos += 1
                    Next innerCount
                    strReturn += vbCrLf
                Next outerCount
            Case 100
                For outerCount As Integer = 0 To 9
                    For innerCount = 0 To 9
                        strReturn += CAP.Substring(charPos, 1)
                        charPos += 1
                    Next innerCount
                    strReturn += vbCrLf
                Next outerCount
        End Select

        Return strReturn

    End Function

    ''' <summary>
    ''' The cache is keyed only by size, so a later call with another font name or style but the
    ''' same size gets the cached font unchanged.
    ''' </summary>
    Private Function LoadSharedFont(fontName As String, size As Integer, style As FontStyle) As Font
        ' When the size changes, the old font, its collection and the unmanaged font bytes are all
        ' released, in that order, before a replacement is built.
        If size <> _sharedFontSize AndAlso _sharedFont IsNot Nothing Then
            _sharedFont.Dispose()
            _sharedFont = Nothing
            If _sharedFontCollection IsNot Nothing Then _sharedFontCollection.Dispose()
            If _sharedFontMemory <> IntPtr.Zero Then
                Runtime.InteropServices.Marshal.FreeCoTaskMem(_sharedFontMemory)
                _sharedFontMemory = IntPtr.Zero
            End If
        End If
        ' If LoadFont fell back to Arial, that font is cached under this size too, so later calls
        ' at the same size do not try the resource again.
        If _sharedFont Is Nothing Then
            _sharedFontCollection = New PrivateFontCollection()
            _sharedFont = LoadFont(fontName, size, style)
            _sharedFontSize = size
        End If
        Return _sharedFont
    End Function


    ''' <summary>
    ''' Reads a font file from this assembly's embedded resources and returns a font built from the
    ''' first family in the shared collection, sized in pixels.
    ''' </summary>
    Private Function LoadFont(fontName As String, size As Integer, style As FontStyle) As Font

        ' The resource name is the calling assembly's simple name, a dot, and the font file name.
        Dim assembly As Reflection.Assembly = Reflection.Assembly.GetCallingAssembly()
        Dim assemblyName As String = assembly.GetName.Name.ToString
        Try
            Using fontStream As Stream = assembly.GetManifestResourceStream(assemblyName & "." & fontName)
                Dim fontBuffer As Byte() = New Byte(fontStream.Length) {}
                fontStream.Read(fontBuffer, 0, fontStream.Length)
                ' PrivateFontCollection.AddMemoryFont needs its memory to stay valid while the
                ' font is in use, so the block is kept in a Shared field and freed only by
                ' LoadSharedFont.
                Dim pointer As IntPtr = Runtime.InteropServices.Marshal.AllocCoTaskMem(fontBuffer.Length)
                _sharedFontMemory = pointer
                Runtime.InteropServices.Marshal.Copy(fontBuffer, 0, pointer, fontBuffer.Length)
                _sharedFontCollection.AddMemoryFont(pointer, fontBuffer.Length)
            End Using

            ' GraphicsUnit.Pixel makes size a pixel height, which matches the pixel cell sizes
            ' computed by CalculateMatrixCellSize.
            Dim font As New Font(_sharedFontCollection.Families(0), size, style, GraphicsUnit.Pixel)
            Return font
        Catch ex As Exception
            ' Any failure, such as GetManifestResourceStream returning Nothing for a missing
            ' resource, gives a regular Arial font in the default point unit. Glyphs then render
            ' at a different scale; MakeChallengeMatrix logs the unit.
            Return New Font("Arial", size, FontStyle.Regular)
        End Try
    End Function

    ''' <summary>
    ''' Sets the cell size, quadrant gap and start positions for a square image of DPISize pixels.
    ''' For 448 pixels: 6 cells gives cell 70 and gap trunc((448 - 420) / 4) = 7; 8 cells gives 448
    ''' / 8.5 rounded to 53 and gap 6; 10 cells gives 42 and gap 7.
    ''' </summary>
    Private Function CalculateMatrixCellSize(DPISize As Integer, cellCount As Integer) As Integer
        Try

            ' A count of 0 means the cells per side already stored by GenerateMatrix.
            If cellCount = 0 Then cellCount = _MIPMatrixSize

            ' A count other than 6, 8 or 10 leaves cell size, gap and start positions at the
            ' values the instance already holds.
            Select Case cellCount
                Case 6
                    ' Assigning the Double quotient to an Integer field rounds it, and the gap
                    ' below is computed from that rounded value.
                    _matrixCellSize = (DPISize / 6.4)
                    _quadrantGap = CInt(Math.Truncate((DPISize - (_matrixCellSize * cellCount)) / 4))
                    _startXPosition = _quadrantGap
                    _startYPosition = _startXPosition
                    _plotCharXStart = _startXPosition
                    _plotCharYStart = _startYPosition
                Case 8
                    _matrixCellSize = (DPISize / 8.5)
                    _quadrantGap = CInt(Math.Truncate((DPISize - (_matrixCellSize * cellCount)) / 4))
                    _startXPosition = _quadrantGap
                    _startYPosition = _startXPosition
                    _plotCharXStart = _startXPosition
                    _plotCharYStart = _startYPosition
                Case 10
                    _matrixCellSize = (DPISize / 10.6)
                    _quadrantGap = CInt(Math.Truncate((DPISize - (_matrixCellSize * cellCount)) / 4))
                    _startXPosition = _quadrantGap
                    _startYPosition = _startXPosition
                    _plotCharXStart = _startXPosition
                    _plotCharYStart = _startYPosition
            End Select

            ' The result is also written to _matrixCellSize here, so the caller's assignment
            ' stores the same value again.
            Return _matrixCellSize
        Catch ex As Exception
            ' On an exception the result is 70, and gap and start fields keep whatever values they
            ' held before.
            Return 70
        End Try
    End Function

    ''' <summary>
    ''' Fills one cell square in its quadrant's colour and returns the square; PlotOTP computes the
    ''' identical square for the glyph.
    ''' </summary>
    Private Function DrawRectangle(xCoord As Integer, yCoord As Integer, quadrant As Integer, graphics As Graphics) As Rectangle

        Dim rectangleBrush As SolidBrush = Nothing
        Dim rectangleQuadrantCell As Rectangle
        Dim yQuadrantAdjustment As Integer
        Dim xQuadrantAdjustment As Integer
        Dim matrixCellScratch As Integer

        ' Quadrants are 1 top-left, 2 top-right, 3 bottom-left and 4 bottom-right, as
        ' MakeChallengeMatrix assigns them.
        Select Case quadrant
            Case 1
                yQuadrantAdjustment = _quadrantGap
                xQuadrantAdjustment = _quadrantGap
            Case 2
                yQuadrantAdjustment = _quadrantGap * 2
                xQuadrantAdjustment = _quadrantGap
            Case 3
                yQuadrantAdjustment = _quadrantGap
                xQuadrantAdjustment = _quadrantGap * 2
            Case 4
                yQuadrantAdjustment = _quadrantGap * 2
                xQuadrantAdjustment = _quadrantGap * 2

        End Select
        ' The adjustments are crossed over: the y adjustment is added to x and the x adjustment to
        ' y. As a result, quadrant 2 (right) moves two gaps in x and quadrant 3 (bottom) moves two
        ' gaps in y. With 448 pixels and 6 cells, cell (3, 0) lands at x = 210 + 7 + 14 = 231, y =
        ' 14.
        yCoord = yCoord + xQuadrantAdjustment
        xCoord = xCoord + yQuadrantAdjustment

        ' Each square is shrunk by 1% of the image size, rounded: 448 gives 4, so 70-pixel steps
        ' draw 66-pixel squares with 4-pixel seams. The quadrant seam is 4 plus one extra gap, 11
        ' pixels.
        matrixCellScratch = _matrixSizeDPI * 0.01
        rectangleQuadrantCell = New Rectangle(xCoord, yCoord, _matrixCellSize - matrixCellScratch, _matrixCellSize - matrixCellScratch)

        Try
            Select Case quadrant
                Case 1
                    rectangleBrush = New SolidBrush(_quadrant1Colour)
                Case 2
                    rectangleBrush = New SolidBrush(_quadrant2Colour)
                Case 3
                    rectangleBrush = New SolidBrush(_quadrant3Colour)
                Case 4
                    rectangleBrush = New SolidBrush(_quadrant4Colour)
                Case Else
                    rectangleBrush = New SolidBrush(_matrixMajorColour)
            End Select

            graphics.FillRectangle(rectangleBrush, rectangleQuadrantCell)
        Finally
            If rectangleBrush IsNot Nothing Then rectangleBrush.Dispose()
        End Try
        Return rectangleQuadrantCell
    End Function

    ''' <summary>
    ''' Each overload that takes no log creates a new Logfile and passes it on.
    ''' </summary>
    Public Function GenerateMatrix(matrixSize As Integer) As Bitmap
        Return GenerateMatrix(matrixSize, New Logfile)
    End Function

    Public Function GenerateMatrix(CAP As String) As Bitmap
        Return GenerateMatrix(CAP, New Logfile)
    End Function

    ''' <summary>
    ''' Draws an empty grid of the given cells per side: no characters, and the bitmap keeps its
    ''' default resolution.
    ''' </summary>
    Public Function GenerateMatrix(matrixSize As Integer, log As Logfile) As Bitmap

        log.AddHeader1("GenerateMatrix")
        log.AddText("Received values : matrixSize                  = " & matrixSize, True, "GenerateMatrix")
        ' Only 6, 8 or 10 are accepted; CalculateMatrixCellSize has layouts for these counts
        ' alone.
        If Not (matrixSize = 6 Or matrixSize = 8 Or matrixSize = 10) Then
            Throw New ApplicationException("Unable to generate blank Matrix as an invalid matrix size was provided.")
        End If

        _MIPMatrixSize = matrixSize
        log.AddText("Calling CalculateMatrixCellSize(" & _matrixSizeDPI & "," & _MIPMatrixSize & ")", True, "GenerateMatrix")
        _matrixCellSize = CalculateMatrixCellSize(_matrixSizeDPI, _MIPMatrixSize)
        log.AddText("_matrixCellSize: " & _matrixCellSize, True, "GenerateMatrix")
        log.AddText("Calling MakeChallengeMatrix("""""", " & _MIPMatrixSize & "," & _matrixSizeDPI & ", log)", True, "GenerateMatrix")
        Return MakeChallengeMatrix("", _MIPMatrixSize, _matrixSizeDPI, 1.0, log)

    End Function

    ''' <summary>
    ''' Same as the overload above, except that a resolution above 1 is passed through and set on
    ''' the bitmap as its DPI; this does not change the pixel size.
    ''' </summary>
    Public Function GenerateMatrix(matrixSize As Integer, resolution As Single, log As Logfile) As Bitmap

        log.AddHeader1("GenerateMatrix")
        log.AddText("Received values : matrixSize                  = " & matrixSize, True, "GenerateMatrix")
        log.AddText("Received values : resolution                  = " & resolution, True, "GenerateMatrix")
        If Not (matrixSize = 6 Or matrixSize = 8 Or matrixSize = 10) Then
            Throw New ApplicationException("Unable to generate blank Matrix as an invalid matrix size was provided.")
        End If

        _MIPMatrixSize = matrixSize
        log.AddText("Calling CalculateMatrixCellSize(" & _matrixSizeDPI & "," & _MIPMatrixSize & ")", True, "GenerateMatrix")
        _matrixCellSize = CalculateMatrixCellSize(_matrixSizeDPI, _MIPMatrixSize)
        log.AddText("_matrixCellSize: " & _matrixCellSize, True, "GenerateMatrix")
        log.AddText("Calling MakeChallengeMatrix("""""", " & _MIPMatrixSize & "," & _matrixSizeDPI & ", log)", True, "GenerateMatrix")
        Return MakeChallengeMatrix("", _MIPMatrixSize, _matrixSizeDPI, resolution, log)

    End Function

    ''' <summary>
    ''' Draws a grid filled with the characters of the string, one per cell in row order.
    ''' </summary>
    Public Function GenerateMatrix(CAP As String, log As Logfile) As Bitmap


        log.AddHeader1("GenerateMatrix")
        log.AddText("Received values : CAP                  = " & CAP, True, "GenerateMatrix")

        If String.IsNullOrEmpty(CAP) Then
            Throw New ApplicationException("Unable to generate Matrix as no CAP was provided.")
        End If

        ' The length must be a square with an accepted side: 36, 64 or 100.
        If Not (CAP.Length = 36 Or CAP.Length = 64 Or CAP.Length = 100) Then
            Throw New ApplicationException("Unable to generate Matrix as an invalid CAP was provided.")
        End If

        ' The square root (6, 8 or 10) is exact, so the conversion to Integer loses nothing.
        _MIPMatrixSize = Math.Sqrt(CAP.Length)
        log.AddText("Calling CalculateMatrixCellSize(" & _matrixSizeDPI & "," & _MIPMatrixSize & ")", True, "GenerateMatrix")
        _matrixCellSize = CalculateMatrixCellSize(_matrixSizeDPI, _MIPMatrixSize)
        log.AddText("_matrixCellSize: " & _matrixCellSize, True, "GenerateMatrix")
        log.AddText("Calling MakeChallengeMatrix(" & CAP & ", " & _MIPMatrixSize & "," & _matrixSizeDPI & ", log)", True, "GenerateMatrix")
        Return MakeChallengeMatrix(CAP, _MIPMatrixSize, _matrixSizeDPI, 1, log)

    End Function

    ''' <summary>
    ''' Writes one string centred in the same shrunk square that DrawRectangle fills, using the same
    ''' crossed quadrant offsets. Any failure is logged and rethrown as an ApplicationException
    ''' carrying the original message.
    ''' </summary>
    Private Sub PlotOTP(xCoord As Integer,
                        yCoord As Integer,
                        drawString As String,
                        quadrant As Integer,
                        drawBrush As SolidBrush,
                        drawFormat As StringFormat,
                        font As Font,
                        graphics As Graphics,
                        log As Logfile)

        Dim rectangleQuadrantCell As Rectangle
        Dim yQuadrantAdjustment As Integer
        Dim xQuadrantAdjustment As Integer
        Dim matrixCellScratch As Integer


        log.AddHeader2("PlotOTP")

        Try
            Select Case quadrant
                Case 1
                    yQuadrantAdjustment = _quadrantGap
                    xQuadrantAdjustment = _quadrantGap
                Case 2
                    yQuadrantAdjustment = _quadrantGap * 2
                    xQuadrantAdjustment = _quadrantGap
                Case 3
                    yQuadrantAdjustment = _quadrantGap
                    xQuadrantAdjustment = _quadrantGap * 2
                Case 4
                    yQuadrantAdjustment = _quadrantGap * 2
                    xQuadrantAdjustment = _quadrantGap * 2

            End Select
            ' These offsets must stay identical to those in DrawRectangle, or glyphs drift off
            ' their squares.
            yCoord = yCoord + xQuadrantAdjustment
            xCoord = xCoord + yQuadrantAdjustment

            matrixCellScratch = _matrixSizeDPI * 0.01
            log.AddText("New Rectangle(" & xCoord & ", " & yCoord & ", " & _matrixCellSize & " - " & matrixCellScratch & ", " & _matrixCellSize & " - " & matrixCellScratch & ")", True, "PlotOTP")
            rectangleQuadrantCell = New Rectangle(xCoord, yCoord, _matrixCellSize - matrixCellScratch, _matrixCellSize - matrixCellScratch)

            log.AddText("Calling DrawString(" & drawString & ")", True, "PlotOTP")
            ' An empty string, used for blank grids and cells past the end of the string, draws
            ' nothing.
            graphics.DrawString(drawString, font, drawBrush, rectangleQuadrantCell, drawFormat)

        Catch ex As Exception
            log.AddText("Main Try Error: " & ex.ToString, True, "PlotOTP")
            Throw New ApplicationException("An error occured plotting OTP character to Grid. " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Builds a square bitmap of dpiSetting pixels, fills it with the background colour, then for
    ''' each cell fills the coloured square and draws its character. The caller owns the returned
    ''' bitmap.
    ''' </summary>
    Private Function MakeChallengeMatrix(OTP As String, matrixSize As Integer, dpiSetting As Integer, resolution As Single, log As Logfile) As Bitmap
        Dim xCount, yCount As Integer
        Dim quadrant As Integer

        log.AddHeader2("MakeChallengeMatrix")
        log.AddText("Received values : OTP                  = " & OTP, True, "MakeChallengeMatrix")
        log.AddText("                  matrixSize           = " & matrixSize, True, "MakeChallengeMatrix")
        log.AddText("                  dpiSetting           = " & dpiSetting, True, "MakeChallengeMatrix")
        log.AddText("_quadrantGap: " & _quadrantGap, True, "MakeChallengeMatrix")
        log.AddText("_matrixSizeDPI: " & _matrixSizeDPI, True, "MakeChallengeMatrix")

        Dim returnBitmap As Bitmap = Nothing
        Dim fontColour As SolidBrush = Nothing
        Dim rectangleText As RectangleF
        Dim xPos, yPos As Integer
        Dim xPosAdjustment, yPosAdjustment As Integer
        Dim matrixFontSize As Integer
        Dim stringFormat As StringFormat = Nothing
        Dim gridChar As String
        Dim otpCount As Integer

        Dim rows As Integer = matrixSize - 1
        Dim columns As Integer = matrixSize - 1
        Dim halfMatrixDim As Integer = matrixSize \ 2

        Try
            ' The Bitmap arguments are pixel width and height; the DPI value is not metadata here.
            returnBitmap = New Bitmap(dpiSetting, dpiSetting)

            ' Only a resolution above 1 is applied, so the 1 passed by the other overloads keeps
            ' the bitmap's default DPI.
            If resolution > 1 Then
                returnBitmap.SetResolution(resolution, resolution)
            End If

            Using graphics1 As Graphics = Graphics.FromImage(returnBitmap)
                Dim rectangleImage As New Rectangle(0, 0, dpiSetting, dpiSetting)

                Using backgroundColor As New SolidBrush(_backColour)
                    graphics1.FillRectangle(backgroundColor, rectangleImage)
                End Using

                ' Glyph height is about half a cell: 70 / 1.95 rounds to 36 pixels, 53 gives 27
                ' and 42 gives 22.
                matrixFontSize = _matrixCellSize / 1.95
                Dim matrixFont As Font = LoadSharedFont("OpenSans-CondBold.ttf", matrixFontSize, FontStyle.Bold)

                log.AddText(String.Format("Using matrixFontSize: {0}", matrixFontSize), True, "MakeChallengeMatrix")
                log.AddText(String.Format("Using font unit: {0}", matrixFont.Unit), True, "MakeChallengeMatrix")

                graphics1.TextRenderingHint = TextRenderingHint.AntiAliasGridFit


                ' Text uses the background colour so characters appear cut out of the coloured
                ' squares; a transparent background gives white text instead. Color equality also
                ' compares the named-colour state, so only Color.Transparent itself matches here.
                Dim fontDrawColor As Color = If(_backColour = Color.Transparent, Color.White, _backColour)
                fontColour = New SolidBrush(fontDrawColor)

                stringFormat = New StringFormat()
                stringFormat.FormatFlags = StringFormatFlags.FitBlackBox
                stringFormat.LineAlignment = StringAlignment.Center
                stringFormat.Alignment = StringAlignment.Center


                ' Rows are the outer loop, so characters fill the grid left to right, then top to
                ' bottom, as in the HTML and text layouts.
                For yCount = 0 To rows
                    For xCount = 0 To columns

                        ' Cells with an index below half the cells per side are in the left or top
                        ' half: in a 6-cell grid, columns 0 to 2 are left and 3 to 5 are right.
                        If xCount < halfMatrixDim Then
                            If yCount < halfMatrixDim Then
                                quadrant = 1
                            Else
                                quadrant = 3
                            End If
                        Else
                            If yCount < halfMatrixDim Then
                                quadrant = 2
                            Else
                                quadrant = 4
                            End If

                        End If

                        ' The counter is incremented before use because Mid is 1-based, so the
                        ' first cell takes the first character.
                        otpCount += 1
                        xPos = xCount * _matrixCellSize
                        yPos = yCount * _matrixCellSize
                        xPosAdjustment = xPos + _quadrantGap
                        yPosAdjustment = yPos + _quadrantGap

                        rectangleText = DrawRectangle(xPosAdjustment, yPosAdjustment, quadrant, graphics1)

                        ' A non-empty string shorter than the grid is not possible through
                        ' GenerateMatrix, but Mid would return "" for positions past its end.
                        If OTP.Length > 0 Then
                            gridChar = Mid(OTP, otpCount, 1)
                        Else
                            gridChar = ""
                        End If
                        PlotOTP(xPosAdjustment, yPosAdjustment, gridChar, quadrant, fontColour, stringFormat, matrixFont, graphics1, log)
                    Next xCount
                Next yCount
                ' Returning inside the Using block disposes the Graphics but not the bitmap. The
                ' shared font is not disposed, since LoadSharedFont owns it.
                Return returnBitmap
            End Using
        Catch ex As Exception
            log.AddText("Main Try Error: " & ex.ToString, True, "MakeChallengeMatrix")
            ' On any failure, the partly drawn bitmap is disposed before the exception is
            ' rethrown, so the caller receives no bitmap. The Finally block then disposes the
            ' brush and string format.
            If returnBitmap IsNot Nothing Then returnBitmap.Dispose()
            Throw
        Finally
            If fontColour IsNot Nothing Then fontColour.Dispose()
            If stringFormat IsNot Nothing Then stringFormat.Dispose()
        End Try

    End Function

End Class
End Namespace
