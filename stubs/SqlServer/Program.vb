' Stand-in for Microsoft SQL Server: reads the command line, then serves TDS on 127.0.0.1 and the Resolution Protocol on UDP 1434.
Imports System.Globalization
Imports System.IO
Imports System.Net.Sockets
Imports System.Threading

Module Program
    Function Main(args As String()) As Integer
        Dim dicOptions As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
        For intArg As Integer = 0 To args.Length - 2 Step 2
            dicOptions(args(intArg).TrimStart("-"c)) = args(intArg + 1)
        Next
        If args.Length Mod 2 <> 0 OrElse Not (dicOptions.ContainsKey("data") AndAlso dicOptions.ContainsKey("login") AndAlso dicOptions.ContainsKey("password")) Then
            Console.Error.WriteLine("Usage: SqlServer --data <folder> --login <name> --password <password> [--port 1433] [--dac-port 1434] [--drive <folder for C:\>] [--name <server name>]")
            Return 2
        End If
        Dim fnOption As Func(Of String, String, String) = Function(strKey, strDefault) If(dicOptions.ContainsKey(strKey), dicOptions(strKey), strDefault)
        CultureInfo.DefaultThreadCurrentCulture = CultureInfo.InvariantCulture
        Thread.CurrentThread.CurrentCulture = CultureInfo.InvariantCulture

        Dim intPort As Integer = CInt(fnOption("port", "1433"))
        ' SqlClient opens admin:host on TCP 1434 without asking; admin:host\MSSQLSERVER asks the Resolution Protocol for the port.
        Dim intDacPort As Integer = CInt(fnOption("dac-port", "1434"))
        Dim strName As String = fnOption("name", Environment.MachineName)
        Dim enEngine As New Engine(dicOptions("data"), fnOption("drive", Path.Combine(dicOptions("data"), "C")))
        Dim tsServer As New TdsServer(enEngine, strName, dicOptions("login"), dicOptions("password"))
        ' Both listeners are bound to loopback only (see TdsServer.Listen), whereas SQL Server
        ' listens on all its addresses by default.
        tsServer.Listen(intPort, False)
        tsServer.Listen(intDacPort, True)
        Try
            Sqlr.Start(strName, intPort, intDacPort)
        Catch ex As SocketException
            Console.Error.WriteLine("UDP 127.0.0.1:1434 is not available, so the Resolution Protocol is not answered: " & ex.Message)
        End Try
        Console.WriteLine("SQL Server stand-in " & strName & " listening on 127.0.0.1:" & intPort & ", admin connections on " & intDacPort)
        Thread.Sleep(Timeout.Infinite)
        Return 0
    End Function
End Module
