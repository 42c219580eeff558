Imports System.Drawing
Imports System.IO
Imports Xunit

''' <summary>
''' The COM class as its native caller uses it, calling the running service (023) on its endpoint,
''' which reads the directory itself: the tile and the user read from the directory, and the jobs
''' the server does refused where it does not answer.
''' </summary>
<Collection("WinDLA")>
Public Class OnlineTests

    Private Const InvalidLength = 1, ServiceNotAvailable = 8

    Public Sub New(machine As WinDLAMachine)
        machine.Online()
    End Sub

    <Fact>
    Public Sub TheTileIsLaidOutForTheUserReadFromTheDirectory()
        Assert.Equal(1, WinDLAMachine.Bridge(Function(b) b.ServiceOperational()))
        Assert.Equal(1, WinDLAMachine.Bridge(Function(b) b.WorkstationOnlan()))
        Assert.Equal(8, WinDLAMachine.Bridge(Function(b) b.GetUserPatternChangeGridSize(WinDLAMachine.User)))
        Assert.Equal(8, WinDLAMachine.Bridge(Function(b) b.GetMinimumPatternSize(WinDLAMachine.User)))
        Assert.Equal(1, WinDLAMachine.Bridge(Function(b) b.GetProvisionedProductPerUser(WinDLAMachine.User)))
        ' The passcode field, and the password field, as no password is in the vault.
        Assert.Equal(1 + 8, WinDLAMachine.Bridge(Function(b) b.DetermineDisplayFields(WinDLAMachine.User)))
    End Sub

    <Fact>
    Public Sub TheBridgeIsMadeWhereNoLoggingFolderIsSet()
        Using settings = Microsoft.Win32.Registry.LocalMachine.CreateSubKey("SOFTWARE\Fenrirex\WinDLA")
            Dim folder = settings.GetValue("LoggingFolder")
            settings.DeleteValue("LoggingFolder", False)
            Try
                Assert.Equal(1, WinDLAMachine.Bridge(Function(b) b.ServiceOperational()))
            Finally
                settings.SetValue("LoggingFolder", folder)
            End Try
        End Using
    End Sub

    <Fact>
    Public Sub WhatTheServerMustAnswerIsRefusedWhenItDoesNot()
        Assert.Equal(ServiceNotAvailable, WinDLAMachine.Bridge(Function(b) b.ValidateUser(WinDLAMachine.User, "12345678")))
        Assert.Equal(ServiceNotAvailable, WinDLAMachine.Bridge(Function(b) b.SendRealTimeToken(WinDLAMachine.User)))
        ' A pattern shorter than the rule is refused before any server is asked.
        Assert.Equal(InvalidLength, WinDLAMachine.Bridge(Function(b) b.PINgridChangePattern(WinDLAMachine.User, 8, "1,10,19")))
    End Sub

End Class

''' <summary>
''' Logons with no server to ask: the grid and the check from the user the service cached while
''' online, and the error paths.
''' </summary>
<Collection("WinDLA")>
Public Class OfflineTests

    Private Const Succeeded = 0, InvalidAccount = 1, InvalidPIN = 2, ServiceNotAvailable = 8

    Private ReadOnly _machine As WinDLAMachine

    Public Sub New(machine As WinDLAMachine)
        _machine = machine
        _machine.Offline()
    End Sub

    <Fact>
    Public Sub TheGridIsDrawnAndTheLogonCheckedFromTheCache()
        Assert.Equal(0, WinDLAMachine.Bridge(Function(b) b.WorkstationOnlan()))
        Using grid = New Bitmap(New MemoryStream(WinDLAMachine.Bridge(Function(b) b.GenerateGrid(WinDLAMachine.User, 448))))
            Assert.Equal(448, grid.Width)
        End Using
        Dim passcode = _machine.Passcode()
        Dim wrongFirstDigit = (CInt(passcode.Substring(0, 1)) + 1) Mod 6 & passcode.Substring(1)
        Assert.Equal(InvalidPIN, WinDLAMachine.Bridge(Function(b) b.ValidateUser(WinDLAMachine.User, wrongFirstDigit)))
        Assert.Equal(Succeeded, WinDLAMachine.Bridge(Function(b) b.ValidateUser(WinDLAMachine.User, passcode)))
    End Sub

    <Fact>
    Public Sub AnUnknownUserIsRefused()
        Assert.Equal(InvalidAccount, WinDLAMachine.Bridge(Function(b) b.ValidateUser(WinDLAMachine.Domain & "\nobody", "12345678")))
    End Sub

    <Fact>
    Public Sub TheBridgeAnswersItsFallbacksWhenTheServiceIsDown()
        _machine.Stop()
        Assert.Equal(0, WinDLAMachine.Bridge(Function(b) b.ServiceOperational()))
        Assert.Equal(ServiceNotAvailable, WinDLAMachine.Bridge(Function(b) b.ValidateUser(WinDLAMachine.User, "12345678")))
        Assert.Null(WinDLAMachine.Bridge(Function(b) b.GenerateGrid(WinDLAMachine.User, 448)))
    End Sub

End Class
