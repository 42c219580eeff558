Imports System.Drawing
Imports System.Security.Cryptography
Imports System.Text.RegularExpressions
Imports Xunit

''' <summary>
''' These tests call Engine directly, with no device or server, and check the grids and patterns it
''' makes, its passcode checks, its seeds and the GridGraphics renderings of a grid.
''' </summary>
Public Class PinGridTests

    ''' <summary>
    ''' This is a twelve-digit minute stamp followed by a four-digit login count of zero. It is the
    ''' form GetMessage returns for a minute with no earlier logins, as
    ''' MessageCountsTheLoginsOfItsMinute shows.
    ''' </summary>
    Private Const Message = "2024050112300000"

    ''' <summary>The digits a user reads off the grid along the pattern's cells.</summary>
    Private Shared Function ReadPattern(cap As String, mip As String) As String
        ' Pattern cells are 1-based positions in the grid string. For example, the pattern "3,9"
        ' reads the characters at index 2 and index 8 of cap.
        Return String.Concat(mip.Split(","c).Select(Function(cell) cap(CInt(cell) - 1)))
    End Function

    <Fact>
    Public Sub PasscodeReadOffTheVerificationRowsIsAcceptedOnce()
        ' The device shows the grid row by row; the server derives the same seed from the device type.
        Dim rows = {1, 2}.Select(Function(row) Engine.GenerateVerificationCode(row, 6, 0, Engine.TokenTypes.Android, "device-1", "REMOTE")).ToArray()
        ' Each row string starts with its row number and a comma, which is why Substring(2) below
        ' keeps only the digits.
        Assert.StartsWith("2,", rows(1))
        ' The two six-digit rows together make a twelve-character grid, so pattern cells 1 to 12
        ' index into it.
        Dim grid = rows(0).Substring(2) & rows(1).Substring(2)
        ' The cells alternate between the rows: 1, 3 and 5 fall in the first six characters, and
        ' 8, 10 and 12 fall in the second.
        Const mip = "1,8,3,10,5,12"
        Dim hash = Engine.GetMIPHash(mip, "salt", 0)
        Dim lastLogins As String() = {}
        Dim offset, position As Integer
        ' The check uses the same device type, device ID and "REMOTE" part as the rows above.
        ' Without them the validator would derive a different grid and refuse the passcode.
        Dim check = Function(passcode As String) Engine.ValidatePasscode(6, hash, passcode, lastLogins, 1, 1, Engine.TokenTypes.Android, "device-1", "REMOTE", "salt", 0, offset, position)
        Assert.True(check(ReadPattern(grid, mip)))
        ' The identical passcode must fail on its second use, so the check keeps some state
        ' between the two calls.
        Assert.False(check(ReadPattern(grid, mip)))
    End Sub

    <Fact>
    Public Sub PresentMessageChecksEverySegmentOfASplitPattern()
        Dim seed = Engine.SeedStringToByteArray(Engine.GenerateUserSeed(Engine.SeedLength.Bits256))
        Dim cap = Engine.GenerateCAP(6, Message, seed)
        ' A six-wide grid has 36 cells, and every digit from 0 to 5 fills exactly six of them.
        Assert.All("012345", Sub(digit) Assert.Equal(6, cap.Count(Function(c) c = digit)))
        Const mip = "3,9,16,24,31,33"
        Dim hash = Engine.GetMIPHash(mip, "pepper", 3)
        Dim passcode = ReadPattern(cap, mip)
        ' Only the fifth digit changes, to the next digit mod 6: for example, 3 becomes 4 and 5
        ' becomes 0. The altered passcode keeps its length and stays within the grid's digits.
        Dim wrongSecondHalf = passcode.Substring(0, 4) & (CInt(passcode.Substring(4, 1)) + 1) Mod 6 & passcode.Substring(5)
        For Each refused In {wrongSecondHalf, ""}
            ' This overload takes the seed, the pepper and the message directly instead of a
            ' device. Both the altered passcode and the empty one are refused.
            Assert.False(Engine.ValidatePasscode(6, hash, refused, Nothing, seed, "pepper", 3, Message))
        Next
        Assert.True(Engine.ValidatePasscode(6, hash, passcode, Nothing, seed, "pepper", 3, Message))
    End Sub

    <Fact>
    Public Sub SeedsAreDerivedFromTheirParts()
        Dim userSeed = Engine.GenerateUserSeed(Engine.SeedLength.Bits256)
        Dim seed = Engine.SeedStringToByteArray(userSeed)
        ' Bits256 gives a 32-byte seed; Bits128, below, gives a 16-byte one.
        Assert.Equal(32, seed.Length)
        Assert.Equal(16, Engine.SeedStringToByteArray(Engine.GenerateUserSeed(Engine.SeedLength.Bits128)).Length)
        Assert.Equal(Engine.ConvertGUIDStringtoHEXString(userSeed), Engine.ConvertByteArrayToHEXString(seed))
        Using sha = SHA1.Create()
            ' The remote seed is the first ten uppercase hex characters of the SHA-1 of the seed
            ' string's UTF-8 bytes.
            Assert.Equal(BitConverter.ToString(sha.ComputeHash(System.Text.Encoding.UTF8.GetBytes(userSeed))).Replace("-", "").Substring(0, 10), Engine.GetRemoteSeed(userSeed))
        End Using
        ' The hardware and remote parts mask the end of the type seed, a transaction masks the start of the device seed.
        Dim device = Engine.GetDeviceSeed(userSeed, "hw", "R")
        ' Bytes 29, 30 and 31 are XORed with "h", "w" and "R", the hardware part followed by the
        ' remote part.
        Assert.Equal(seed.Select(Function(b, i) If(i >= 29, CByte(b Xor AscW("hwR"(i - 29))), b)), device)
        ' The transaction mask works on the device seed: its first three bytes are XORed with "p",
        ' "a" and "y".
        Assert.Equal(device.Select(Function(b, i) If(i < 3, CByte(b Xor AscW("pay"(i))), b)), Engine.GetTransactionSeed(device, "pay"))
        Assert.Throws(Of FormatException)(Function() Engine.SeedStringToByteArray("not a seed"))
    End Sub

    ''' <summary>
    ''' Cells are numbered row by row across a six-wide grid, so cells 1 to 6 are the first row and
    ''' cell 14 is in the third. The last two cases show that steps down a column count as a run
    ''' too: 2, 8, 14 and 20 are three steps of 6.
    ''' </summary>
    <Theory>
    <InlineData("1,2,3,4", MIPComplexity.ComplexityChecks.BlockSequentialStraightLines, 0, False)>
    <InlineData("1,2,9,10", MIPComplexity.ComplexityChecks.BlockSequentialStraightLines, 0, True)>
    <InlineData("1,3,6", MIPComplexity.ComplexityChecks.BlockSinglePlane, 0, False)>
    <InlineData("1,3,14", MIPComplexity.ComplexityChecks.BlockSinglePlane, 0, True)>
    <InlineData("1,2,1", MIPComplexity.ComplexityChecks.RestrictCellRepeatUsage, 0, False)>
    <InlineData("1,2,8", MIPComplexity.ComplexityChecks.RestrictCellRepeatUsage, 0, True)>
    <InlineData("1,2,3", MIPComplexity.ComplexityChecks.RestrictSequentialLinearAdjacencies, 2, False)>
    <InlineData("1,2,9", MIPComplexity.ComplexityChecks.RestrictSequentialLinearAdjacencies, 2, True)>
    <InlineData("1,2,8,14,20", MIPComplexity.ComplexityChecks.RestrictSequentialLinearAdjacencies, 3, False)>
    Public Sub PatternComplexityRules(mip As String, rule As MIPComplexity.ComplexityChecks, value As Integer, acceptable As Boolean)
        Assert.Equal(acceptable, Engine.CheckPatternComplexity(mip, 6, rule, value))
    End Sub

    <Fact>
    Public Sub RandomPatternMeetsTheRulesAskedFor()
        ' The result must have six distinct cells and must pass BlockSinglePlane when that rule is
        ' checked on its own.
        Dim mip = Engine.GenerateRandomMIP(6, 6, True, True, True, False, 1, 0)
        Assert.Equal(6, mip.Split(","c).Distinct().Count())
        Assert.True(Engine.CheckPatternComplexity(mip, 6, MIPComplexity.ComplexityChecks.BlockSinglePlane))
        Assert.Equal(84, Engine.GetMIPHash(mip, "", 2).Length)
    End Sub

    <Fact>
    Public Sub RandomPatternCanUseEveryCell()
        ' The draw runs on its own task with a ten-second limit, so a draw that cannot finish
        ' fails the test instead of hanging it.
        Dim draw = Task.Run(Function() Engine.GenerateRandomMIP(6, 36))
        Assert.True(draw.Wait(10000))
        Assert.Equal(Enumerable.Range(1, 36), draw.Result.Split(","c).Select(AddressOf Integer.Parse).OrderBy(Function(cell) cell))
    End Sub

    <Fact>
    Public Sub MessageCountsTheLoginsOfItsMinute()
        ' The seconds are dropped, leaving the minute.
        Assert.Equal("202405011230", Engine.GetDateTime(New DateTime(2024, 5, 1, 12, 30, 45, DateTimeKind.Utc)))
        Assert.Equal("2024050112300000", Engine.GetMessage("202405011230", Nothing))
        ' Only the two entries from the same minute count here, so the next number is 0002. The
        ' entry from the minute before and the empty entry are ignored.
        Assert.Equal("2024050112300002", Engine.GetMessage("202405011230", {"2024050112300000", "2024050112290000", "", "2024050112300001"}))
        Assert.True(Engine.LastPreSentKeyUsed({Message & "-1", Message & "-0"}))
        Assert.False(Engine.LastPreSentKeyUsed({Message & "-0"}))
    End Sub

    <Fact>
    Public Sub GridIsRenderedAsImageHtmlAndText()
        ' This overload takes the seed as a GUID string.
        Dim cap = Engine.GenerateCAP(6, Message, Guid.NewGuid().ToString())
        Using image = New GridGraphics(320).GenerateMatrix(cap)
            Assert.Equal(320, image.Width)
            ' Pixel (2, 2) lies in the white margin outside the quadrants.
            Assert.Equal(Color.White.ToArgb(), image.GetPixel(2, 2).ToArgb())
            ' At 320 pixels the cells are 50 wide and the quadrants start 10 and 165 pixels in.
            Assert.Equal(GridGraphics.MatrixColourQuadrant1Default, image.GetPixel(12, 12).ToArgb())
            Assert.Equal(GridGraphics.MatrixColourQuadrant2Default, image.GetPixel(167, 12).ToArgb())
            Assert.Equal(GridGraphics.MatrixColourQuadrant3Default, image.GetPixel(12, 167).ToArgb())
            Assert.Equal(GridGraphics.MatrixColourQuadrant4Default, image.GetPixel(167, 167).ToArgb())
        End Using
        ' The HTML marks each of the 36 cells with one "<b><font" tag.
        Assert.Equal(36, Regex.Matches(GridGraphics.GetHTMLMatrix(cap), "<b><font").Count)
        ' The text form is the grid string with spaces and line breaks added.
        Assert.Equal(cap, GridGraphics.GenerateTextBasedMatrix(cap).Replace(" ", "").Replace(vbCrLf, ""))
        ' The integer overload accepts 10, as the next test shows, but refuses 7.
        Assert.Throws(Of ApplicationException)(Function() New GridGraphics(320).GenerateMatrix(7))
    End Sub

    <Fact>
    Public Sub TenCellGridFitsItsImage()
        Using image = New GridGraphics(320).GenerateMatrix(10)
            ' At 320 pixels ten cells are 30 wide with gaps of 5: the last cell ends at 311, the edge stays clear.
            Assert.Equal(GridGraphics.MatrixColourQuadrant4Default, image.GetPixel(311, 311).ToArgb())
            ' Pixel 317 lies past the last cell, in the white edge.
            Assert.Equal(Color.White.ToArgb(), image.GetPixel(317, 317).ToArgb())
        End Using
    End Sub

End Class
