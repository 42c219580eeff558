Imports System.IO
Imports System.Runtime.InteropServices

''' <summary>
''' Stands in for the COM bridge's native caller (a logon provider, not in the tree): makes the
''' class by its ProgId, as CreateObject does through COM's registration, and calls it in the order
''' a logon does: is the service up and the workstation on the LAN, which fields and product the
''' tile shows, the PinGrid challenge (written to grid.bmp), then the check of the passcode the user
''' reads off it (typed on the console).
'''   mono WinDLALogon.exe DOMAIN\account
''' </summary>
Module Logon

    Function Main(args As String()) As Integer
        If args.Length <> 1 Then
            Console.Error.WriteLine("usage: WinDLALogon.exe DOMAIN\account")
            Return 2
        End If
        Dim account = args(0)
        Dim bridge As IFenrirexWinDLACOM = CreateObject("Fenrirex.WinDLACOM")
        Console.WriteLine($"ServiceOperational: {bridge.ServiceOperational()}")
        Console.WriteLine($"WorkstationOnlan: {bridge.WorkstationOnlan()}")
        Console.WriteLine($"DetermineDisplayFields: {bridge.DetermineDisplayFields(account)}")
        Console.WriteLine($"GetProvisionedProductPerUser: {bridge.GetProvisionedProductPerUser(account)}")
        Dim grid = bridge.GenerateGrid(account, 448)
        If grid Is Nothing Then
            Console.WriteLine("GenerateGrid: no grid")
            Return 1
        End If
        File.WriteAllBytes("grid.bmp", grid)
        Console.Write($"GenerateGrid: {Path.GetFullPath("grid.bmp")}{vbLf}passcode: ")
        Dim answer = bridge.ValidateUser(account, Console.ReadLine())
        Console.WriteLine($"ValidateUser: {answer}")
        Return answer
    End Function

    ''' <summary>COM's part of CreateObject here: the class of the COM server whose ProgId is asked for.</summary>
    Private Function CreateObject(progId As String) As Object
        Dim comClass = GetType(IFenrirexWinDLACOM).Assembly.GetTypes().First(
            Function(candidate) candidate.GetCustomAttributes(GetType(ProgIdAttribute), False).Cast(Of ProgIdAttribute)().Any(Function(attribute) attribute.Value = progId))
        Return Activator.CreateInstance(comClass)
    End Function

End Module
