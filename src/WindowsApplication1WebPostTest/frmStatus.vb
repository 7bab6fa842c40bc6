' Synchronizes property case records from a database with a remote Krak endpoint through HTTP form
' posts, either in a visible window or, when a command-line argument names a configuration file,
' as a minimized console run. On load the form picks the run mode. RunKrakUpload then reads an
' XML-serialized ServerConfiguration, opens the database with it and makes two passes. In the
' first, each upload row is posted and recorded in a status list as inserted or updated. In the
' second, each status-list case missing from the upload data is posted as a deletion and removed.
' All work runs on the UI thread, so progress goes through a delegate to Progress, which forces a
' repaint, and the four counter fields build up across both passes for the closing summary.
Imports System.Text
Imports System.Net
Imports System.Threading
Imports System.IO
Imports System.Xml.Serialization


Public Class frmStatus
    Public newForm As frmStatus
    Public newThread As Thread
    ''' <summary>
    ''' Set by RunKrakUpload. In console mode it holds the full configuration file path; in window
    ''' mode it holds only the working directory, and the file name is appended at each use.
    ''' </summary>
    Public AppPath As String
    Public allDone As New ManualResetEvent(False)
    ''' <summary>
    ''' Running totals of new uploads, deletions, successful updates and failed new uploads. Nothing
    ''' here resets them, so a second RunKrakUpload on the same instance adds to the first run's
    ''' numbers. Failed updates and failed deletions add to none of them.
    ''' </summary>
    Public NyeOverført, Slettet, opdateret, fejloverførsel As Integer
    ''' <summary>
    ''' Chosen in frmStatus_Load before RunKrakUpload starts. Progress calls, message boxes and
    ''' close-button changes test it so console runs skip that UI work, and console runs write
    ''' errors with Console.Write instead.
    ''' </summary>
    Public RunType As StartUpType
    ''' <summary>
    ''' Filled by LoadServerConfigurationFromDisk or by the new-file branch of RunKrakUpload. When
    ''' loading fails it keeps its earlier value, which is Nothing on a first run, and RunKrakUpload
    ''' then reports that instead of uploading.
    ''' </summary>
    Public Configuration As ServerConfiguration

    Public Delegate Sub InitProgressDelegate(ByVal count As Integer)
    ''' <summary>
    ''' UpdateProgress matches this signature. RunKrakUpload wraps that method in an instance of
    ''' this delegate and calls Invoke, which runs synchronously on the calling thread.
    ''' </summary>
    Public Delegate Sub UpdateProgressDelegate(ByVal Count As Integer, ByVal Status1 As String, ByVal Status2 As String)
    Public _InitProgress As InitProgressDelegate
    Public _UpdateProgress As UpdateProgressDelegate
    ''' <summary>
    ''' console is chosen when any command-line argument is present, and window otherwise.
    ''' </summary>
    Public Enum StartUpType
        console = 0
        window = 1
    End Enum

    Private Sub cmdLuk_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdLuk.Click
        Try
            Me.Close()
        Catch ex As Exception

        End Try
    End Sub

    Private Sub frmStatus_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Try


            ' Any argument switches to console mode, and only the first one is read, as the
            ' configuration file path. The form is minimized, and ExitThread ends the message loop
            ' once the run returns, so the program never waits for the user.
            If My.Application.CommandLineArgs.Count > 0 Then
                RunType = StartUpType.console
                Me.WindowState = FormWindowState.Minimized
                RunKrakUpload(My.Application.CommandLineArgs.Item(0))
                Application.ExitThread()
            Else
                ' Show is called inside Load so the form is already visible, and can paint
                ' progress, while the long synchronous run keeps the UI thread busy.
                Me.Show()
                RunType = StartUpType.window
                ' The close button stays disabled during the run. The finishing and failure
                ' branches of RunKrakUpload enable it again, and so does an exception caught at the
                ' end of that method.
                cmdLuk.Enabled = False
                RunKrakUpload()
            End If

        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Prepares the bar for one pass over Count rows. RunKrakUpload calls it once before the upload
    ''' loop and again before the deletion loop, each time with a positive row count, so Maximum is
    ''' never zero here. Value is cleared first so each pass starts from an empty bar.
    ''' </summary>
    Public Sub InitProgress(ByVal Count As Integer)
        Try
            ProgressBar1.Style = ProgressBarStyle.Blocks
            ProgressBar1.Value = 0
            ProgressBar1.Step = 1
            ProgressBar1.Maximum = Count
            ' Refresh repaints at once because the loops that follow keep the UI thread busy, and
            ' no paint messages are processed until they finish.
            Me.Refresh()


        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Replaces Configuration with the object deserialized from mypath. A missing file shows a
    ''' message box in both run modes, while a read or parse error is shown only in window mode. In
    ''' every failure case Configuration keeps its earlier value, which RunKrakUpload then tests for
    ''' Nothing.
    ''' </summary>
    Public Sub LoadServerConfigurationFromDisk(ByRef mypath As String)
        Dim fs As FileStream = Nothing
        Try


            ' Performs the typical pattern for de-serializing a class from the file system
            If File.Exists(mypath) Then
                Dim s As XmlSerializer
                Dim newsettings As ServerConfiguration
                s = New XmlSerializer(GetType(ServerConfiguration))      ' Serializer class which knows how to process the configuration
                ' FileShare.ReadWrite lets the file be opened even while another process has it
                ' open for writing.
                fs = New FileStream(mypath, FileMode.Open, FileAccess.Read, FileShare.ReadWrite)   ' FileStream assoc'd with save file name, in "Read Only" mode
                newsettings = CType(s.Deserialize(fs), ServerConfiguration) ' Deserialize into a new configuration object
                Configuration = newsettings
                fs.Close()                                    ' Close the file stream
                fs = Nothing
                s = Nothing
            Else
                MsgBox("kan ikke finde konfigurations fil")
            End If
        Catch ex As Exception
            ' Closes the stream when the exception came after the file was opened, for example
            ' from Deserialize on malformed XML.
            If Not IsNothing(fs) Then fs.Close()
            If RunType = StartUpType.window Then
                MsgBox("fejl ved læsning af konfiguratoins fil " & ex.Message)

            End If
        End Try
    End Sub

    ''' <summary>
    ''' Sets the bar and both status labels, then repaints. A Count above the bar's Maximum makes
    ''' the Value assignment throw, and that exception is swallowed before the labels change. For
    ''' example, with Maximum 5 a Count of 6 leaves the bar and both texts as they were.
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
    ''' Performs one whole run: find and load the configuration, open the database with InitDB, do
    ''' the upload pass and the deletion pass, then show a summary. A non-empty Path is taken as the
    ''' configuration file itself. An empty Path means Serverconfiguration.cfg in the current
    ''' directory, which is created if absent and ends the run. Each failure branch reports and
    ''' exits early, and any exception ends the run through the Catch at the bottom.
    ''' </summary>
    Public Sub RunKrakUpload(Optional ByVal Path As String = "")

        ' Every progress report below goes through this delegate to UpdateProgress and then to
        ' Progress, all on this same thread.
        Dim mydel As New UpdateProgressDelegate(AddressOf UpdateProgress)
        Dim count As Integer
        Dim countSlet As Integer
        Try


            ' Console path: the argument must name an existing file. Otherwise a console message
            ' is written and nothing else happens.
            If Path.Length > 0 Then
                AppPath = Path
                If CheckFileExist(AppPath) = False Then
                    If RunType = StartUpType.console Then
                        Console.Write("Error no Konfiguration")
                    End If
                    Exit Sub
                End If
                LoadServerConfigurationFromDisk(AppPath)
            Else
                AppPath = My.Computer.FileSystem.CurrentDirectory
                If CheckFileExist(AppPath & "\Serverconfiguration.cfg") = True Then
                    mydel.Invoke(0, "Henter", "konfigurations fil : " & AppPath & "\Serverconfiguration.cfg")
                    LoadServerConfigurationFromDisk(AppPath & "\Serverconfiguration.cfg")
                Else
                    ' No configuration file exists, so a new one is written with a single space in
                    ' each setting, the user is told, and the run ends so the settings can be
                    ' edited first. The result of SaveServerConfigurationToDisk is not checked.
                    Configuration = New ServerConfiguration
                    With Configuration
                        .DSN_DatabaseName = " "
                        .DSN_Password = " "
                        .DSN_Servername = " "
                        .DSN_Username = " "
                        .KrakUploadUrl = " "
                    End With
                    SaveServerConfigurationToDisk(AppPath & "\Serverconfiguration.cfg", Configuration)
                    mydel.Invoke(0, "Ingen konfigurations fil", "Ny konfigurations fil oprettet " & AppPath & "\Serverconfiguration.cfg")
                    cmdLuk.Enabled = True
                    If RunType = StartUpType.console Then
                        Console.Write("Error no Konfiguration")
                    End If
                    Exit Sub
                End If


            End If


            If IsNothing(Configuration) = False Then


                ' Only an empty string fails this test, so the one-space values written for a new
                ' file pass it. DSN_Servername is not tested here but is still passed to InitDB.
                If Configuration.DSN_DatabaseName.Length > 0 And Configuration.DSN_Password.Length > 0 And Configuration.DSN_Username.Length > 0 And Configuration.KrakUploadUrl.Length > 0 Then
                    If InitDB(Configuration.DSN_Username, Configuration.DSN_Password, Configuration.DSN_Servername, Configuration.DSN_DatabaseName) = True Then
                        Dim DsKrakData As DataSet = New DataSet
                        Dim DsHuse As DataSet = New DataSet

                        ' Two independent sets are loaded. The first holds the rows to upload,
                        ' whose column 3 is the case number sent as Sagsnummer. The second is the
                        ' status list of cases already sent, whose column 0 is the case number.
                        DsKrakData = HentKrakdataFraDB()
                        DsHuse = HentKrakStatusListeFraDB()
                        ' A missing upload set, a set with no tables or a first table with no rows
                        ' skips the upload pass, but the deletion pass below still runs.
                        If IsNothing(DsKrakData) = False Then
                            If DsKrakData.Tables.Count > 0 Then
                                If DsKrakData.Tables(0).Rows.Count > 0 Then

                                    If RunType = StartUpType.window Then
                                        InitProgress(DsKrakData.Tables(0).Rows.Count)
                                    End If

                                    ' A case already in the status list is posted again to
                                    ' overwrite it, and its status entry is updated. A new case is
                                    ' posted and inserted into the status list. Success or failure
                                    ' is recorded in the status entry either way.
                                    For Each row As DataRow In DsKrakData.Tables(0).Rows
                                        count = count + 1

                                        If RunType = StartUpType.window Then
                                            mydel.Invoke(count, "Opdaterer Krak", "")
                                        End If

                                        '' Sag findes i StatusListen
                                        If TjekSagsNummerIStatusListe(row(3)) = True Then
                                            ' sag opdateres i krak ved at overskrive med seneste data 
                                            If UploadKrakData(row) = False Then
                                                ' A failed update is only recorded in the status
                                                ' entry and adds to no counter.
                                                UpdateSagsNummerIStatusListe(row(3), "Fejl ved Opdatering af sag", FejlType.FejlVedOpdatering)
                                            Else
                                                UpdateSagsNummerIStatusListe(row(3), "Sag Opdateret", FejlType.OpdateretSuccess)
                                                opdateret = opdateret + 1

                                            End If

                                        Else
                                            '' Sag findes ikke i Krak/StatusListen
                                            If UploadKrakData(row) = False Then
                                                InsertSagsNummerIStatusListe(row(3), "Fejl ved Upload", FejlType.FejlVedUpload)
                                                ' Only failed new uploads count toward
                                                ' fejloverførsel.
                                                fejloverførsel = fejloverførsel + 1

                                            Else
                                                InsertSagsNummerIStatusListe(row(3), "Uploaded", FejlType.UploadSuccess)
                                                NyeOverført = NyeOverført + 1
                                            End If
                                        End If
                                    Next
                                End If
                            End If
                        End If

                        ' The deletion pass runs even when the upload pass had nothing to do.
                        If IsNothing(DsHuse) = False Then
                            If DsHuse.Tables.Count > 0 Then
                                If DsHuse.Tables(0).Rows.Count > 0 Then
                                    If RunType = StartUpType.window Then
                                        InitProgress(DsHuse.Tables(0).Rows.Count)
                                    End If


                                    ' A status-list case that TjekSagsNummerIKrakUpload no longer
                                    ' finds among the upload data is posted as a deletion. If that
                                    ' post fails, the entry stays and is marked SletHusFailed. If
                                    ' it succeeds, the entry is removed, and if the removal itself
                                    ' fails the entry is marked SletHusFailed instead.
                                    For Each row As DataRow In DsHuse.Tables(0).Rows
                                        countSlet = countSlet + 1

                                        If RunType = StartUpType.window Then
                                            mydel.Invoke(countSlet, "Tjekker poster der skal slettes", "")
                                        End If

                                        '' Sag ikke findes i Krakupload
                                        If TjekSagsNummerIKrakUpload(row(0)) = False Then
                                            If SletKrakHus(row(0)) = False Then
                                                UpdateSagsNummerIStatusListe(row(0), "Sletning fejlet", FejlType.SletHusFailed)
                                            Else
                                                If SletSagsNummerIStatusListe(row(0)) = False Then
                                                    UpdateSagsNummerIStatusListe(row(0), "Sletning i status fejlet", FejlType.SletHusFailed)
                                                End If
                                                ' Counted as soon as the remote deletion succeeds,
                                                ' whether or not the status entry could be removed.
                                                Slettet = Slettet + 1

                                            End If

                                        End If
                                    Next
                                End If
                            End If
                            If RunType = StartUpType.window Then
                                ' The summary is built from the four counters, for example 3 new,
                                ' 2 updated, 1 deleted, 0 failed. countSlet equals the Maximum set
                                ' for the deletion pass, so the bar shows full. When that pass had
                                ' no rows, countSlet is 0, which is still valid against the
                                ' Maximum left from the upload pass.
                                mydel.Invoke(countSlet, "Krak uploade afsluttet", "[Nye huse overført : " & NyeOverført & "] " & "[Opdaterede huse : " & opdateret & "] " & "[Slettet huse : " & Slettet & "] " & "[Fejlet : " & fejloverførsel & "]")
                                cmdLuk.Enabled = True
                            End If
                        End If
                    Else

                        If RunType = StartUpType.window Then
                            mydel.Invoke(0, "Ingen adgang til databasen", "")
                            cmdLuk.Enabled = True
                        End If
                        Exit Sub

                    End If
                Else

                    If RunType = StartUpType.window Then
                        cmdLuk.Enabled = True
                        mydel.Invoke(0, "Husk af udfylde alle felter i konfigurationsfilen", "")
                    End If
                End If
            Else
                ' Reported through the delegate in both run modes.
                mydel.Invoke(0, "Ingen data i konfigurations", "konfigurations fil : " & AppPath & "\Serverconfiguration.cfg")
                If RunType = StartUpType.window Then
                    cmdLuk.Enabled = True
                End If

            End If

        Catch ex As Exception
            ' Any exception that escapes the steps above ends the run here. In window mode it is
            ' shown in the labels; otherwise it is written to the console.
            If RunType = StartUpType.window Then
                mydel.Invoke(0, "Fejl ved Krak upload", ex.Message)
                cmdLuk.Enabled = True
            Else
                Console.Write("Error " & ex.Message)
            End If
        End Try


    End Sub


    ''' <summary>
    ''' Target of UpdateProgressDelegate, which only forwards to Progress.
    ''' </summary>
    Private Sub UpdateProgress(ByVal Count As Integer, ByVal Status1 As String, ByVal Status2 As String)
        Try
            Progress(Count, Status1, Status2)
        Catch ex As Exception

        End Try


    End Sub

    ''' <summary>
    ''' Posts one upload row as a URL-encoded form to KrakUploadUrl and returns True only when the
    ''' response body is OK. Columns are read by position from 0 to 28, and 19 is never read. Any
    ''' exception returns False, including a timeout or a column index the row lacks.
    ''' </summary>
    Private Function UploadKrakData(ByVal row As DataRow) As Boolean
        Try

            Dim request As HttpWebRequest = HttpWebRequest.Create(Configuration.KrakUploadUrl)
            Dim postData As String
            Dim byteArray() As Byte
            Dim response As HttpWebResponse
            Dim reader As StreamReader
            Dim responseFromServer As String

            request.ContentType = "application/x-www-form-urlencoded"
            request.Method = "POST"
            ' In milliseconds, so 20 seconds. It applies both to getting the request stream and to
            ' getting the response.
            request.Timeout = 20000


            ' The request stream is opened before the body is built, so the connection is made
            ' first and the body is written once it is complete.
            Dim dataStream As Stream = request.GetRequestStream()
            Dim PostDataBuilder As New StringBuilder


            ' Numeric columns are appended as plain text without URL encoding. Null numeric
            ' columns become 0, and null text columns become an empty field.
            If Not IsDBNull(row(0)) Then
                PostDataBuilder.Append("MaeglerID=" & row(0) & "&")
            Else
                PostDataBuilder.Append("MaeglerID=" & "&")
            End If
            If Not IsDBNull(row(1)) Then
                PostDataBuilder.Append("mglDebitorNr=" & row(1) & "&")
            Else
                PostDataBuilder.Append("mglDebitorNr=" & "&")
            End If
            If Not IsDBNull(row(2)) Then
                ' Text columns are URL-encoded as ISO-8859-1, so a space becomes + and æ becomes
                ' %e6. This matches the encoding later used for the body bytes.
                PostDataBuilder.Append("mglKaede=" & HttpUtility.UrlEncode(CStr(row(2)), Encoding.GetEncoding("ISO-8859-1")) & "&")
            Else
                PostDataBuilder.Append("mglKaede=" & "&")
            End If

            If Not IsDBNull(row(3)) Then
                PostDataBuilder.Append("Sagsnummer=" & HttpUtility.UrlEncode(CStr(row(3)), Encoding.GetEncoding("ISO-8859-1")) & "&")
            Else
                PostDataBuilder.Append("Sagsnummer=" & "&")
            End If

            If Not IsDBNull(row(4)) Then
                PostDataBuilder.Append("SagsNr=" & row(4) & "&")
            Else
                PostDataBuilder.Append("SagsNr=0&")
            End If

            If Not IsDBNull(row(5)) Then
                PostDataBuilder.Append("KontantPris=" & row(5) & "&")
            Else
                PostDataBuilder.Append("KontantPris=0&")
            End If

            If Not IsDBNull(row(6)) Then
                PostDataBuilder.Append("Udbetaling=" & row(6) & "&")
            Else
                PostDataBuilder.Append("Udbetaling=0&")
            End If

            If Not IsDBNull(row(7)) Then
                PostDataBuilder.Append("BruttoYdelse=" & row(7) & "&")
            Else
                PostDataBuilder.Append("BruttoYdelse=0&")
            End If

            If Not IsDBNull(row(8)) Then
                PostDataBuilder.Append("NettoYdelse=" & row(8) & "&")
            Else
                PostDataBuilder.Append("NettoYdelse=0&")
            End If

            If Not IsDBNull(row(9)) Then
                PostDataBuilder.Append("BoligAreal=" & row(9) & "&")
            Else
                PostDataBuilder.Append("BoligAreal=0&")
            End If

            If Not IsDBNull(row(10)) Then
                PostDataBuilder.Append("GrundAreal=" & row(10) & "&")
            Else
                PostDataBuilder.Append("GrundAreal=0&")
            End If

            If Not IsDBNull(row(11)) Then
                PostDataBuilder.Append("AntalRum=" & row(11) & "&")
            Else
                PostDataBuilder.Append("AntalRum=0&")
            End If

            If Not IsDBNull(row(12)) Then
                PostDataBuilder.Append("AntalEtager=" & row(12) & "&")
            Else
                PostDataBuilder.Append("AntalEtager=0&")
            End If

            If Not IsDBNull(row(13)) Then
                PostDataBuilder.Append("EjendomsType=" & row(13) & "&")
            Else
                ' A null property type is sent as 1, while the other numeric columns fall back to
                ' 0.
                PostDataBuilder.Append("EjendomsType=1&")
            End If

            If Not IsDBNull(row(14)) Then
                PostDataBuilder.Append("ByggeAar=" & row(14) & "&")
            Else
                PostDataBuilder.Append("ByggeAar=0&")
            End If

            If Not IsDBNull(row(15)) Then
                PostDataBuilder.Append("IntroTekst=" & HttpUtility.UrlEncode(CStr(row(15)), Encoding.GetEncoding("ISO-8859-1")) & "&")
            Else
                PostDataBuilder.Append("IntroTekst=" & "&")
            End If

            If Not IsDBNull(row(16)) Then
                ' VB's / divides as Double, so a stored 6123456 is sent as 61234.56. The number is
                ' turned into text with the current culture, so the decimal separator follows the
                ' machine's settings.
                PostDataBuilder.Append("UTMKoordinatX=" & row(16) / 100 & "&")
            Else
                PostDataBuilder.Append("UTMKoordinatX=" & "&")
            End If

            If Not IsDBNull(row(17)) Then
                PostDataBuilder.Append("UTMKoordinatY=" & row(17) / 100 & "&")
            Else
                PostDataBuilder.Append("UTMKoordinatY=" & "&")
            End If

            If Not IsDBNull(row(18)) Then
                PostDataBuilder.Append("KrakVejNr=" & row(18) & "&")
            Else
                PostDataBuilder.Append("KrakVejNr=0&")
            End If
            '' Kode 19+20 ikke i brug, da de bruges til at søge i Krak efter vejnr.

            If Not IsDBNull(row(21)) Then
                ' Column 21 feeds both KrakHusNr and Husnummer, each with its own null fallback (0
                ' or empty). Column 20 feeds the street name below.
                PostDataBuilder.Append("KrakHusNr=" & row(21) & "&")
            Else
                PostDataBuilder.Append("KrakHusNr=0&")
            End If
            If Not IsDBNull(row(20)) Then
                PostDataBuilder.Append("Vejnavn=" & HttpUtility.UrlEncode(CStr(row(20)), Encoding.GetEncoding("ISO-8859-1")) & "&")
            Else
                PostDataBuilder.Append("Vejnavn=" & "&")
            End If

            If Not IsDBNull(row(21)) Then
                PostDataBuilder.Append("Husnummer=" & row(21) & "&")
            Else
                PostDataBuilder.Append("Husnummer=" & "&")
            End If

            If Not IsDBNull(row(22)) Then
                PostDataBuilder.Append("Husbogstav=" & HttpUtility.UrlEncode(CStr(row(22)), Encoding.GetEncoding("ISO-8859-1")) & "&")
            Else
                PostDataBuilder.Append("Husbogstav=" & "&")
            End If

            If Not IsDBNull(row(23)) Then
                PostDataBuilder.Append("EjdAdrSide=" & HttpUtility.UrlEncode(CStr(row(23)), Encoding.GetEncoding("ISO-8859-1")) & "&")
            Else
                PostDataBuilder.Append("EjdAdrSide=" & "&")
            End If

            If Not IsDBNull(row(24)) Then
                PostDataBuilder.Append("EjdAdrEtage=" & HttpUtility.UrlEncode(CStr(row(24)), Encoding.GetEncoding("ISO-8859-1")) & "&")
            Else
                PostDataBuilder.Append("EjdAdrEtage=" & "&")
            End If

            If Not IsDBNull(row(25)) Then
                PostDataBuilder.Append("EjdAdrStednavn=" & HttpUtility.UrlEncode(CStr(row(25)), Encoding.GetEncoding("ISO-8859-1")) & "&")
            Else
                PostDataBuilder.Append("EjdAdrStednavn=" & "&")
            End If
            If Not IsDBNull(row(26)) Then
                PostDataBuilder.Append("Postnummer=" & row(26) & "&")
            Else
                PostDataBuilder.Append("Postnummer=" & "&")
            End If

            If Not IsDBNull(row(27)) Then
                PostDataBuilder.Append("Postdistrikt=" & HttpUtility.UrlEncode(CStr(row(27)), Encoding.GetEncoding("ISO-8859-1")) & "&")
            Else
                PostDataBuilder.Append("Postdistrikt=" & "&")
            End If

            If Not IsDBNull(row(28)) Then
                ' The last field has no trailing &, so the body ends with the picture value.
                PostDataBuilder.Append("Picture=" & HttpUtility.UrlEncode(CStr(row(28)), Encoding.GetEncoding("ISO-8859-1")) & "")
            Else
                PostDataBuilder.Append("Picture=" & "")
            End If

            postData = PostDataBuilder.ToString()
            byteArray = Encoding.GetEncoding("ISO-8859-1").GetBytes(postData)
            ' ISO-8859-1 maps each character to exactly one byte, so postData.Length equals the
            ' number of bytes in byteArray.
            dataStream.Write(byteArray, 0, postData.Length)
            dataStream.Close()

            response = request.GetResponse()

            reader = New StreamReader(response.GetResponseStream())
            responseFromServer = reader.ReadToEnd()

            response.Close()
            request = Nothing
            ' The body must equal OK. Anything else, such as OK followed by a line break, counts
            ' as a failed upload.
            If responseFromServer = "OK" Then
                Return True
            Else
                Return False
            End If
        Catch ex As Exception
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Writes mySettings as XML to mypath, overwriting any existing file because of
    ''' FileMode.Create. It returns True on success, or closes the stream and returns False on
    ''' failure. The function declares no return type, so the Boolean comes back as Object.
    ''' </summary>
    Public Function SaveServerConfigurationToDisk(ByRef mypath As String, ByRef mySettings As ServerConfiguration)
        Dim fs As FileStream = Nothing
        Try
            Dim s As XmlSerializer
            s = New XmlSerializer(GetType(ServerConfiguration))        '    ''' Serializer class which lets XML hand
            fs = New FileStream(mypath, FileMode.Create)               '    ''' FileStream into which to save the XML
            s.Serialize(fs, mySettings)                         '    ''' Serialize the settings, write to FileStream
            fs.Close()                                    '''Close the file stream
            fs = Nothing
            s = Nothing
            Return True
        Catch ex As Exception
            If Not IsNothing(fs) Then fs.Close()
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Asks the endpoint to remove one case by posting the upload form with Slet=TRUE. The case
    ''' number goes in both Sagsnummer and SagsNr, the broker fields get the fixed values 9999 and
    ''' INGEN, and all other fields are zero or empty. The success rule is the same as in
    ''' UploadKrakData: True only for an OK body, and False on any exception.
    ''' </summary>
    Public Function SletKrakHus(ByVal Sagsnummer As String) As Boolean
        Try
            Dim request As HttpWebRequest = HttpWebRequest.Create(Configuration.KrakUploadUrl)
            Dim postData As String
            Dim byteArray() As Byte
            Dim PostDataBuilder As New StringBuilder
            Dim response As HttpWebResponse
            Dim reader As StreamReader
            Dim responseFromServer As String

            request.ContentType = "application/x-www-form-urlencoded"
            request.Method = "POST"
            request.Timeout = 20000

            Dim dataStream As Stream = request.GetRequestStream()

            PostDataBuilder.Append("MaeglerID=9999&")
            PostDataBuilder.Append("mglDebitorNr=9999&")
            PostDataBuilder.Append("mglKaede=INGEN&")
            PostDataBuilder.Append("Sagsnummer=" & HttpUtility.UrlEncode(Sagsnummer, Encoding.GetEncoding("ISO-8859-1")) & "&")
            PostDataBuilder.Append("SagsNr=" & HttpUtility.UrlEncode(Sagsnummer, Encoding.GetEncoding("ISO-8859-1")) & "&")
            PostDataBuilder.Append("Slet=TRUE&")
            PostDataBuilder.Append("KontantPris=" & "0" & "&")
            PostDataBuilder.Append("Udbetaling=" & "0" & "&")
            PostDataBuilder.Append("BruttoYdelse=" & "0" & "&")
            PostDataBuilder.Append("NettoYdelse=" & "0" & "&")
            PostDataBuilder.Append("BoligAreal=" & "0" & "&")
            PostDataBuilder.Append("GrundAreal=" & "0" & "&")
            PostDataBuilder.Append("AntalRum=" & "0" & "&")
            PostDataBuilder.Append("AntalEtager=" & "0" & "&")
            PostDataBuilder.Append("EjendomsType=" & "0" & "&")
            PostDataBuilder.Append("ByggeAar=" & "0" & "&")
            PostDataBuilder.Append("IntroTekst=" & "&")
            PostDataBuilder.Append("UTMKoordinatX=" & "0" & "&")
            PostDataBuilder.Append("UTMKoordinatY=" & "0" & "&")
            PostDataBuilder.Append("KrakVejNr=" & "0" & "&")
            PostDataBuilder.Append("KrakHusNr=" & "0" & "&")
            PostDataBuilder.Append("Vejnavn=" & "&")
            PostDataBuilder.Append("Husnummer=" & "0" & "&")
            PostDataBuilder.Append("Husbogstav=" & "&")
            PostDataBuilder.Append("EjdAdrSide=" & "&")
            PostDataBuilder.Append("EjdAdrEtage=" & "&")
            PostDataBuilder.Append("EjdAdrStednavn=" & "&")
            PostDataBuilder.Append("Postnummer=" & "&")
            PostDataBuilder.Append("Postdistrikt=" & "&")
            ' Unlike the upload body, this body ends with a trailing &.
            PostDataBuilder.Append("Picture=" & "&")

            postData = PostDataBuilder.ToString()
            byteArray = Encoding.GetEncoding("ISO-8859-1").GetBytes(postData)

            dataStream.Write(byteArray, 0, postData.Length)
            dataStream.Close()

            response = request.GetResponse()
            reader = New StreamReader(response.GetResponseStream())
            responseFromServer = reader.ReadToEnd()
            response.Close()
            If responseFromServer = "OK" Then
                Return True
            Else
                Return False
            End If
        Catch ex As Exception
            Return False
        End Try
    End Function


    ''' <summary>
    ''' Returns True only if the file exists. If the check throws, execution leaves the empty Catch
    ''' without reaching a Return, so the function yields its default value, False.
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
End Class
