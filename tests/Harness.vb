Imports System.Data.SqlClient
Imports System.IO
Imports System.Net.Sockets
Imports System.Web.Script.Serialization
Imports Xunit

' The Krak service stand-in listens on the fixed port of WindowsApplication1's App.config, so no two
' tests run at once.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Runs the programs as their users do (mono, MONO_IOMAP=all, the DISPLAY of the test run), each test in a
''' folder of its own, with the stand-ins of stubs/ that it starts.
''' </summary>
Public MustInherit Class Harness
    Implements IDisposable

    ''' <summary>
    ''' Start fills {0} with the name of the Output folder, so both programs are taken from the same
    ''' build folder as the tests.
    ''' </summary>
    Public Const WebPost As String = "src/WindowsApplication1WebPostTest/bin/{0}/net48/WindowsApplication1WebPostTest.exe"
    Public Const Soap As String = "src/WindowsApplication1/bin/{0}/net48/WindowsApplication1.exe"

    ''' <summary>
    ''' With a base directory of …/tests/bin/Debug/net48/, Output is …/tests/bin/Debug and Root is
    ''' the folder that holds tests, so Start runs
    ''' Root/src/WindowsApplication1/bin/Debug/net48/WindowsApplication1.exe.
    ''' </summary>
    Private Shared ReadOnly Output As String = Path.GetFullPath(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, ".."))
    Private Shared ReadOnly Root As String = Path.GetFullPath(Path.Combine(Output, "..", "..", ".."))

    ''' <summary>
    ''' xUnit creates a new instance for each test, so each test gets a fresh temporary folder.
    ''' </summary>
    Public ReadOnly Folder As String = Path.Combine(Path.GetTempPath(), "krak-" & Guid.NewGuid().ToString("N"))
    Private ReadOnly DatabasePort As Integer
    Private ReadOnly Stubs As New List(Of Process)

    Public Sub New()
        Directory.CreateDirectory(Folder)
        ' Port 0 lets the system pick a free loopback port; the listener is stopped again so the
        ' database stub can bind that port later.
        Dim listener As New TcpListener(Net.IPAddress.Loopback, 0)
        listener.Start()
        DatabasePort = CType(listener.LocalEndpoint, Net.IPEndPoint).Port
        listener.Stop()
    End Sub

    Public Function Start(ByVal program As String, ByVal ParamArray args() As String) As Process
        Dim exe As String = Path.Combine(Root, String.Format(program, New DirectoryInfo(Output).Name))
        ' The executable and each argument are wrapped in double quotes, so paths with spaces
        ' reach the program as single arguments.
        Dim info As New ProcessStartInfo("mono", """" & exe & """" & String.Concat(args.Select(Function(a) " """ & a & """")))
        info.UseShellExecute = False
        info.RedirectStandardOutput = True
        info.RedirectStandardError = True
        ' Relative files such as Serverconfiguration.cfg are read and written in the test's own
        ' folder.
        info.WorkingDirectory = Folder
        info.EnvironmentVariables("MONO_IOMAP") = "all"
        ' The caller owns the returned process: Run disposes of it, and the window-mode tests kill
        ' it themselves.
        Return Process.Start(info)
    End Function

    ''' <summary>Runs a program unattended to its end and returns what it printed.</summary>
    Public Function Run(ByVal program As String, ByVal configuration As String) As String
        Using running As Process = Start(program, configuration)
            ' The read of standard error starts before the wait, so its text is ready for the
            ' failure message.
            Dim errors As Threading.Tasks.Task(Of String) = running.StandardError.ReadToEndAsync()
            ' A run still going after 120000 ms, which is two minutes, is killed.
            If Not running.WaitForExit(120000) Then running.Kill()
            ' A nonzero exit fails the test and shows what the program wrote to standard error, so
            ' even runs that print an error must end with code 0.
            Assert.True(running.ExitCode = 0, "exit code " & running.ExitCode & ": " & errors.Result)
            Return running.StandardOutput.ReadToEnd()
        End Using
    End Function

    ''' <summary>Polls until the check holds, for a minute at the most.</summary>
    Public Shared Sub WaitFor(ByVal check As Func(Of Boolean))
        ' The deadline is checked only after a failed check, so a check that passes at once never
        ' fails; at 200 ms a poll, that allows about 300 polls.
        Dim deadline As Date = Date.Now.AddMinutes(1)
        Do Until check()
            Assert.True(Date.Now < deadline, "gave up waiting")
            Threading.Thread.Sleep(200)
        Loop
    End Sub

    Public Sub StartDatabase()
        ' The stub gets the same sa/secret login that Query and WriteConfiguration's default use,
        ' and a database file inside Folder, so its data lasts only for this test.
        StartStub("tds_server.py", DatabasePort, "sa", "secret", Path.Combine(Folder, "krak.db"))
    End Sub

    ''' <summary>Starts the Krak service stand-in with these case numbers already stored.</summary>
    Public Sub StartKrakService(ByVal ParamArray stored() As String)
        ' StartKrakService("101", "900") writes {"101": {},"900": {}}, and no arguments write {},
        ' which Houses reads back as empty.
        File.WriteAllText(Path.Combine(Folder, "houses.json"), "{" & String.Join(",", stored.Select(Function(n) """" & n & """: {}")) & "}")
        ' Port 8731 matches KrakUploadUrl in WriteConfiguration.
        StartStub("krak_service.py", 8731, "krak", "krakpw", Path.Combine(Folder, "houses.json"))
    End Sub

    Private Sub StartStub(ByVal script As String, ByVal port As Integer, ByVal ParamArray args() As String)
        ' The script path, port and remaining arguments are joined with single spaces and no
        ' quoting.
        Dim info As New ProcessStartInfo("python3", String.Join(" ", {Path.Combine(Root, "stubs", script), CStr(port)}.Concat(args)))
        info.UseShellExecute = False
        ' The stub joins Stubs before the wait, so Dispose kills it even if it never starts
        ' listening.
        Stubs.Add(Process.Start(info))
        ' The stub counts as ready once a TCP connection succeeds; only a SocketException means
        ' "not yet", and any other exception ends the test.
        WaitFor(Function()
                    Try
                        Using client As New TcpClient("127.0.0.1", port)
                            Return True
                        End Using
                    Catch ex As SocketException
                        Return False
                    End Try
                End Function)
    End Sub

    ''' <summary>
    ''' Both passwords default to the ones the stubs are started with, so passing any other value
    ''' makes that login fail; the full path of the written file is returned.
    ''' </summary>
    Public Function WriteConfiguration(ByVal fileName As String, Optional ByVal databasePassword As String = "secret", Optional ByVal krakPassword As String = "krakpw") As String
        Dim file As String = Path.Combine(Folder, fileName)
        Dim configuration = <ServerConfiguration>
                                <DSN_Username>sa</DSN_Username>
                                <DSN_Password><%= databasePassword %></DSN_Password>
                                <DSN_Servername>127.0.0.1,<%= DatabasePort %></DSN_Servername>
                                <DSN_DatabaseName>Krak</DSN_DatabaseName>
                                <KrakUploadUrl>http://127.0.0.1:8731/upload</KrakUploadUrl>
                                <KrakUserID>17</KrakUserID>
                                <KrakUsername>krak</KrakUsername>
                                <KrakPassword><%= krakPassword %></KrakPassword>
                                <KrakUrlTilVisning>http://krak.test/vis</KrakUrlTilVisning>
                            </ServerConfiguration>
        configuration.Save(file)
        Return file
    End Function

    ''' <summary>Runs parameterized SQL on the stand-in; the values are @p0, @p1, …, Nothing as NULL.</summary>
    Public Function Query(ByVal sql As String, ByVal ParamArray values() As Object) As DataTable
        ' Pooling=false keeps any connection from outliving the call; the login is fixed and does
        ' not follow WriteConfiguration.
        Using connection As New SqlConnection("user id=sa;password=secret;initial catalog=Krak;Pooling=false;data source=127.0.0.1," & DatabasePort)
            connection.Open()
            Dim command As New SqlCommand(sql, connection)
            For i As Integer = 0 To values.Length - 1
                ' Nothing values are sent as DBNull, so the column stores NULL.
                command.Parameters.AddWithValue("@p" & i, If(values(i), DBNull.Value))
            Next
            Dim table As New DataTable
            ' Load reads the whole result; for an insert, the table comes back empty.
            table.Load(command.ExecuteReader())
            Return table
        End Using
    End Function

    ''' <summary>
    ''' Adds a listing with the same number in Sagsnummer and SagsNr; with blanks, NULL in the columns where
    ''' both programs send a default.
    ''' </summary>
    Public Sub AddListing(ByVal sagsNr As Integer, ByVal active As Boolean, ByVal ejendomsType As Object, Optional ByVal urlTilVisning As String = Nothing, Optional ByVal blanks As Boolean = False)
        ' With blanks set, only the values wrapped in orNull become NULL; EjendomsType,
        ' coordinates, postal data, picture, URL and AktivPaaKrak always keep their given values.
        Dim orNull = Function(value As Object) If(blanks, Nothing, value)
        ' For sagsNr 102: Sagsnummer is "102", KontantPris is 102000, Udbetaling is 10200,
        ' Husnummer is 102 Mod 50 = 2, and Picture is hus102.jpg.
        Query("insert into Krak_Upload (MaeglerID, mglKaede, Sagsnummer, SagsNr, KontantPris, Udbetaling, BoligAreal, EjendomsType, IntroTekst, UTMKoordinatX, UTMKoordinatY, Vejnavn, Husnummer, Postnummer, Postdistrikt, Picture, UrlTilVisning, AktivPaaKrak) " &
              "values (@p0, @p1, @p2, @p3, @p4, @p5, @p6, @p7, @p8, @p9, @p10, @p11, @p12, @p13, @p14, @p15, @p16, @p17)",
              orNull(7), orNull("Kæden"), CStr(sagsNr), sagsNr, orNull(sagsNr * 1000), orNull(sagsNr * 100), orNull(120), ejendomsType, orNull("Hus nr " & sagsNr & " & have + kælder = 100%"),
              61234567, 12345678, orNull("Åboulevarden"), sagsNr Mod 50, 8000, "Aarhus C", "hus" & sagsNr & ".jpg", urlTilVisning, active)
    End Sub

    Public Sub AddStatus(ByVal sagsNr As String, ByVal fejlbeskrivelse As String, ByVal statuskode As Integer)
        Query("insert into Krak_Status (SagsNr, fejlbeskrivelse, statuskode) values (@p0, @p1, @p2)", sagsNr, fejlbeskrivelse, statuskode)
    End Sub

    ''' <summary>Krak_Status as "SagsNr=fejlbeskrivelse/statuskode;…", ordered by number.</summary>
    Public Function Status() As String
        ' Each row becomes "SagsNr=fejlbeskrivelse/statuskode" and the rows are joined with ";";
        ' an empty table gives an empty string.
        Return String.Join(";", Query("select SagsNr, fejlbeskrivelse, statuskode from Krak_Status order by SagsNr").Rows.Cast(Of DataRow)().Select(Function(row) row(0) & "=" & row(1) & "/" & row(2)))
    End Function

    ''' <summary>The houses that the Krak service stand-in holds, by case number.</summary>
    Public Function Houses() As Dictionary(Of String, Object)
        ' The file is read again on each call, so the result shows what the service stub has
        ' written since it started.
        Return New JavaScriptSerializer().DeserializeObject(File.ReadAllText(Path.Combine(Folder, "houses.json")))
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        ' The stubs are killed and awaited before deletion, so their files in Folder are no longer
        ' held open.
        For Each stub As Process In Stubs
            stub.Kill()
            stub.WaitForExit()
        Next
        ' An IOException from the deletion is ignored and leaves the folder in the temporary path.
        Try
            Directory.Delete(Folder, True)
        Catch ex As IOException
        End Try
    End Sub
End Class
