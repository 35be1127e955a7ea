''' <summary>
''' Starts the SQL Server stand-in in stubs/ on 127.0.0.1 for the tests of one collection, with a
''' data folder and a server drive of its own, and stops it at the end.
''' </summary>
Public Class StandIn
    Implements IDisposable

    Public Const Port As Integer = 14330
    Public Const Login As String = "sa"
    Public Const Password As String = "Passw0rd!"
    Public ReadOnly Folder As String = Path.Combine(Path.GetTempPath(), "standin-" & Guid.NewGuid().ToString("N"))
    Private ReadOnly m_prcServer As Process

    Public Sub New()
        Dim strRoot As String = Path.GetFullPath(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "..", "..", "..", ".."))
        Directory.CreateDirectory(Path.Combine(Folder, "data"))
        Directory.CreateDirectory(Path.Combine(Folder, "drive"))
        Dim psi As New ProcessStartInfo("dotnet", String.Format("""{0}"" --port {1} --data ""{2}"" --drive ""{3}"" --login {4} --password {5} --name 127.0.0.1",
            Path.Combine(strRoot, "stubs", "SqlServer", "bin", "Debug", "net10.0", "SqlServer.dll"), Port, Path.Combine(Folder, "data"), Path.Combine(Folder, "drive"), Login, Password))
        psi.UseShellExecute = False
        m_prcServer = Process.Start(psi)
        For i As Integer = 1 To 100
            Try
                Using tc As New TcpClient("127.0.0.1", Port)
                    If m_prcServer.HasExited Then Exit For
                    Return
                End Using
            Catch ex As SocketException
                Thread.Sleep(200)
            End Try
        Next
        Throw New TimeoutException("The SQL Server stand-in did not start.")
    End Sub

    ''' <summary>A connection string to the stand-in with SQL Server Authentication.</summary>
    Public Function ConnectionString(strDatabase As String) As String
        Return New SqlConnectionStringBuilder With {.DataSource = "127.0.0.1," & Port, .UserID = Login, .Password = Password, .InitialCatalog = strDatabase}.ConnectionString
    End Function

    ''' <summary>Runs a batch against the stand-in and returns the first column of the first row.</summary>
    Public Function Run(strDatabase As String, strSql As String) As Object
        Using scConnection As New SqlConnection(ConnectionString(strDatabase)), scCommand As New SqlCommand(strSql, scConnection)
            scConnection.Open()
            Return scCommand.ExecuteScalar()
        End Using
    End Function

    ''' <summary>Pumps the message loop until the condition holds, for background workers' events.</summary>
    Public Shared Sub WaitFor(fnCondition As Func(Of Boolean), Optional intSeconds As Integer = 30)
        Dim dtEnd As DateTime = DateTime.Now.AddSeconds(intSeconds)
        Do Until fnCondition()
            If DateTime.Now > dtEnd Then Throw New TimeoutException()
            Application.DoEvents()
            Thread.Sleep(20)
        Loop
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        If Not m_prcServer.HasExited Then m_prcServer.Kill()
        m_prcServer.WaitForExit()
        Directory.Delete(Folder, True)
    End Sub
End Class

<CollectionDefinition("Server")>
Public Class ServerCollection
    Implements ICollectionFixture(Of StandIn)
End Class
