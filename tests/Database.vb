''' <summary>
''' The SQL Server stand-in on a fresh database file that holds schema.sql and the rows given.
''' </summary>
Public Class Database
    Implements IDisposable

    Public ReadOnly ConnectionString As String
    ''' <summary>
    ''' This random folder under the temp path holds vv.db, the edited Params.XML, the LizMig copy
    ''' and its journal, and Dispose deletes all of it recursively.
    ''' </summary>
    Private ReadOnly Folder As String = IO.Path.Combine(IO.Path.GetTempPath(), IO.Path.GetRandomFileName())
    ''' <summary>
    ''' SqlServer.exe, schema.sql, Params.XML and LizMig.exe are read from the test output
    ''' directory.
    ''' </summary>
    Private ReadOnly Here As String = AppDomain.CurrentDomain.BaseDirectory
    Private ReadOnly Server As Process

    Public Sub New(ByVal rows As String)
        IO.Directory.CreateDirectory(Folder)
        ' Binding to port 0 lets the system pick a free loopback port, and the listener is stopped
        ' before the server starts so that the server can bind that port.
        Dim free As New Net.Sockets.TcpListener(Net.IPAddress.Loopback, 0)
        free.Start()
        Dim port As Integer = CType(free.LocalEndpoint, Net.IPEndPoint).Port
        free.Stop()
        Server = Process.Start(New ProcessStartInfo("mono", String.Format("""{0}"" ""{1}"" {2}", IO.Path.Combine(Here, "SqlServer.exe"), IO.Path.Combine(Folder, "vv.db"), port)) With {.UseShellExecute = False, .RedirectStandardOutput = True})
        ' Blocks until the server prints its first line, which the constructor treats as the sign
        ' that the server accepts connections.
        Server.StandardOutput.ReadLine()
        ConnectionString = "Data Source=127.0.0.1," & port & ";Initial Catalog=VV;User ID=test;Password=test"
        ' The schema script and the rows run as one batch, so the rows can use its tables and any
        ' rows it seeds.
        Using connection As New SqlClient.SqlConnection(ConnectionString), command As New SqlClient.SqlCommand(IO.File.ReadAllText(IO.Path.Combine(Here, "schema.sql")) & rows, connection)
            connection.Open()
            command.ExecuteNonQuery()
        End Using
    End Sub

    ''' <summary>
    ''' Runs a copy of LizMig.exe with the shipped Params.XML pointed at this database and at a
    ''' journal of its own, the source queries numbered in failing reading a missing table, and
    ''' returns the journal.
    ''' </summary>
    Public Function RunLizMig(ByVal sim As Boolean, ByVal ParamArray failing() As Integer) As String
        Dim params As New Xml.XmlDocument
        params.Load(IO.Path.Combine(Here, "Params.XML"))
        params.SelectSingleNode("/Configuration/SQLConnectionString").InnerText = ConnectionString
        params.SelectSingleNode("/Configuration/Journalfile").InnerText = IO.Path.Combine(Folder, "Journal.txt")
        params.SelectSingleNode("/Configuration/Sim").InnerText = sim.ToString()
        ' Each number n replaces MainQuery_Typn; for example, failing 1 and 4 break MainQuery_Typ1
        ' and MainQuery_Typ4.
        For Each query As Integer In failing
            params.SelectSingleNode("/Configuration/MainQuery_Typ" & query).InnerText = "select * from Missing"
        Next
        params.Save(IO.Path.Combine(Folder, "Params.XML"))
        ' File.Copy throws if the target exists, so RunLizMig can run only once per Database.
        IO.File.Copy(IO.Path.Combine(Here, "LizMig.exe"), IO.Path.Combine(Folder, "LizMig.exe"))
        Using run As Process = Process.Start(New ProcessStartInfo("mono", """" & IO.Path.Combine(Folder, "LizMig.exe") & """") With {.UseShellExecute = False})
            ' The test fails if LizMig runs longer than two minutes or exits nonzero, and the
            ' journal is read only after a clean exit.
            Assert.True(run.WaitForExit(120000))
            Assert.Equal(0, run.ExitCode)
        End Using
        Return IO.File.ReadAllText(IO.Path.Combine(Folder, "Journal.txt"))
    End Function

    ''' <summary>
    ''' The rows of table whose column holds value.
    ''' </summary>
    Public Function Rows(ByVal table As String, ByVal column As String, ByVal value As Object) As DataRowCollection
        ' Only value is passed as a parameter; table and column are pasted into the SQL text, so
        ' callers must pass plain identifiers.
        Using adapter As New SqlClient.SqlDataAdapter("select * from " & table & " where " & column & "=@value", ConnectionString)
            adapter.SelectCommand.Parameters.AddWithValue("@value", value)
            Dim result As New DataTable
            ' Fill opens and closes its own connection, and the filled DataTable stays usable
            ' after the adapter is disposed.
            adapter.Fill(result)
            Return result.Rows
        End Using
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        ' The server is killed before the folder is deleted because it holds vv.db inside that
        ' folder.
        Server.Kill()
        Server.Dispose()
        IO.Directory.Delete(Folder, True)
    End Sub

End Class
