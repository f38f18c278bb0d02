' Starts the SQL Server stand-in (stubs/SqlServer, built by `dotnet test` at the root) once for the
' tests that need a database, on a free loopback port with a fresh data folder, and stops it.
Public Class StandIn
    Implements IDisposable

    Public Shared Root As String
    Public Shared Port As Integer
    Private ReadOnly server As Process
    Private ReadOnly folder As String = Path.Combine(Path.GetTempPath(), "standin-" & Guid.NewGuid().ToString("N"))

    Public Sub New()
        Dim dir = New DirectoryInfo(AppDomain.CurrentDomain.BaseDirectory)
        While Not Directory.Exists(Path.Combine(dir.FullName, "stubs"))
            dir = dir.Parent
        End While
        Root = dir.FullName
        Dim dll = Directory.GetFiles(Path.Combine(Root, "stubs", "SqlServer", "bin"), "SqlServer.dll", SearchOption.AllDirectories).OrderByDescending(Function(f) File.GetLastWriteTimeUtc(f)).First()
        Dim probe As New TcpListener(IPAddress.Loopback, 0)
        probe.Start()
        Port = CType(probe.LocalEndpoint, IPEndPoint).Port
        probe.Stop()
        server = Process.Start(New ProcessStartInfo("dotnet", """" & dll & """ " & Port & " """ & folder & """") With {.UseShellExecute = False, .RedirectStandardOutput = True})
        Dim deadline = DateTime.Now.AddSeconds(30)
        Do
            Try
                Using client As New TcpClient("127.0.0.1", Port)
                End Using
                Exit Do
            Catch ex As SocketException When DateTime.Now < deadline
                Thread.Sleep(200)
            End Try
        Loop
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        SqlConnection.ClearAllPools()
        server.Kill()
        server.WaitForExit()
        Directory.Delete(folder, True)
    End Sub

End Class

<CollectionDefinition("StandIn")>
Public Class StandInCollection
    Implements ICollectionFixture(Of StandIn)
End Class

Public Module Db

    Public Erp As String
    Public Sv As String
    Private catalogs As Integer

    ' Fresh ERP and service catalogs made from src/Schema.sql, and a request whose session points
    ' at them (as the example does it), in the culture the number formats assume.
    Public Sub NewRequest(platform As String)
        Thread.CurrentThread.CurrentCulture = New CultureInfo("en-US")
        catalogs += 1
        Erp = "ERP" & catalogs
        Sv = "SV" & catalogs
        For Each catalog In {Erp, Sv}
            Using connection = Open(catalog), command As New SqlCommand(File.ReadAllText(Path.Combine(StandIn.Root, "src", "Schema.sql")), connection)
                command.ExecuteNonQuery()
            End Using
        Next
        StartRequest({"DBServer=127.0.0.1," & StandIn.Port, "DBName=" & Erp, "SVDBName=" & Sv, "DBUserName=sa", "DBUserPassword=x",
                      "Platform=" & platform, "WO_NO=1001", "CompanyName=Acme Service"})
    End Sub

    ' Inserts one row; names and values alternate, and Nothing stands for null.
    Public Sub Insert(catalog As String, table As String, ParamArray namesAndValues As Object())
        Dim count = namesAndValues.Length \ 2
        Dim names = Enumerable.Range(0, count).Select(Function(i) namesAndValues(2 * i))
        Dim sql = "INSERT INTO " & table & " (" & String.Join(", ", names) & ") VALUES (" & String.Join(", ", Enumerable.Range(0, count).Select(Function(i) "@p" & i)) & ")"
        Using connection = Open(catalog), command As New SqlCommand(sql, connection)
            For i = 0 To count - 1
                Dim value = namesAndValues(2 * i + 1)
                If value Is Nothing Then
                    command.Parameters.AddWithValue("@p" & i, DBNull.Value)
                ElseIf TypeOf value Is Byte() Then
                    command.Parameters.AddWithValue("@p" & i, value)
                Else
                    command.Parameters.AddWithValue("@p" & i, Convert.ToString(value, CultureInfo.InvariantCulture))
                End If
            Next
            command.ExecuteNonQuery()
        End Using
    End Sub

    Private Function Open(catalog As String) As SqlConnection
        Dim connection As New SqlConnection("Data Source=127.0.0.1," & StandIn.Port & ";Initial Catalog=" & catalog & ";User ID=sa;Password=x")
        connection.Open()
        Return connection
    End Function

    ' The amounts of a tax result, one per entry.
    Public Function Amounts(entries As String(,)) As Double()
        Return Enumerable.Range(0, UBound(entries, 2) + 1).Select(Function(i) Math.Round(CDbl(entries(0, i)), 6)).ToArray()
    End Function

End Module
