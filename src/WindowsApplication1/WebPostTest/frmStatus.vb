' Runs one synchronisation pass from a database to a SOAP house-listing service, either windowed
' or from the command line, and reports progress on this form. Load picks the mode, then
' RunKrakUpload reads an XML ServerConfiguration, opens the database through InitDB and reads two
' DataSets. Each source row is uploaded with UploadKrakTorsalinIT, and the outcome is written to a
' status list through SQLModule. Each status-list row whose case number SQLModule no longer finds
' in the upload source is then deleted remotely with SletKrakHusTorsalinIT. The result counters
' and the mode live in shared fields of the form, and every step reports through UpdateProgress to
' the progress bar and two labels.
Imports System.Data.SqlClient
Imports System.Net
Imports System.Threading
Imports System.Data.Odbc
Imports System.Text

Namespace WebPostTest

''' <summary>
''' The form is both the user interface and the worker. The whole run executes synchronously on the
''' UI thread inside Load, so repaints happen only through the explicit Refresh calls in
''' InitProgress and Progress.
''' </summary>
Public Class frmStatus
    Private GroupBox1 As System.Windows.Forms.GroupBox

    Public _UpdateProgress As UpdateProgressDelegate

    Public allDone As New ManualResetEvent(False)


    Public AppPath As String
    ''' <summary>
    ''' Set only by LoadServerConfigurationFromDisk or by the template branch in RunKrakUpload. It
    ''' stays Nothing when the file cannot be deserialized, and RunKrakUpload checks for that before
    ''' any database or service work.
    ''' </summary>
    Public Configuration As ServerConfiguration
    Public Delegate Sub InitProgressDelegate(ByVal count As Integer)
    ''' <summary>
    ''' Counters for one run, shown together in the final summary: fejloverførsel counts failed
    ''' first-time uploads only, and failed updates of existing entries are not counted.
    ''' RunKrakUpload adds to these counters and never resets them.
    ''' </summary>
    Public fejloverførsel As Integer

    Public newForm As frmStatus
    Public newThread As Thread

    Public NyeOverført As Integer
    Public opdateret As Integer
    ''' <summary>
    ''' Its default value is 0, which is console, until Load sets it. Many messages and all
    ''' Close-button toggling are gated on window.
    ''' </summary>
    Public RunType As StartUpType

    Public Slettet As Integer

    ''' <summary>
    ''' Signature shared by UpdateProgress and Progress: Count becomes the progress-bar value,
    ''' Status1 the first label and Status2 the second.
    ''' </summary>
    Public Delegate Sub UpdateProgressDelegate(ByVal Count As Integer, ByVal Status1 As String, ByVal Status2 As String)
    Enum StartUpType As Integer
        console = 0
        window = 1
    End Enum

    ''' <summary>
    ''' Returns True only when the file exists. If File.Exists throws, the empty Catch falls through
    ''' and the function returns its default, False.
    ''' </summary>
    Public Function CheckFileExist(ByVal FileExist As String) As Boolean
        Try
            If System.IO.File.Exists(FileExist) Then
                Return True
            Else
                Return False

            End If
        Catch ex As Exception

        End Try
    End Function

    Private Sub cmdLuk_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdLuk.Click
        Try
            Me.Close()
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Any command-line argument switches to console mode. The first argument is taken as the full
    ''' path of the configuration file, and without arguments the file is looked for in the current
    ''' directory.
    ''' </summary>
    Private Sub frmStatus_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Try
            If My.Application.CommandLineArgs.Count > 0 Then
                RunType = StartUpType.console
                Me.WindowState = FormWindowState.Minimized
                RunKrakUpload(My.Application.CommandLineArgs(0))
                ' Ends this thread's message loop once the run is over, so a console-mode
                ' invocation exits without user interaction.
                Application.ExitThread()
            Else
                ' The form is shown before the run starts so that progress is visible. The close
                ' button stays disabled until a branch of RunKrakUpload re-enables it.
                Me.Show()
                RunType = StartUpType.window
                cmdLuk.Enabled = False
                RunKrakUpload()
            End If

        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Resets the bar to block style and a range of 0 to Count. The loops then call Progress with
    ''' indexes 1 to Count. A later value above Maximum would make the ProgressBar throw, and the
    ''' empty Catch in Progress would swallow that.
    ''' </summary>
    Public Sub InitProgress(ByVal Count As Integer)
        Try
            ProgressBar1.Style = ProgressBarStyle.Blocks
            ProgressBar1.Value = 0
            ProgressBar1.Step = 1
            ProgressBar1.Maximum = Count
            Me.Refresh()
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Deserializes a ServerConfiguration from XML into the Configuration field. On a missing file
    ''' it shows a message box in both modes, and on a read error only in window mode. In either
    ''' case Configuration keeps its previous value.
    ''' </summary>
    Public Sub LoadServerConfigurationFromDisk(ByRef mypath As String)
        Dim MyConfig As ServerConfiguration
        Dim mySerializer As System.Xml.Serialization.XmlSerializer
        Dim myFilestream As System.IO.FileStream = Nothing
        Try
            If System.IO.File.Exists(mypath) Then

                ' Create an instance of the XmlSerializer specifying the type.
                mySerializer = New System.Xml.Serialization.XmlSerializer(GetType(ServerConfiguration))


                ' FileShare.ReadWrite lets the file be opened even while another process holds it
                ' open for writing.
                myFilestream = New System.IO.FileStream(mypath, IO.FileMode.Open, IO.FileAccess.Read, IO.FileShare.ReadWrite)
                MyConfig = CType(mySerializer.Deserialize(myFilestream), ServerConfiguration)

                Configuration = MyConfig

                myFilestream.Close()
                myFilestream = Nothing
                mySerializer = Nothing
            Else
                MsgBox("kan ikke finde konfigurations fil")
            End If
        Catch ex As Exception
            ' Closes the stream on a deserialization failure so the file handle is not held for
            ' the rest of the run.
            If Not IsNothing(myFilestream) Then myFilestream.Close()
            If RunType = StartUpType.window Then
                MsgBox("fejl ved læsning af konfiguratoins fil " & ex.Message)
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Must run on the thread that owns the controls. Refresh forces an immediate repaint, because
    ''' the synchronous run gives the message loop no chance to paint.
    ''' </summary>
    Public Sub Progress(ByVal Count As Integer, ByVal Status1 As String, ByVal Status2 As String)
        Try
            ProgressBar1.Value = Count
            Label1.Text = Status1
            Label2.Text = Status2
            Me.Refresh()
        Catch ex As Exception

        End Try
    End Sub


    ''' <summary>
    ''' An empty Path means the current directory plus "\Serverconfiguration.cfg". A non-empty Path
    ''' is used as the configuration file itself and must already exist. If the default file is
    ''' missing, a template is written and the run stops, so the user can fill it in first.
    ''' </summary>
    Public Sub RunKrakUpload(Optional ByVal Path As String = "")
        Try

            ' Invoked synchronously on the current thread, so every status update is a direct call
            ' to UpdateProgress.
            Dim MyUpdateProgress As UpdateProgressDelegate = AddressOf UpdateProgress

            If Path.Length > 0 Then
                AppPath = Path
                If Not CheckFileExist(AppPath) Then
                    If RunType = StartUpType.console Then Console.Write("Error no Konfiguration")
                    Exit Sub
                End If
                LoadServerConfigurationFromDisk(AppPath)
            Else
                ' The current directory depends on how the process was started, not on where the
                ' executable lives.
                AppPath = My.Computer.FileSystem.CurrentDirectory
                If CheckFileExist(AppPath & "\Serverconfiguration.cfg") Then
                    MyUpdateProgress.Invoke(0, "Henter", "konfigurations fil : " & AppPath & "\Serverconfiguration.cfg")
                    LoadServerConfigurationFromDisk(AppPath & "\Serverconfiguration.cfg")
                Else
                    ' Template written when no file exists. Each listed field holds a single
                    ' space, and fields not set here keep whatever ServerConfiguration's
                    ' constructor gives them.
                    Configuration = New ServerConfiguration
                    With Configuration
                        .DSN_DatabaseName = " "
                        .DSN_Password = " "
                        .DSN_Servername = " "
                        .DSN_Username = " "
                        .KrakUploadUrl = " "
                        .KrakUsername = " "
                        .KrakPassword = " "
                    End With
                    SaveServerConfigurationToDisk(AppPath & "\Serverconfiguration.cfg", Configuration)
                    MyUpdateProgress.Invoke(0, "Ingen konfigurations fil", "Ny konfigurations fil oprettet " & AppPath & "\Serverconfiguration.cfg")
                    cmdLuk.Enabled = True
                    If RunType = StartUpType.console Then Console.Write("Error no Konfiguration")
                    Exit Sub
                End If

            End If

            If Not IsNothing(Configuration) Then
                ' All four fields must be non-empty; DSN_Servername is not checked. "And"
                ' evaluates every operand. A field missing from the file deserializes as Nothing,
                ' its .Length then throws, and the outer Catch ends the run with the error.
                If Configuration.DSN_DatabaseName.Length > 0 And Configuration.DSN_Password.Length > 0 And Configuration.DSN_Username.Length > 0 And _
                Configuration.KrakUploadUrl.Length > 0 Then
                    ' Only when InitDB returns True are the two DataSets read. Otherwise window
                    ' mode shows a no-access message and console mode prints nothing.
                    If InitDB(Configuration.DSN_Username, Configuration.DSN_Password, Configuration.DSN_Servername, Configuration.DSN_DatabaseName) Then
                        Dim DSkrakdata As New DataSet
                        Dim dSKrakstatus As New DataSet
                        DSkrakdata = HentKrakdataFraDB()
                        ' The status list is read before the upload loop runs. The deletion pass
                        ' therefore works from the list as it stood before this run's inserts and
                        ' updates.
                        dSKrakstatus = HentKrakStatusListeFraDB()
                        ' With no source rows the upload loop is skipped, but the deletion pass
                        ' below still runs. Every status entry is then checked against the upload
                        ' source.
                        If Not IsNothing(DSkrakdata) AndAlso DSkrakdata.Tables.Count > 0 AndAlso DSkrakdata.Tables(0).Rows.Count > 0 Then
                            If RunType = StartUpType.window Then
                                InitProgress(DSkrakdata.Tables(0).Rows.Count)
                            End If
                            Dim Index As Integer
                            ' Column 3 holds the case number. It keys both the status-list lookups
                            ' and the service calls for each row.
                            For Each row As DataRow In DSkrakdata.Tables(0).Rows

                                Index += 1
                                If RunType = StartUpType.window Then MyUpdateProgress.Invoke(Index, "Opdaterer Krak", "")

                                ' An existing status entry takes the update path, which records
                                ' FejlVedOpdatering or OpdateretSuccess. A new case number takes
                                ' the insert path, which records FejlVedUpload or UploadSuccess.
                                If SQLModule.TjekSagsNummerIStatusListe(row(3)) Then
                                    If Not UploadKrakTorsalinIT(row) Then
                                        SQLModule.UpdateSagsNummerIStatusListe(row(3), "Fejl ved Opdatering af sag", FejlType.FejlVedOpdatering)
                                    Else
                                        SQLModule.UpdateSagsNummerIStatusListe(row(3), "Sag Opdateret", FejlType.OpdateretSuccess)
                                        opdateret += 1
                                    End If
                                Else
                                    If Not UploadKrakTorsalinIT(row) Then
                                        SQLModule.InsertSagsNummerIStatusListe(row(3), "Fejl ved Upload", FejlType.FejlVedUpload)
                                        fejloverførsel = fejloverførsel + 1
                                    Else
                                        SQLModule.InsertSagsNummerIStatusListe(row(3), "Uploaded", FejlType.UploadSuccess)
                                        NyeOverført = NyeOverført + 1
                                    End If
                                End If
                            Next

                        End If

                        If Not IsNothing(dSKrakstatus) Then
                            Dim Index As Integer
                            If dSKrakstatus.Tables.Count > 0 AndAlso dSKrakstatus.Tables(0).Rows.Count > 0 Then
                                If RunType = StartUpType.window Then
                                    InitProgress(dSKrakstatus.Tables(0).Rows.Count)
                                End If
                                ' Column 0 of the status DataSet is the case number. An entry that
                                ' SQLModule still finds in the upload source is left alone.
                                For Each row As DataRow In dSKrakstatus.Tables(0).Rows

                                    Index = Index + 1
                                    If RunType = StartUpType.window Then MyUpdateProgress.Invoke(Index, "Tjekker poster der skal slettes", "")
                                    If Not SQLModule.TjekSagsNummerIKrakUpload(row(0)) Then
                                        If Not SletKrakHusTorsalinIT(row(0)) Then
                                            SQLModule.UpdateSagsNummerIStatusListe(row(0), "Sletning fejlet", FejlType.SletHusFailed)
                                        Else
                                            ' Slettet is counted once the remote delete succeeds,
                                            ' even when removing the local status entry then fails
                                            ' and is recorded as SletHusFailed.
                                            If Not SQLModule.SletSagsNummerIStatusListe(row(0)) Then
                                                SQLModule.UpdateSagsNummerIStatusListe(row(0), "Sletning i status fejlet", FejlType.SletHusFailed)
                                            End If
                                            Slettet = Slettet + 1
                                        End If
                                    End If
                                Next
                            End If
                            If RunType = StartUpType.window Then
                                ' Index equals the number of status rows here, so the bar ends
                                ' full. If there were no status rows, Index is 0.
                                MyUpdateProgress.Invoke(Index, "Krak uploade afsluttet", "[Nye huse overført : " & CStr(NyeOverført) & "] [Opdaterede huse : " & CStr(opdateret) & "] [Slettet huse : " & CStr(Slettet) & "] [Fejlet : " & CStr(fejloverførsel) & "]")
                                cmdLuk.Enabled = True
                            End If

                        End If
                    Else
                        If RunType = StartUpType.window Then
                            MyUpdateProgress.Invoke(0, "Ingen adgang til databasen", "")
                            cmdLuk.Enabled = True
                        End If

                    End If
                Else
                    If RunType = StartUpType.window Then
                        cmdLuk.Enabled = True
                        MyUpdateProgress.Invoke(0, "Husk af udfylde alle felter i konfigurationsfilen", "")
                    End If
                End If
            Else
                ' Reached when deserialization failed or left Configuration as Nothing. This
                ' message is sent in both modes, while the other messages are window-only.
                MyUpdateProgress.Invoke(0, "Ingen data i konfigurations", "konfigurations fil : " & AppPath & "\Serverconfiguration.cfg")
                If RunType = StartUpType.window Then cmdLuk.Enabled = True
                Exit Sub
            End If

        Catch ex As Exception
            ' Any exception in the run ends up here. Window mode shows the message in the second
            ' label, and console mode writes it to standard output.
            If RunType = StartUpType.window Then
                UpdateProgress(0, "Fejl ved Krak upload", ex.Message)
                cmdLuk.Enabled = True
            Else
                Console.Write("Error " & ex.Message)
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Serializes the settings as XML to mypath. It returns True on success and False after closing
    ''' the stream on any error.
    ''' </summary>
    Public Function SaveServerConfigurationToDisk(ByRef mypath As String, ByRef mySettings As ServerConfiguration)
        Dim mySerializer As System.Xml.Serialization.XmlSerializer
        Dim myFilestream As System.IO.FileStream = Nothing
        Try
            ' Create an instance of the XmlSerializer specifying the type.
            mySerializer = New System.Xml.Serialization.XmlSerializer(GetType(ServerConfiguration))

            ' FileMode.Create replaces any existing file at this path.
            myFilestream = New System.IO.FileStream(mypath, IO.FileMode.Create)
            mySerializer.Serialize(myFilestream, mySettings)
            myFilestream.Close()
            myFilestream = Nothing
            mySerializer = Nothing
            Return True
        Catch ex As Exception
            If Not IsNothing(myFilestream) Then myFilestream.Close()
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Returns True when DeleteHouse completes without an exception. The string that the service
    ''' returns is not inspected.
    ''' </summary>
    Public Function SletKrakHusTorsalinIT(ByVal Sagsnummer As String) As Boolean
        Dim krakupload As KrakUploadService.LRHuseSoapClient = Nothing
        Try

            krakupload = New KrakUploadService.LRHuseSoapClient()
            Dim SletAction As String
            SletAction = krakupload.DeleteHouse(Configuration.KrakUserID, Configuration.KrakUsername, Configuration.KrakPassword, Sagsnummer)
            krakupload.Close()
            Return True

        Catch ex As Exception
            ' Abort rather than Close, because closing a faulted WCF client can itself throw.
            If Not IsNothing(krakupload) Then krakupload.Abort()
            Debug.WriteLine("Error in SletKrakHusTorsalinIT " & ex.Message)
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Posts a delete request as a URL-encoded form to KrakUploadUrl. Apart from the encoded case
    ''' number and Slet=TRUE, every field is a fixed placeholder. The call counts as a success only
    ''' when the whole response body is exactly "OK".
    ''' </summary>
    Public Function SletKrakHusOld(ByVal Sagsnummer As String) As Boolean

        Try
            Dim myRequest As HttpWebRequest
            Dim requestStream As System.IO.Stream
            Dim PostString As StringBuilder
            Dim Buffer() As Byte
            Dim PostVerifikation As Object

            myRequest = WebRequest.Create(Configuration.KrakUploadUrl)
            myRequest.ContentType = "application/x-www-form-urlencoded"
            myRequest.Method = "POST"
            ' Timeout is in milliseconds, so a request that hangs for 20 seconds throws and the
            ' function returns False.
            myRequest.Timeout = 20000
            requestStream = myRequest.GetRequestStream

            PostString = New StringBuilder
            PostString.Append("MaeglerID=9999&")
            PostString.Append("mglDebitorNr=9999&")
            PostString.Append("mglKaede=INGEN&")
            PostString.Append("Sagsnummer=" & HttpUtility.UrlEncode(Sagsnummer, Encoding.GetEncoding("ISO-8859-1")) & "&")
            PostString.Append("SagsNr=" & HttpUtility.UrlEncode(Sagsnummer, Encoding.GetEncoding("ISO-8859-1")) & "&")
            PostString.Append("Slet=TRUE&")
            PostString.Append("KontantPris=0&")
            PostString.Append("Udbetaling=0&")
            PostString.Append("BruttoYdelse=0&")
            PostString.Append("NettoYdelse=0&")
            PostString.Append("BoligAreal=0&")
            PostString.Append("GrundAreal=0&")
            PostString.Append("AntalRum=0&")
            PostString.Append("AntalEtager=0&")
            PostString.Append("EjendomsType=0&")
            PostString.Append("ByggeAar=0&")
            PostString.Append("IntroTekst=" & "&")
            PostString.Append("UTMKoordinatX=0&")
            PostString.Append("UTMKoordinatY=0&")
            PostString.Append("KrakVejNr=0&")
            PostString.Append("KrakHusNr=0&")
            PostString.Append("Vejnavn=" & "&")
            PostString.Append("Husnummer=0&")
            PostString.Append("Husbogstav=" & "&")
            PostString.Append("EjdAdrSide=" & "&")
            PostString.Append("EjdAdrEtage=" & "&")
            PostString.Append("EjdAdrStednavn=" & "&")
            PostString.Append("Postnummer=" & "&")
            PostString.Append("Postdistrikt=" & "&")
            PostString.Append("Picture=" & "&")

            Dim myReaddata As String
            myReaddata = PostString.ToString
            ' ISO-8859-1 encodes every character as one byte. That makes the byte count equal to
            ' myReaddata.Length, which is the count passed to Write.
            Buffer = System.Text.Encoding.GetEncoding("ISO-8859-1").GetBytes(myReaddata)
            requestStream.Write(Buffer, 0, myReaddata.Length)
            requestStream.Close()

            Dim myHttpWebResponse As HttpWebResponse
            myHttpWebResponse = CType(myRequest.GetResponse(), HttpWebResponse)
            Dim sr As System.IO.StreamReader = New System.IO.StreamReader(myHttpWebResponse.GetResponseStream)

            PostVerifikation = sr.ReadToEnd

            myHttpWebResponse.Close()

            If PostVerifikation = "OK" Then
                Return True
            Else
                Return False
            End If
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Wrapper that the progress delegate points at. It swallows any exception from updating the
    ''' controls, so a display problem cannot abort the run.
    ''' </summary>
    Private Sub UpdateProgress(ByVal Count As Integer, ByVal Status1 As String, ByVal Status2 As String)
        Try

            Progress(Count, Status1, Status2)

        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Builds one form-encoded POST from row columns 0 to 28 and sends it to KrakUploadUrl. It
    ''' returns True only when the response body is exactly "OK", and False on any other reply or
    ''' any exception.
    ''' </summary>
    Private Function UploadKrakDataOld(ByVal row As DataRow) As Boolean
        Try
            Dim myRequest As HttpWebRequest
            Dim requestStream As System.IO.Stream
            Dim PostString As StringBuilder
            Dim Buffer() As Byte
            Dim PostVerifikation As Object

            myRequest = WebRequest.Create(Configuration.KrakUploadUrl)
            myRequest.ContentType = "application/x-www-form-urlencoded"
            myRequest.Method = "POST"
            myRequest.Timeout = 20000
            requestStream = myRequest.GetRequestStream

            PostString = New StringBuilder
            ' DBNull columns are sent as empty values or 0. EjendomsType instead falls back to 1.
            If Not IsDBNull(row(0)) Then
                PostString.Append("MaeglerID=" & CStr(row(0)) & "&")
            Else
                PostString.Append("MaeglerID=" & "&")
            End If

            If Not IsDBNull(row(1)) Then
                PostString.Append("mglDebitorNr=" & CStr(row(1)) & "&")
            Else
                PostString.Append("mglDebitorNr=" & "&")
            End If
            If Not IsDBNull(row(2)) Then
                ' Text columns are URL-encoded as ISO-8859-1, so a letter such as "Æ" becomes the
                ' single escape "%c6" rather than a two-byte UTF-8 sequence.
                PostString.Append("mglKaede=" & HttpUtility.UrlEncode(CStr(row(2)), Encoding.GetEncoding("ISO-8859-1")) & "&")
            Else
                PostString.Append("mglKaede=" & "&")
            End If
            If Not IsDBNull(row(3)) Then
                PostString.Append("Sagsnummer=" & HttpUtility.UrlEncode(CStr(row(3)), Encoding.GetEncoding("ISO-8859-1")) & "&")
            Else
                PostString.Append("Sagsnummer=" & "&")
            End If
            If Not IsDBNull(row(4)) Then
                PostString.Append("SagsNr=" & CStr(row(4)) & "&")
            Else
                PostString.Append("SagsNr=0&")
            End If

            If Not IsDBNull(row(5)) Then
                PostString.Append("KontantPris=" & CStr(row(5)) & "&")
            Else
                PostString.Append("KontantPris=0&")
            End If
            If Not IsDBNull(row(6)) Then
                PostString.Append("Udbetaling=" & CStr(row(6)) & "&")
            Else
                PostString.Append("Udbetaling=0&")
            End If
            If Not IsDBNull(row(7)) Then
                PostString.Append("BruttoYdelse=" & CStr(row(7)) & "&")
            Else
                PostString.Append("BruttoYdelse=0&")
            End If
            If Not IsDBNull(row(8)) Then
                PostString.Append("NettoYdelse=" & CStr(row(8)) & "&")
            Else
                PostString.Append("NettoYdelse=0&")
            End If
            If Not IsDBNull(row(9)) Then
                PostString.Append("BoligAreal=" & CStr(row(9)) & "&")
            Else
                PostString.Append("BoligAreal=0&")
            End If
            If Not IsDBNull(row(10)) Then
                PostString.Append("GrundAreal=" & CStr(row(10)) & "&")
            Else
                PostString.Append("GrundAreal=0&")
            End If
            If Not IsDBNull(row(11)) Then
                PostString.Append("AntalRum=" & CStr(row(11)) & "&")
            Else
                PostString.Append("AntalRum=0&")
            End If
            If Not IsDBNull(row(12)) Then
                PostString.Append("AntalEtager=" & CStr(row(12)) & "&")
            Else
                PostString.Append("AntalEtager=0&")
            End If
            If Not IsDBNull(row(13)) Then
                PostString.Append("EjendomsType=" & CStr(row(13)) & "&")
            Else
                PostString.Append("EjendomsType=1&")
            End If

            If Not IsDBNull(row(14)) Then
                PostString.Append("ByggeAar=" & CStr(row(14)) & "&")
            Else
                PostString.Append("ByggeAar=0&")
            End If

            If Not IsDBNull(row(15)) Then
                PostString.Append("IntroTekst=" & HttpUtility.UrlEncode(CStr(row(15)), Encoding.GetEncoding("ISO-8859-1")) & "&")
            Else
                PostString.Append("IntroTekst=" & "&")
            End If

            If Not IsDBNull(row(16)) Then
                ' Stored coordinates are divided by 100 before sending, e.g. 6123456 becomes
                ' 61234.56.
                PostString.Append("UTMKoordinatX=" & CStr(row(16) / 100) & "&")
            Else
                PostString.Append("UTMKoordinatX=" & "&")
            End If

            If Not IsDBNull(row(17)) Then
                PostString.Append("UTMKoordinatY=" & CStr(row(17) / 100) & "&")
            Else
                PostString.Append("UTMKoordinatY=" & "&")
            End If

            If Not IsDBNull(row(18)) Then
                PostString.Append("KrakVejNr=" & CStr(row(18)) & "&")
            Else
                PostString.Append("KrakVejNr=0&")
            End If
            If Not IsDBNull(row(21)) Then
                PostString.Append("KrakHusNr=" & CStr(row(21)) & "&")
            Else
                PostString.Append("KrakHusNr=0&")
            End If
            If Not IsDBNull(row(20)) Then
                PostString.Append("Vejnavn=" & HttpUtility.UrlEncode(CStr(row(20)), Encoding.GetEncoding("ISO-8859-1")) & "&")
            Else
                PostString.Append("Vejnavn=" & "&")
            End If
            If Not IsDBNull(row(21)) Then
                PostString.Append("Husnummer=" & CStr(row(21)) & "&")
            Else
                PostString.Append("Husnummer=" & "&")
            End If
            If Not IsDBNull(row(22)) Then
                PostString.Append("Husbogstav=" & HttpUtility.UrlEncode(CStr(row(22)), Encoding.GetEncoding("ISO-8859-1")) & "&")
            Else
                PostString.Append("Husbogstav=" & "&")
            End If
            If Not IsDBNull(row(23)) Then
                PostString.Append("EjdAdrSide=" & HttpUtility.UrlEncode(CStr(row(23)), Encoding.GetEncoding("ISO-8859-1")) & "&")
            Else
                PostString.Append("EjdAdrSide=" & "&")
            End If
            If Not IsDBNull(row(24)) Then
                PostString.Append("EjdAdrEtage=" & HttpUtility.UrlEncode(CStr(row(24)), Encoding.GetEncoding("ISO-8859-1")) & "&")
            Else
                PostString.Append("EjdAdrEtage=" & "&")
            End If
            If Not IsDBNull(row(25)) Then
                PostString.Append("EjdAdrStednavn=" & HttpUtility.UrlEncode(CStr(row(25)), Encoding.GetEncoding("ISO-8859-1")) & "&")
            Else
                PostString.Append("EjdAdrStednavn=" & "&")
            End If
            If Not IsDBNull(row(26)) Then
                PostString.Append("Postnummer=" & CStr(row(26)) & "&")
            Else
                PostString.Append("Postnummer=" & "&")
            End If
            If Not IsDBNull(row(27)) Then
                PostString.Append("Postdistrikt=" & HttpUtility.UrlEncode(CStr(row(27)), Encoding.GetEncoding("ISO-8859-1")) & "&")
            Else
                PostString.Append("Postdistrikt=" & "&")
            End If
            If Not IsDBNull(row(28)) Then
                ' The last field has no trailing "&", so the body does not end with an empty
                ' parameter.
                PostString.Append("Picture=" & HttpUtility.UrlEncode(CStr(row(28)), Encoding.GetEncoding("ISO-8859-1")))
            Else
                PostString.Append("Picture=")
            End If

            Dim myReaddata As String
            myReaddata = PostString.ToString
            Buffer = System.Text.Encoding.GetEncoding("ISO-8859-1").GetBytes(myReaddata)
            requestStream.Write(Buffer, 0, myReaddata.Length)
            requestStream.Close()

            Dim myHttpWebResponse As HttpWebResponse
            myHttpWebResponse = CType(myRequest.GetResponse(), HttpWebResponse)
            Dim sr As System.IO.StreamReader = New System.IO.StreamReader(myHttpWebResponse.GetResponseStream)

            PostVerifikation = sr.ReadToEnd

            myHttpWebResponse.Close()
            myRequest = Nothing

            If PostVerifikation = "OK" Then
                Return True
            Else
                Return False
            End If
        Catch ex As Exception
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Sends one row to CreateOrUpdateHouse and returns True when the call completes without an
    ''' exception. A failure while converting the row's columns also throws inside this Try and is
    ''' reported as False.
    ''' </summary>
    Function UploadKrakTorsalinIT(ByVal row As DataRow) As Boolean
        Dim krakupload As KrakUploadService.LRHuseSoapClient = Nothing
        Try
            krakupload = New KrakUploadService.LRHuseSoapClient()
            Dim TorsalinItVerdi As String = ""


            ' A DBNull in column 13 cannot convert to the Integer parameter. The row then fails
            ' before any service call.
            Dim convertedHustype As Integer = convertHustype(row(13))
            Debug.WriteLine("SAG : " & row(3) & " Type : " & CInt(row(13)) & " ny type " & convertedHustype)

            Dim URLTilVisning As String = ""
            ' Column 29 supplies a per-row display URL. When it is DBNull,
            ' Configuration.KrakUrlTilVisning is used instead.
            If Not IsDBNull(row(29)) Then
                URLTilVisning = CStr(row(29))
            Else
                URLTilVisning = Configuration.KrakUrlTilVisning
            End If


            Dim VejNavn As String = ""
            If Not IsDBNull(row(20)) Then
                VejNavn = CStr(row(20))
            End If
            ' Numeric columns are guarded against DBNull and default to 0. Assigning them to
            ' Integer also rounds fractional values and throws when a value is outside the Integer
            ' range.
            Dim KontantPris As Integer = 0
            If Not IsDBNull(row(5)) Then
                KontantPris = row(5)
            End If

            Dim Udbetaling As Integer = 0
            If Not IsDBNull(row(6)) Then
                Udbetaling = row(6)
            End If

            Dim BruttoYdelse As Integer = 0
            If Not IsDBNull(row(7)) Then
                BruttoYdelse = row(7)
            End If

            Dim NettoYdelse As Integer = 0
            If Not IsDBNull(row(8)) Then
                NettoYdelse = row(8)
            End If

            Dim BoligAreal As Integer = 0
            If Not IsDBNull(row(9)) Then
                BoligAreal = row(9)
            End If

            Dim GrundAreal As Integer = 0
            If Not IsDBNull(row(10)) Then
                GrundAreal = row(10)
            End If

            Dim IntroTekst As String = ""
            If Not IsDBNull(row(15)) Then
                IntroTekst = row(15)
            End If

            ' Columns 3, 16, 17, 21, 26, 27 and 28 are converted without DBNull checks, so a null
            ' in any of them makes the row fail. Coordinates are scaled by /100 as in the form
            ' upload, e.g. 12345 becomes 123.45.
            TorsalinItVerdi = krakupload.CreateOrUpdateHouse(Configuration.KrakUserID, Configuration.KrakUsername, Configuration.KrakPassword, CStr(row(3)), CStr(row(28)), URLTilVisning, VejNavn, CInt(row(21)), CInt(row(26)), CStr(row(27)), convertedHustype, _
                                                          KontantPris, Udbetaling, BruttoYdelse, NettoYdelse, BoligAreal, GrundAreal, IntroTekst, CDbl(row(16) / 100), CDbl(row(17) / 100))
            krakupload.Close()

            ' The string returned by CreateOrUpdateHouse is stored but not checked. Success means
            ' only that no exception was raised.
            Return True
        Catch ex As Exception
            If Not IsNothing(krakupload) Then krakupload.Abort()
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Maps the source property-type code to the code passed to CreateOrUpdateHouse. For example, 3
    ''' gives 10, 102 gives 7, and 8, 11 and any unlisted code such as 5 all give 11.
    ''' </summary>
    Function convertHustype(ByVal HusType As Integer) As Integer
        Try
            Select Case HusType

                Case 1
                    ' Landbrugsejendom
                    Return 6

                Case 3
                    ' Villa
                    Return 10
                Case 8
                    'Rækkehus (Sidehus)
                    Return 11
                Case 11
                    Return 11
                Case 15
                    ' Fritidsejendom
                    Return 8

                Case 101
                    'Fritidsgrund
                    Return 9
                Case 102
                    ' Fritlig, byggegrund
                    Return 7

                Case Else
                    Return 11


            End Select


        Catch ex As Exception
            Return 0
        End Try

    End Function

End Class
End Namespace
