Imports System.Drawing
Imports System.Text.RegularExpressions
Imports Xunit

Public Class PinGridTests

    Private Shared ReadOnly Log As New Logfile()

    ''' <summary>The digits a user reads off the grid along the pattern's cells.</summary>
    Private Shared Function ReadPattern(cap As String, mip As String) As String
        ' Each comma-separated cell number is 1-based, so cell n reads the grid character at index
        ' n - 1; "1,8" reads cap(0) then cap(7).
        Return String.Concat(mip.Split(","c).Select(Function(cell) cap(CInt(cell) - 1)))
    End Function

    <Fact>
    Public Sub PasscodeReadAlongThePatternIsAcceptedOnce()
        ' The device draws the grid from its own seed; the server derives that seed from the device type.
        Dim seed = Token.GetSeed(DeviceTypes.Android, "device-1", False, "REMOTE")
        ' The device and the server draw the same grid from the same message and seed; the first
        ' argument is the grid size.
        Dim cap = PinGrid.Engine.GenerateCAP(6, PinGrid.Engine.GetMessage(DateTime.UtcNow, Nothing, Log), seed, Log)
        ' A grid of size 6 has 36 cells, and each of the digits 0 to 5 must appear exactly six
        ' times.
        Assert.All("012345", Sub(digit) Assert.Equal(6, cap.Count(Function(c) c = digit)))
        ' On rows of six, steps of 7 run along the diagonal from cell 1 to cell 36, and 30 is the
        ' cell directly above 36.
        Const mip = "1,8,15,22,29,36,30"
        Dim hash = PinGrid.Engine.GetMIPHash(mip, "salt", 0, Log)
        Dim lastLogins As String() = {}
        Dim offset, position As Integer
        ' Both calls share the captured lastLogins, offset and position, so the second call sees
        ' the login the first one recorded.
        Dim check = Function(passcode As String) PinGrid.Engine.ValidatePasscode(6, hash, passcode, lastLogins, 1, 1, DeviceTypes.Android, "device-1", "REMOTE", "salt", 0, offset, position, Log)
        Assert.True(check(ReadPattern(cap, mip)))
        ' The same digits read from the same grid are refused the second time.
        Assert.False(check(ReadPattern(cap, mip)))
    End Sub

    <Fact>
    Public Sub PresentMessageChecksEverySegmentOfASplitPattern()
        Dim seed = SymmetricCrypto.GetRandomBytes(32)
        ' A fixed message, so GenerateCAP and ValidatePasscode derive the same grid from the same
        ' seed.
        Dim message = "2024050112300000"
        Dim cap = PinGrid.Engine.GenerateCAP(6, message, seed, Log)
        Const mip = "3,9,16,24,31,33"
        ' With 3 as the last argument the hash is 56 characters long, and the passcode is checked
        ' in separate fields.
        Dim hash = PinGrid.Engine.GetMIPHash(mip, "pepper", 3, Log)
        Assert.Equal(56, hash.Length)
        Dim passcode = ReadPattern(cap, mip)
        ' Keeps the first four digits and replaces the fifth digit d with (d + 1) Mod 6. This
        ' stays within the grid's digits 0 to 5 but always differs; for example, 5 becomes 0.
        Dim wrongSecondHalf = passcode.Substring(0, 4) & (CInt(passcode.Substring(4, 1)) + 1) Mod 6 & passcode.Substring(5)
        ' An empty entry and one containing a non-digit must fail as well as the wrong second
        ' field.
        For Each refused In {wrongSecondHalf, "", "12x456"}
            ' This overload takes the seed and message directly instead of a device type, and
            ' Nothing for the login history.
            Assert.False(PinGrid.Engine.ValidatePasscode(6, hash, refused, Nothing, seed, "pepper", 3, message, Log))
        Next
        Assert.True(PinGrid.Engine.ValidatePasscode(6, hash, passcode, Nothing, seed, "pepper", 3, message, Log))
    End Sub

    <Fact>
    Public Sub RefusedSplitPasscodeRecordsNoLogin()
        Dim seed = SymmetricCrypto.GetRandomBytes(32)
        Dim message = "2024050112300000"
        Const mip = "3,9,16,24,31,33"
        ' The passcode a user would read along the pattern from the grid drawn from this message
        ' and seed.
        Dim passcode = ReadPattern(PinGrid.Engine.GenerateCAP(6, message, seed, Log), mip)
        ' The first field matches, the second does not.
        Dim wrongSecondHalf = passcode.Substring(0, 4) & (CInt(passcode.Substring(4, 1)) + 1) Mod 6 & passcode.Substring(5)
        Dim lastLogins As String() = {}
        ' Even though the first field is correct, the passcode as a whole is refused.
        Assert.False(PinGrid.Engine.ValidatePasscode(6, PinGrid.Engine.GetMIPHash(mip, "pepper", 3, Log), wrongSecondHalf, lastLogins, seed, "pepper", 3, message, Log))
        ' A refused passcode must leave the login history untouched, so a partly correct entry is
        ' never recorded as a login.
        Assert.Empty(lastLogins)
    End Sub

    ''' <summary>
    ''' Cells are numbered row by row on a 6-wide grid, so 2, 8, 14 and 20 form one column. Cells 1,
    ''' 2 and 8 fall in the top-left 3×3 quadrant, while cell 6 lies in the top-right one.
    ''' </summary>
    <Theory>
    <InlineData("1,2,3,4", PinGrid.MIPComplexity.ComplexityChecks.BlockSequentialStraightLines, 0, False)>
    <InlineData("1,2,9,10", PinGrid.MIPComplexity.ComplexityChecks.BlockSequentialStraightLines, 0, True)>
    <InlineData("1,3,6", PinGrid.MIPComplexity.ComplexityChecks.BlockSinglePlane, 0, False)>
    <InlineData("1,3,14", PinGrid.MIPComplexity.ComplexityChecks.BlockSinglePlane, 0, True)>
    <InlineData("1,2,1", PinGrid.MIPComplexity.ComplexityChecks.RestrictCellUsageInstances, 1, False)>
    <InlineData("1,2,8", PinGrid.MIPComplexity.ComplexityChecks.RestrictCellUsageInstances, 1, True)>
    <InlineData("1,2,3", PinGrid.MIPComplexity.ComplexityChecks.RestrictSequentialLinearAdjacencies, 2, False)>
    <InlineData("1,2,9", PinGrid.MIPComplexity.ComplexityChecks.RestrictSequentialLinearAdjacencies, 2, True)>
    <InlineData("1,2,8,14,20", PinGrid.MIPComplexity.ComplexityChecks.RestrictSequentialLinearAdjacencies, 3, False)>
    <InlineData("1,2,8", PinGrid.MIPComplexity.ComplexityChecks.RestrictQuadrantUsage, 2, False)>
    <InlineData("1,6", PinGrid.MIPComplexity.ComplexityChecks.RestrictQuadrantUsage, 2, True)>
    <InlineData("1,2,3", PinGrid.MIPComplexity.ComplexityChecks.None, 0, True)>
    Public Sub PatternComplexityRules(mip As String, rule As PinGrid.MIPComplexity.ComplexityChecks, value As Integer, acceptable As Boolean)
        ' Each case applies a single check with its value; the None check accepts any pattern.
        Assert.Equal(acceptable, PinGrid.Engine.CheckPatternComplexity(mip, 6, rule, value, Log))
    End Sub

    <Fact>
    Public Sub RandomPatternMeetsTheRulesAskedFor()
        ' The assertions that follow check the requested outcome: six distinct cells, no single
        ' plane, and quadrant usage that passes with value 2.
        Dim mip = PinGrid.Engine.GenerateRandomMIP(6, 6, True, True, True, False, True, 1, 0, 2, Log)
        Assert.Equal(6, mip.Split(","c).Distinct().Count())
        ' This overload of the check takes no value argument.
        Assert.True(PinGrid.Engine.CheckPatternComplexity(mip, 6, PinGrid.MIPComplexity.ComplexityChecks.BlockSinglePlane, Log))
        Assert.True(PinGrid.Engine.CheckPatternComplexity(mip, 6, PinGrid.MIPComplexity.ComplexityChecks.RestrictQuadrantUsage, 2, Log))
    End Sub

    <Fact>
    Public Sub GridIsRenderedAsImageHtmlAndText()
        Dim cap = PinGrid.Engine.GenerateCAP(6, "2024050112300000", SymmetricCrypto.GetRandomBytes(32), Log)
        Using image = New PinGrid.GridGraphics(448).GenerateMatrix(cap, Log)
            Assert.Equal(448, image.Width)
            ' The pixel at (2, 2) lies in the white margin around the grid.
            Assert.Equal(Color.White.ToArgb(), image.GetPixel(2, 2).ToArgb())
            ' At 448 pixels the cells are 70 wide and the quadrants start 14 and 231 pixels in.
            Assert.Equal(PinGrid.GridGraphics.MatrixColourQuadrant1Default, image.GetPixel(16, 16).ToArgb())
            Assert.Equal(PinGrid.GridGraphics.MatrixColourQuadrant2Default, image.GetPixel(233, 16).ToArgb())
            Assert.Equal(PinGrid.GridGraphics.MatrixColourQuadrant3Default, image.GetPixel(16, 233).ToArgb())
            Assert.Equal(PinGrid.GridGraphics.MatrixColourQuadrant4Default, image.GetPixel(233, 233).ToArgb())
        End Using
        ' The HTML gives each of the 36 cells one bold font tag.
        Assert.Equal(36, Regex.Matches(PinGrid.GridGraphics.GetHTMLMatrix(cap), "<b><font").Count)
        ' Once spaces and line breaks are removed, the text rendering is the grid string itself.
        Assert.Equal(cap, PinGrid.GridGraphics.GenerateTextBasedMatrix(cap).Replace(" ", "").Replace(vbCrLf, ""))
        ' A 35-character grid does not fill 36 cells, and GenerateMatrix refuses it.
        Assert.Throws(Of ApplicationException)(Function() New PinGrid.GridGraphics(448).GenerateMatrix(cap.Substring(1), Log))
    End Sub

    <Fact>
    Public Sub TenCellGridFitsItsImage()
        ' This overload draws an empty grid from a cell count instead of a grid string.
        Using image = New PinGrid.GridGraphics(448).GenerateMatrix(10, Log)
            ' At 448 pixels ten cells are 42 wide with gaps of 7: the last cell ends at 436, the edge stays clear.
            Assert.Equal(PinGrid.GridGraphics.MatrixColourQuadrant4Default, image.GetPixel(436, 436).ToArgb())
            ' The pixel at 445 lies past the last cell, so it stays in the white margin.
            Assert.Equal(Color.White.ToArgb(), image.GetPixel(445, 445).ToArgb())
        End Using
    End Sub

End Class
