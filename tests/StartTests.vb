Imports System.IO
Imports Xunit

Public Class StartTests
    Inherits Harness

    ''' <summary>
    ''' fields lists the expected template elements in order; the Soap program's template also has
    ''' KrakUsername and KrakPassword.
    ''' </summary>
    <Theory, InlineData(WebPost, "DSN_Username DSN_Password DSN_Servername DSN_DatabaseName KrakUploadUrl"),
     InlineData(Soap, "DSN_Username DSN_Password DSN_Servername DSN_DatabaseName KrakUploadUrl KrakUsername KrakPassword")>
    Public Sub WindowModeWithoutConfigurationWritesTheTemplate(ByVal program As String, ByVal fields As String)
        ' Started with no argument, the program runs in window mode, and its template lands in
        ' Folder because that is its working directory.
        Dim running As Process = Start(program)
        Dim template As XDocument = Nothing
        Try
            WaitFor(Function()
                        Try
                            ' Loading throws while the file is missing or only partly written, so
                            ' WaitFor keeps polling until it parses.
                            template = XDocument.Load(Path.Combine(Folder, "Serverconfiguration.cfg"), LoadOptions.PreserveWhitespace)
                            Return True
                        Catch ex As Exception
                            Return False
                        End Try
                    End Function)
        Finally
            ' The program does not end by itself in window mode, so it is killed whether or not
            ' the template appeared.
            Process.GetProcessById(running.Id).Kill()
        End Try
        Assert.Equal(fields, String.Join(" ", template.Root.Elements().Select(Function(e) e.Name.LocalName)))
        ' PreserveWhitespace keeps the single space that each template element must hold.
        Assert.All(template.Root.Elements(), Sub(e) Assert.Equal(" ", e.Value))
    End Sub

    <Theory, InlineData(WebPost), InlineData(Soap)>
    Public Sub UnattendedWithoutConfigurationFileSaysSoAndEnds(ByVal program As String)
        ' missing.cfg is never created; the output is compared whole, so it must be exactly this
        ' text, and Run also requires exit code 0.
        Assert.Equal("Error no Konfiguration", Run(program, Path.Combine(Folder, "missing.cfg")))
    End Sub

    <Fact>
    Public Sub UnattendedWithAFieldMissingFromTheConfigurationPrintsTheError()
        Dim configuration As String = WriteConfiguration("krak.cfg")
        Dim document As XDocument = XDocument.Load(configuration)
        document.Root.Element("KrakUploadUrl").Remove()
        document.Save(configuration)
        ' Only the WebPost program is checked for this case, and only the "Error " prefix of its
        ' output.
        Assert.StartsWith("Error ", Run(WebPost, configuration))
    End Sub

    <Theory, InlineData(WebPost), InlineData(Soap)>
    Public Sub WindowModeRunsWithTheConfigurationInTheCurrentFolder(ByVal program As String)
        StartDatabase()
        AddListing(101, True, 3)
        WriteConfiguration("Serverconfiguration.cfg")
        Dim running As Process = Start(program)
        Try
            ' With no argument, the program must pick up Serverconfiguration.cfg from Folder; no
            ' service stub listens, so the failure row is the proof that it ran.
            WaitFor(Function() Status() = "101=Fejl ved Upload/0")
        Finally
            Process.GetProcessById(running.Id).Kill()
        End Try
    End Sub
End Class
