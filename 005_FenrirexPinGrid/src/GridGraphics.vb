' Renders a square grid of characters split into four coloured quadrants, as a bitmap, as an HTML
' page or as plain text. For the bitmap, the constructor fixes the image size in pixels, the
' quadrant colours and the background. GenerateMatrix then checks the requested size or CAP length
' and stores the grid size, and CalculateMatrixCellSize turns image size and grid size into the
' cell size and quadrant gap fields. MakeChallengeMatrix walks every cell and calls DrawRectangle
' and PlotOTP, which both read those fields, so the size calculation must run before drawing. The
' HTML path is shared and stateless: GetHTMLMatrix sizes a 2-D array, PlotMatrixLocations fills
' it, and DrawQuadrant emits one nested table per quadrant.
Option Explicit On 
Option Strict On

Imports System.Drawing
Imports System.Drawing.Imaging
Imports System.Drawing.Text
Imports System.IO
Imports System.Reflection
Imports System.Runtime.InteropServices

''' <summary>
''' Each GenerateMatrix call overwrites the cell size, gap and grid size fields of the instance, so
''' two renders on one instance at the same time would share and overwrite each other's layout.
''' </summary>
Public Class GridGraphics

#Region " Globals "
    ''' <summary>
    ''' The theme chooses the fill colour of the whole bitmap through GetBackgroundColour, where
    ''' Transparent leaves the image background see-through.
    ''' </summary>
    Public Enum MatrixThemes
        White
        Transparent
        Black
    End Enum


    Private _imageRows1 As Integer
    ''' <summary>
    ''' Spacing in pixels that DrawRectangle and PlotOTP add once or twice to each cell position,
    ''' depending on its quadrant, to separate the quadrants and leave a margin.
    ''' </summary>
    Private _quadrantGap As Integer = 0
    Private _startYPosition As Integer
    Private _startXPosition As Integer
    Private _plotCharXStart As Integer
    Private _plotCharYStart As Integer
    Private _fontStyle As FontStyle = FontStyle.Regular
    Private _quadrant1Colour As Color
    Private _quadrant2Colour As Color
    Private _quadrant3Colour As Color
    Private _quadrant4Colour As Color
    ''' <summary>
    ''' Grid width in cells (6, 8 or 10), set by GenerateMatrix and read by CalculateMatrixCellSize
    ''' when it is given a count of 0.
    ''' </summary>
    Private _MIPMatrixSize As Integer
    Private _matrixSizeDPI As Integer
    ''' <summary>
    ''' Side of one cell slot in pixels; drawn squares are slightly smaller because DrawRectangle
    ''' subtracts one percent of the image size.
    ''' </summary>
    Private _matrixCellSize As Integer
    Private _matrixFontSize As Integer
    Private _matrixMajorColour As Color
    Private _matrixMinorColour As Color
    Private _matrixBarColour As Color
    Private _matrixTheme As MatrixThemes
    ''' <summary>
    ''' Kept in step with the theme by the constructor and MatrixTheme, but BackgroundColour can set
    ''' it to any colour independently.
    ''' </summary>
    Private _backColour As Color

#End Region

    ''' <summary>
    ''' Initializes a new instance of the GridGraphics class using default values for the parameters.
    ''' </summary>
    Public Sub New(ByVal matrixSizeDPI As Integer)
        ' Uses the White theme and whatever shared default quadrant colours are in force at the
        ' moment of construction.
        Me.New(MatrixThemes.White, matrixSizeDPI)
    End Sub

    ''' <summary>
    ''' Initializes a new instance of the GridGraphics class, using default values for the matrix quadrant colours.
    ''' </summary>
    ''' <param name="theme">Background theme to apply to generated images.</param>
    ''' <param name="matrixSizeDPI">The resolution of the generated images.</param>
    Public Sub New(ByVal theme As MatrixThemes, ByVal matrixSizeDPI As Integer)
        'Create using defaults for colours.
        Me.New(theme, matrixSizeDPI, MatrixColourQuadrant1Default, MatrixColourQuadrant2Default, MatrixColourQuadrant3Default, MatrixColourQuadrant4Default)
    End Sub

    ''' <summary>
    ''' Initializes a new instance of the PinGrid.GridGraphics class.
    ''' </summary>
    ''' <param name="theme">Background theme to apply to generated images.</param>
    ''' <param name="matrixSizeDPI">The resolution of the generated images.</param>
    ''' <param name="matrixColourQuadrant1">The colour to apply to quadrant 1 in the matrix.</param>
    ''' <param name="matrixColourQuadrant2">The colour to apply to quadrant 2 in the matrix.</param>
    ''' <param name="matrixColourQuadrant3">The colour to apply to quadrant 3 in the matrix.</param>
    ''' <param name="matrixColourQuadrant4">The colour to apply to quadrant 4 in the matrix.</param>
    Public Sub New(ByVal theme As MatrixThemes, ByVal matrixSizeDPI As Integer, ByVal matrixColourQuadrant1 As Integer, ByVal matrixColourQuadrant2 As Integer, ByVal matrixColourQuadrant3 As Integer, ByVal matrixColourQuadrant4 As Integer)
        MyClass._matrixSizeDPI = matrixSizeDPI
        ' Provisional value for a 6-cell grid, for example 320 / 6.4 = 50 pixels;
        ' CalculateMatrixCellSize replaces it before any drawing.
        MyClass._matrixCellSize = CInt(matrixSizeDPI / 6.4)
        ' The integer is read as ARGB, so a value taken from ToArgb keeps its alpha, while an
        ' integer whose top byte is zero gives a fully transparent quadrant.
        MyClass._quadrant1Colour = Color.FromArgb(matrixColourQuadrant1)
        MyClass._quadrant2Colour = Color.FromArgb(matrixColourQuadrant2)
        MyClass._quadrant3Colour = Color.FromArgb(matrixColourQuadrant3)
        MyClass._quadrant4Colour = Color.FromArgb(matrixColourQuadrant4)
        MyClass._matrixTheme = theme
        MyClass._backColour = Me.GetBackgroundColour(theme)
    End Sub

    'Default values
    Private Shared _MatrixColourQuadrant1Default As Integer = Color.FromArgb(241, 81, 27).ToArgb
    Private Shared _MatrixColourQuadrant2Default As Integer = Color.FromArgb(128, 204, 40).ToArgb
    Private Shared _MatrixColourQuadrant3Default As Integer = Color.FromArgb(0, 173, 239).ToArgb
    Private Shared _MatrixColourQuadrant4Default As Integer = Color.FromArgb(251, 188, 9).ToArgb
    Public Shared Property MatrixColourQuadrant1Default() As Integer
        Get
            Return _MatrixColourQuadrant1Default
        End Get
        Set(ByVal value As Integer)
            _MatrixColourQuadrant1Default = value
        End Set
    End Property
    Public Shared Property MatrixColourQuadrant2Default() As Integer
        Get
            Return _MatrixColourQuadrant2Default
        End Get
        Set(ByVal value As Integer)
            _MatrixColourQuadrant2Default = value
        End Set
    End Property
    Public Shared Property MatrixColourQuadrant3Default() As Integer
        Get
            Return _MatrixColourQuadrant3Default
        End Get
        Set(ByVal value As Integer)
            _MatrixColourQuadrant3Default = value
        End Set
    End Property
    Public Shared Property MatrixColourQuadrant4Default() As Integer
        Get
            Return _MatrixColourQuadrant4Default
        End Get
        Set(ByVal value As Integer)
            _MatrixColourQuadrant4Default = value
        End Set
    End Property

    ''' <summary>
    ''' Setting this does not recompute the cell size; the next GenerateMatrix call derives cell
    ''' size and gap from the new value.
    ''' </summary>
    Public Property MatrixSizeDPI() As Integer
        Get
            Return MyClass._matrixSizeDPI
        End Get
        Set(ByVal value As Integer)
            MyClass._matrixSizeDPI = value
        End Set
    End Property

    Public Property MatrixTheme() As MatrixThemes
        Get
            Return MyClass._matrixTheme
        End Get
        Set(ByVal value As MatrixThemes)
            MyClass._matrixTheme = value
            ' Setting the theme overwrites any colour previously given through BackgroundColour.
            MyClass._backColour = Me.GetBackgroundColour(value)
        End Set
    End Property

    ''' <summary>
    ''' Gets or set the colour of images' backgrounds. Value should be present as an integer.
    ''' </summary>
    ''' <value>Integer value representing the desired colour.</value>
    ''' <returns>Integer value representing the colour.</returns>
    Public Property BackgroundColour() As Integer
        Get
            ' Changing the background here leaves MatrixTheme unchanged, so the theme property may
            ' no longer describe the actual background.
            Return MyClass._backColour.ToArgb
        End Get
        Set(ByVal value As Integer)
            MyClass._backColour = Color.FromArgb(value)
        End Set
    End Property
    ''' <summary>
    ''' Gets or set the colour that is applied to quadrant 1 of images.
    ''' </summary>
    ''' <value>Integer value representing the desired colour.</value>
    ''' <returns>Integer value representing the colour.</returns>
    Public Property MatrixColourQuadrant1() As Integer
        Get
            Return MyClass._quadrant1Colour.ToArgb
        End Get
        Set(ByVal value As Integer)
            MyClass._quadrant1Colour = Color.FromArgb(value)
        End Set
    End Property

    ''' <summary>
    ''' Gets or set the colour that is applied to quadrant 2 of images.
    ''' </summary>
    ''' <value>Integer value representing the desired colour.</value>
    ''' <returns>Integer value representing the colour.</returns>
    Public Property MatrixColourQuadrant2() As Integer
        Get
            Return MyClass._quadrant2Colour.ToArgb
        End Get
        Set(ByVal value As Integer)
            MyClass._quadrant2Colour = Color.FromArgb(value)
        End Set
    End Property

    ''' <summary>
    ''' Gets or set the colour that is applied to quadrant 3 of images.
    ''' </summary>
    ''' <value>Integer value representing the desired colour.</value>
    ''' <returns>Integer value representing the colour.</returns>
    Public Property MatrixColourQuadrant3() As Integer
        Get
            Return MyClass._quadrant3Colour.ToArgb
        End Get
        Set(ByVal value As Integer)
            MyClass._quadrant3Colour = Color.FromArgb(value)
        End Set
    End Property

    ''' <summary>
    ''' Gets or set the colour that is applied to quadrant 4 of images.
    ''' </summary>
    ''' <value>Integer value representing the desired colour.</value>
    ''' <returns>Integer value representing the colour.</returns>
    Public Property MatrixColourQuadrant4() As Integer
        Get
            Return MyClass._quadrant4Colour.ToArgb
        End Get
        Set(ByVal value As Integer)
            MyClass._quadrant4Colour = Color.FromArgb(value)
        End Set
    End Property

    ''' <summary>
    ''' A value outside the three enum members matches no case and the function falls through,
    ''' returning the default Color value.
    ''' </summary>
    Private Function GetBackgroundColour(ByVal gridTheme As MatrixThemes) As Color
        Select Case gridTheme
            Case MatrixThemes.Black
                Return Color.Black
            Case MatrixThemes.Transparent
                Return Color.Transparent
            Case MatrixThemes.White
                Return Color.White
        End Select
    End Function

#Region " HTML Challenge Matrix functions "

    Private Shared Function GetHTMLCellText(ByRef matrix(,) As String, ByVal x As Integer, ByVal y As Integer) As String
        ' VB string equality treats Nothing as equal to "", so array slots never written by
        ' PlotMatrixLocations render as a non-breaking space.
        If matrix(x, y) = "" Then
            Return "&nbsp;"
        Else
            Return ("<b><font face=""Arial"">" & matrix(x, y) & "</font></b>")
        End If
    End Function

    ''' <summary>
    ''' Emits one quadrant as its own table: x picks the column half (1 left, 2 right) and y the row
    ''' half (1 top, 2 bottom) of the matrix, which is indexed as (column, row).
    ''' </summary>
    Private Shared Function DrawQuadrant(ByRef matrix(,) As String, ByVal matrixSize As Integer, ByVal x As Integer, ByVal y As Integer, ByVal cellSize As Integer) As String
        Dim s As String = ""
        Dim startTable, endTable As String
        Dim startRow, endRow As String
        Dim startCell, endCell As String
        Dim i, j As Integer

        startTable = "<table border=""1"" bordercolor=""#000000"">" & vbCrLf
        endTable = "</table>" & vbCrLf
        startRow = "<tr>" & vbCrLf
        endRow = "</tr>" & vbCrLf
        startCell = "<td width=""" & cellSize.ToString & """ height=""" & cellSize.ToString & """ align=""center"">" & vbCrLf
        endCell = "</td>" & vbCrLf

        s &= startTable
        ' Each quadrant is half the matrix wide and high; for a 6-cell matrix with x = 2 and y = 1
        ' the loops read columns 3 to 5 of rows 0 to 2.
        For j = 0 To matrixSize \ 2 - 1
            s &= startRow
            For i = 0 To matrixSize \ 2 - 1
                s &= startCell
                ' Any x or y other than 1 or 2 still produces the table and cells, but every cell
                ' stays empty.
                Select Case y
                    Case 1
                        If x = 1 Then
                            s &= GetHTMLCellText(matrix, i, j)
                        ElseIf x = 2 Then
                            s &= GetHTMLCellText(matrix, i + matrixSize \ 2, j)
                        End If
                    Case 2
                        If x = 1 Then
                            s &= GetHTMLCellText(matrix, i, j + matrixSize \ 2)
                        ElseIf x = 2 Then
                            s &= GetHTMLCellText(matrix, i + matrixSize \ 2, j + matrixSize \ 2)
                        End If
                End Select
                s &= endCell
            Next
            s &= endRow
        Next
        s &= endTable
        Return s
    End Function

    ''' <summary>
    ''' Lays the CAP into the array row by row, filling columns left to right and wrapping to the
    ''' next row when a row is full.
    ''' </summary>
    Private Shared Sub PlotMatrixLocations(ByVal matrixSize As Integer, ByRef matrix(,) As String, ByVal CAP As String)
        Dim x, y As Integer
        If matrixSize = 0 Then Throw New ApplicationException("The matrix has not been set.")
        ' Because matrix is ByRef, ReDim replaces the caller's array with a fresh one whose
        ' unfilled slots stay Nothing.
        ReDim matrix(matrixSize - 1, matrixSize - 1)
        For i As Integer = 0 To CAP.Length - 1
            matrix(x, y) = CAP.Substring(i, 1)
            x += 1
            ' With a matrix size of 6, character index 7 lands at column 1 of row 1; GetHTMLMatrix
            ' sizes the matrix so the CAP never runs past the last row.
            If x = matrixSize Then
                x = 0
                y += 1
            End If
        Next
    End Sub

    ''' <summary>
    ''' Creates an HTML version of the challenge matrix.
    ''' </summary>
    ''' <param name="CAP">The CAP to include in the HTML</param>
    ''' <param name="cellSize">The starting cell size. Defaults to 35px.</param>
    ''' <returns>String of valid HTML</returns>
    Public Shared Function GetHTMLMatrix(ByVal CAP As String, Optional ByVal cellSize As Integer = 35) As String
        Dim matrix(,) As String
        Dim HTMLGrid As String
        Dim cellBorder As Integer = CInt(cellSize / 4)
        Dim matrixSize As Integer
        ' The square root is rounded up to an even size, so 36 gives 6. A 33-character CAP also
        ' gives 6 and leaves the last three cells empty. A 42- or 49-character CAP gives 8. An
        ' empty CAP leaves the size at 0, which PlotMatrixLocations rejects.
        If CAP.Length > 0 Then matrixSize = CInt(Math.Ceiling(Math.Sqrt(CAP.Length) / 2)) * 2
        Dim startRow, endRow As String
        Dim startCell, endCell As String

        startRow = "<tr>" & vbCrLf
        endRow = "</tr>" & vbCrLf
        startCell = "<td>" & vbCrLf
        endCell = "</td>" & vbCrLf

        ' Must run before any DrawQuadrant call, which reads the filled array; it throws when the
        ' CAP was empty and the size stayed 0.
        PlotMatrixLocations(matrixSize, matrix, CAP)

        HTMLGrid = "<html><head><meta http-equiv=""Content-Type"" content=""text/html; charset=windows-1252"" url="""" name=""""><title></title></head><body>"

        ' The page is one outer bordered table holding a single cell, which holds a borderless 2
        ' by 2 table whose four cells each hold a quadrant table.
        HTMLGrid &= "<table border=""1"" bordercolor=""#000000"" bordercolordark=""#000000"" cellspacing=""0"" cellpadding=""0"" bordercolorlight=""#000000"">" & vbCrLf
        HTMLGrid &= startRow

        HTMLGrid &= startCell

        HTMLGrid &= "<table border=""0"" width=""100%"" height=""100%"" cellspacing=""0"" cellpadding=""0"">"

        ' Row 1 opens the first table row, row 2 closes it and opens the second, and row 3 only
        ' closes the second row, so exactly two rows are emitted.
        For row As Integer = 1 To 3
            If row = 1 Then HTMLGrid &= startRow
            If row = 2 Then
                HTMLGrid &= endRow
                HTMLGrid &= startRow
            End If

            ' Column 1 opens a cell with the quadrant for (col, row), column 2 closes it and opens
            ' the next, and column 3 only closes the last cell, giving two quadrants per row.
            For col As Integer = 1 To 3
                If row = 3 Then
                    Continue For
                Else
                    Select Case col
                        Case 1
                            HTMLGrid &= startCell
                            HTMLGrid &= DrawQuadrant(matrix, matrixSize, col, row, cellSize)
                        Case 2
                            HTMLGrid &= endCell
                            HTMLGrid &= startCell
                            HTMLGrid &= DrawQuadrant(matrix, matrixSize, col, row, cellSize)
                        Case 3
                            HTMLGrid &= endCell
                    End Select
                End If
            Next
            If row = 3 Then
                HTMLGrid &= endRow
            End If
        Next
        ' Closes the inner 2 by 2 table first, then the outer cell, row and table, mirroring the
        ' order they were opened.
        HTMLGrid &= "</table>"
        HTMLGrid &= endCell
        HTMLGrid &= endRow
        HTMLGrid &= "</table>"
        HTMLGrid &= "</body></html>"

        Return HTMLGrid

    End Function

#End Region


    ''' <summary>
    ''' Writes the CAP as lines of characters, one line per grid row, each ending with a line break,
    ''' including the last.
    ''' </summary>
    Public Shared Function GenerateTextBasedMatrix(ByVal CAP As String) As String
        Dim i As Integer
        Dim s As String
        ' VB equality also treats Nothing as "", so a missing CAP returns an empty string instead
        ' of failing on Length.
        If CAP = "" Then Return ""

        Select Case CAP.Length
            Case 36
                i = 0
                s = ""

                ' A 6 by 6 grid separates characters with two spaces, the 8 by 8 grid with one,
                ' and the 10 by 10 grid with none.
                For row As Integer = 0 To 5
                    For col As Integer = 0 To 5
                        s &= CAP.Substring(i, 1)
                        If col < 5 Then
                            s &= "  "
                        End If
                        i += 1
                    Next
                    s &= vbCrLf
                Next
                Return s

            Case 64
                i = 0
                s = ""

                For row As Integer = 0 To 7
                    For col As Integer = 0 To 7
                        s &= CAP.Substring(i, 1)
                        If col < 7 Then
                            s &= " "
                        End If
                        i += 1
                    Next
                    s &= vbCrLf
                Next
                Return s

            Case 100
                i = 0
                s = ""

                For row As Integer = 0 To 9
                    For col As Integer = 0 To 9
                        s &= CAP.Substring(i, 1)
                        i += 1
                    Next
                    s &= vbCrLf
                Next
                Return s
        End Select
        ' Any length other than 36, 64 or 100 gives an empty string rather than an error.
        Return ""
    End Function

    ''' <summary>
    ''' Loads a font with the name specified by the FontName parameter. The font is loaded strictly from 
    ''' specially provided resources and not the local font cache. The 'fontName' should represent a ttf 
    ''' file that has been added to the project.
    ''' 
    ''' See: http://www.codeproject.com/Articles/411119/Adding-a-Custom-Font-to-a-Bitmap
    ''' </summary>
    ''' <param name="fontName">Filename of the font to load. Should include the extension.</param>
    Private Function LoadFont(ByVal fontName As String, ByVal size As Integer, ByVal style As FontStyle) As Font
        ' The resource is looked up in the assembly that called this method, which is where the
        ' font file is expected to be embedded.
        Dim assembly As Assembly = Reflection.Assembly.GetCallingAssembly
        Dim pfc As New PrivateFontCollection
        Dim assemblyName = assembly.GetName().Name.ToString

        Try
            ' The manifest name is the assembly's simple name, a dot, then fontName; a missing
            ' resource yields no stream and ends in the catch below.
            Using fontStream As Stream = assembly.GetManifestResourceStream(assemblyName & "." & fontName)
                Dim fontdata As Byte() = New Byte(CInt(fontStream.Length)) {}
                fontStream.Read(fontdata, 0, CInt(fontStream.Length))
                Dim fontMemory As IntPtr = Marshal.AllocCoTaskMem(fontdata.Length)
                Marshal.Copy(fontdata, 0, fontMemory, fontdata.Length)
                pfc.AddMemoryFont(fontMemory, fontdata.Length)
                Marshal.FreeCoTaskMem(fontMemory)
            End Using

            ' Uses the first family in the collection, which holds only the font just added.
            Return New Font(pfc.Families(0), size, style)
        Catch ex As Exception
            'If something goes wrong, return the Arial font.
            Return New Font("Arial", size, FontStyle.Bold)
        End Try
    End Function

    ''' <summary>
    ''' Derives the cell size and quadrant gap from the image size and grid width, storing them in
    ''' fields that DrawRectangle, PlotOTP and MakeChallengeMatrix read.
    ''' </summary>
    Private Function CalculateMatrixCellSize(ByVal DPISize As Integer, ByVal cellCount As Integer) As Integer
        Try
            ' A count of 0 means use the grid size already stored by GenerateMatrix.
            If cellCount = 0 Then cellCount = _MIPMatrixSize
            Select Case cellCount
                Case 6
                    _matrixCellSize = CInt(DPISize / 6.4)
                    _matrixFontSize = CInt(_matrixCellSize / 3)
                    ' At 320 pixels: cell 320 / 6.4 = 50, six cells take 300, and (320 - 300) / 4
                    ' gives a gap of 5.
                    _quadrantGap = CInt(Math.Truncate((CInt(DPISize - (_matrixCellSize * cellCount))) / 4))
                    _startXPosition = _quadrantGap
                    _startYPosition = _startXPosition
                    _plotCharXStart = _startXPosition
                    _plotCharYStart = _startYPosition

                Case 8
                    ' At 320 pixels: 320 / 8.5 rounds to 38, eight cells take 304, and (320 - 304)
                    ' / 4 gives a gap of 4.
                    _matrixCellSize = CInt(DPISize / 8.5)
                    _matrixFontSize = CInt(_matrixCellSize / 3)
                    _quadrantGap = CInt(Math.Truncate((CInt(DPISize - (_matrixCellSize * cellCount))) / 4))
                    _startXPosition = _quadrantGap
                    _startYPosition = _startXPosition
                    _plotCharXStart = _startXPosition
                    _plotCharYStart = _startYPosition

                Case 10
                    _matrixCellSize = CInt(DPISize / 10.6)
                    _matrixFontSize = CInt(_matrixCellSize / 3)
                    ' For 320 pixels this gives cells of 30, 300 pixels of cells and a gap of 5.
                    _quadrantGap = CInt(Math.Truncate((CInt(DPISize - (_matrixCellSize * cellCount))) / 4))
                    _startXPosition = _quadrantGap
                    _startYPosition = _startXPosition
                    _plotCharXStart = _startXPosition
                    _plotCharYStart = _startYPosition

                ' Any other count changes no field, so the cell size and gap from the
                ' constructor or the previous call stay in effect.
                Case Else
                    'Nothing to do.
            End Select
            Return _matrixCellSize
        Catch ex As Exception
            ' On any exception the fields may be partly updated and the fixed cell size of 70 is
            ' returned.
            Return 70
        End Try

    End Function

    ''' <summary>
    ''' Fills one cell square in its quadrant colour and returns its bounds; PlotOTP computes the
    ''' same rectangle so the character is centred on this square.
    ''' </summary>
    Private Function DrawRectangle(ByVal xCoord As Integer, ByVal yCoord As Integer, ByVal quadrant As Integer, ByVal graphics As Graphics) As Rectangle
        Dim xOffset, yOffset As Integer

        ' Left quadrants shift by one gap and right ones by two, top by one and bottom by two,
        ' which opens a gap-wide strip between the quadrant halves.
        Select Case quadrant
            Case 1 'Top Left.
                xOffset = _quadrantGap
                yOffset = _quadrantGap
            Case 2 'Top Right.
                xOffset = _quadrantGap * 2
                yOffset = _quadrantGap
            Case 3 'Bottom Left.
                xOffset = _quadrantGap
                yOffset = _quadrantGap * 2
            Case 4 'Bottom Right.
                xOffset = _quadrantGap * 2
                yOffset = _quadrantGap * 2
        End Select

        yCoord += yOffset
        xCoord += xOffset
        ' With 320 pixels the inset is 3, so a 50-pixel slot draws a 47-pixel square and leaves a
        ' thin line of background between neighbours.
        Dim gap As Integer = (CInt(_matrixSizeDPI * 0.01))
        Dim pen As New Pen(Me._matrixBarColour, 2)
        Dim brush As New SolidBrush(Me._matrixBarColour)

        Dim rectangleShape = New Rectangle(xCoord, yCoord, _matrixCellSize - gap, _matrixCellSize - gap)

        brush.Dispose()
        ' A quadrant number outside 1 to 4 fills the square with the major colour instead.
        Select Case quadrant
            Case 1
                brush = New SolidBrush(Me._quadrant1Colour)
            Case 2
                brush = New SolidBrush(Me._quadrant2Colour)
            Case 3
                brush = New SolidBrush(Me._quadrant3Colour)
            Case 4
                brush = New SolidBrush(Me._quadrant4Colour)
            Case Else
                brush = New SolidBrush(Me._matrixMajorColour)
        End Select

        graphics.FillRectangle(brush, rectangleShape)
        brush.Dispose()
        pen.Dispose()

        Return rectangleShape
    End Function


    ''' <summary>
    ''' Draws a grid with no characters; only 6, 8 or 10 cells per side are accepted.
    ''' </summary>
    Public Function GenerateMatrix(ByVal matrixSize As Integer) As Bitmap
        If Not (matrixSize = 6 Or matrixSize = 8 Or matrixSize = 10) Then Throw New ApplicationException("Unable to generate blank Matrix as an invalid matrix size was provided.")
        _MIPMatrixSize = matrixSize

        ' The cell size and gap must be set here, before MakeChallengeMatrix positions any cell.
        _matrixCellSize = CalculateMatrixCellSize(_matrixSizeDPI, _MIPMatrixSize)
        Return MakeChallengeMatrix("", _MIPMatrixSize, _matrixSizeDPI)
    End Function

    Public Function GenerateMatrix(ByVal CAP As String) As Bitmap
        If CAP = "" Then Throw New ApplicationException("Unable to generate Matrix as no CAP was provided.")
        ' Only lengths that are perfect squares of 6, 8 or 10 pass, so the square root below is
        ' always a whole number.
        If Not (CAP.Length = 36 Or CAP.Length = 64 Or CAP.Length = 100) Then Throw New ApplicationException("Unable to generate Matrix as an invalid CAP was provided.")

        _MIPMatrixSize = CInt(Math.Sqrt(CAP.Length))

        _matrixCellSize = CalculateMatrixCellSize(_matrixSizeDPI, _MIPMatrixSize)
        Return MakeChallengeMatrix(CAP, _MIPMatrixSize, _matrixSizeDPI)
    End Function

    ''' <summary>
    ''' Maps quadrant 1 to 4 to its colour, with white for any other number.
    ''' </summary>
    Private Function GetQuadrantColour(ByVal quadrant As Integer) As Color
        Select Case quadrant
            Case 1 'Top Left.
                Return _quadrant1Colour
            Case 2 'Top Right.
                Return _quadrant2Colour
            Case 3 'Bottom Left.
                Return _quadrant3Colour
            Case 4 'Bottom Right.
                Return _quadrant4Colour
            Case Else
                Return Color.White
        End Select
    End Function

    ''' <summary>
    ''' Centres one character on the cell square; the caller passes the background colour as text
    ''' colour, using white when the background is transparent so the text still shows.
    ''' </summary>
    Private Sub PlotOTP(ByVal xCoord As Integer, ByVal yCoord As Integer, ByVal drawString As String, ByVal quadrant As Integer, ByVal colour As Color, ByVal font As Font, ByVal graphics As Graphics)
        Dim xOffset, yOffset As Integer
        Dim strFormat As New StringFormat
        Dim brush As SolidBrush

        Try

            Select Case quadrant
                Case 1 'Top Left.
                    xOffset = _quadrantGap
                    yOffset = _quadrantGap
                Case 2 'Top Right.
                    xOffset = _quadrantGap * 2
                    yOffset = _quadrantGap
                Case 3 'Bottom Left.
                    xOffset = _quadrantGap
                    yOffset = _quadrantGap * 2
                Case 4 'Bottom Right.
                    xOffset = _quadrantGap * 2
                    yOffset = _quadrantGap * 2
            End Select
            yCoord += yOffset
            xCoord += xOffset
            Dim gap As Integer = (CInt(_matrixSizeDPI * 0.01))
            brush = New SolidBrush(colour)

            'Set format of string.
            strFormat.FormatFlags = StringFormatFlags.FitBlackBox
            strFormat.LineAlignment = StringAlignment.Center
            strFormat.Alignment = StringAlignment.Center

            ' Uses the same offsets and inset as DrawRectangle, so the text box coincides with the
            ' filled square.
            Dim rectangleShape = New Rectangle(xCoord, yCoord, _matrixCellSize - gap, _matrixCellSize - gap)
            graphics.DrawString(drawString, font, brush, rectangleShape, strFormat)

        Catch ex As Exception
            ' The original exception is reduced to its message inside a new ApplicationException,
            ' losing its type and stack.
            Throw New ApplicationException("An error occured plotting OTP character to Grid.(" & Err.Number & ")." & ex.Message)
        End Try

    End Sub


    ''' <summary>
    ''' Builds the bitmap cell by cell in row order; the cell size and gap fields must already be
    ''' set by CalculateMatrixCellSize.
    ''' </summary>
    Private Function MakeChallengeMatrix(ByVal OTP As String, ByVal matrixSize As Integer, ByVal dpiSetting As Integer) As Bitmap
        Dim otpPos As Integer
        Dim backgroundColour As Color
        Dim brush As SolidBrush
        Dim pen As Pen
        Dim matrixHalfSize As Integer
        Dim colour As Color
        Dim gridSize As Integer = matrixSize - 1
        Dim gridEnd As Integer = matrixSize - 1
        matrixHalfSize = matrixSize \ 2

        Dim bmp As Bitmap = Nothing
        Try
            ' The bitmap is square, with a side equal to the configured image size in pixels.
            bmp = New Bitmap(dpiSetting, dpiSetting)
            Using graphics As Graphics = System.Drawing.Graphics.FromImage(bmp)
                'Set backcolour.
                Dim rect As New Rectangle(0, 0, dpiSetting, dpiSetting)
                brush = New SolidBrush(MyClass._backColour)
                graphics.FillRectangle(brush, rect)
                brush.Dispose()

                pen = New Pen(Me._matrixBarColour, 3)
                brush = New SolidBrush(Me._matrixBarColour)

                ' The font scales with the cell, for example 50 / 2.6 gives a size of 19.
                Dim fontSize = CInt(_matrixCellSize / 2.6)

                Using font As Font = LoadFont("OpenSans-CondBold.ttf", fontSize, FontStyle.Bold)
                    graphics.TextRenderingHint = TextRenderingHint.AntiAliasGridFit

                    Dim quadrant, cellX, cellY, xPos, yPos As Integer
                    Dim drawstring As String
                    For cellY = 0 To gridSize
                        For cellX = 0 To gridEnd
                            ' For a 6-cell grid the half size is 3, so cell (4, 1) is right and
                            ' top and falls in quadrant 2, while cell (2, 5) falls in quadrant 3.
                            If cellX < matrixHalfSize Then
                                If cellY < matrixHalfSize Then 'Top Left.
                                    quadrant = 1
                                Else 'Lower Left.
                                    quadrant = 3
                                End If
                            Else
                                If cellY < matrixHalfSize Then 'Top Right.
                                    quadrant = 2
                                Else 'Lower Right.
                                    quadrant = 4
                                End If
                            End If

                            ' The counter rises once per cell in row order, so with 1-based Mid
                            ' the character at position k lands in column (k - 1) mod size of row
                            ' (k - 1) \ size.
                            otpPos += 1

                            If OTP.Length > 0 Then
                                drawstring = Mid(OTP, otpPos, 1)
                            Else
                                drawstring = ""
                            End If

                            ' For a 6-cell grid at 320 pixels, cell (3, 0) starts at x = 150;
                            ' adding the gap here and two gaps in DrawRectangle puts it at 165.
                            xPos = cellX * _matrixCellSize
                            yPos = cellY * _matrixCellSize


                            If (cellX = 1 And cellY = 1) Or (cellX = 4 And cellY = 1) Or (cellX = 1 And cellY = 4) Or (cellX = 4 And cellY = 4) Then
                                brush.Color = Me._matrixMinorColour
                            Else
                                brush.Color = Me._matrixMajorColour
                            End If
                            colour = GetQuadrantColour(quadrant)

                            'Take into account the first quadrant offset.
                            xPos += _quadrantGap
                            yPos += _quadrantGap

                            'Draw the rectangle for the current coordinate.
                            DrawRectangle(xPos, yPos, quadrant, graphics)

                            'Set backcolour.
                            backgroundColour = CType(IIf(_backColour = Color.Transparent, Color.White, _backColour), System.Drawing.Color)

                            'Draw the OTP (Env. challenge).
                            PlotOTP(xPos, yPos, drawstring, quadrant, backgroundColour, font, graphics)
                        Next
                    Next
                End Using
                ' The bitmap is returned only after the font and graphics objects are released;
                ' the caller then owns it and must dispose it.
                brush.Dispose()
                pen.Dispose()
                Return bmp
            End Using
        Catch ex As Exception
            ' On failure the partly drawn bitmap is released before the exception is rethrown, so
            ' no image is returned.
            If bmp IsNot Nothing Then bmp.Dispose()
            Throw
        End Try

    End Function

End Class
