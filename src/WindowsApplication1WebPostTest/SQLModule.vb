' Wraps SQL Server access to the Krak_Upload and Krak_Status tables. InitDB has to run first,
' because it builds the connection string kept in mConnectionsString. Every other function reads
' that string to open, use and close its own connection per call. Read functions return a filled
' DataSet, or Nothing on any error. The insert, update, delete and check functions return a
' Boolean and give False on any exception.
Option Explicit On
Imports System.Data.Common
Imports System.Data.SqlClient
Imports WindowsApplication1.WebPostTest.Module1


Module SQLModule
    ''' <summary>
    ''' Opened by InitDB to test the settings and then left open; the query functions never use it
    ''' and open their own connections.
    ''' </summary>
    Private ConnEvents As SqlConnection

    ''' <summary>
    ''' Nothing until InitDB assigns it, so any earlier call makes Open fail, and that function
    ''' returns Nothing or False.
    ''' </summary>
    Private mConnectionsString As String
    Private mDBConnectionState As Boolean
    Private mDBDatabaseName As String
    Private mDBPassword As String
    Private mDBServername As String
    Private mDBUsername As String
    Private mServerID As String

    ''' <summary>
    ''' Returns every Krak_Upload row with AktivPaaKrak = 1 as the single table of a new DataSet. On
    ''' any connection or query failure it returns Nothing, so callers must test for Nothing rather
    ''' than an empty table.
    ''' </summary>
    Public Function HentKrakdataFraDB() As DataSet

        Dim sqlstring As String = Nothing
        Dim sqlConnection1 As SqlConnection
        Dim myHentDataFraDB As New DataSet
        Dim HentDataAdapter As SqlDataAdapter
        Dim HentCommand As SqlCommand


        sqlConnection1 = Nothing

        Try
            ' The two UTM coordinates are converted to bigint without an alias, so their DataTable
            ' columns get names generated by the adapter.
            sqlstring = "SELECT MaeglerID,mglDebitorNr,mglKaede,Sagsnummer,SagsNr,KontantPris,Udbetaling,BruttoYdelse,NettoYdelse,BoligAreal,GrundAreal,AntalRum,AntalEtager,EjendomsType,ByggeAar,IntroTekst,convert(bigint,UTMKoordinatX),convert(bigint,UTMKoordinatY),KrakVejNr,KrakHusNr,Vejnavn,Husnummer,Husbogstav,EjdAdrSide,EjdAdrEtage,EjdAdrStednavn,Postnummer,Postdistrikt,Picture from Krak_Upload where AktivPaaKrak = 1"
            Try
                ' If construction throws, sqlConnection1 stays Nothing, the Open below throws
                ' instead, and the outer Catch turns that into the failure return.
                sqlConnection1 = New SqlConnection(mConnectionsString)
            Catch ex As Exception
            End Try
            sqlConnection1.Open()
            HentCommand = New SqlCommand(sqlstring, sqlConnection1)
            HentDataAdapter = New SqlDataAdapter
            HentDataAdapter.SelectCommand = HentCommand

            ' Fill leaves a connection it found open still open, which is why the connection is
            ' closed explicitly afterwards.
            HentDataAdapter.Fill(myHentDataFraDB)
            HentDataAdapter = Nothing
            sqlConnection1.Close()
            Return myHentDataFraDB

        Catch ex As Exception
            If Not IsNothing(sqlConnection1) Then
                sqlConnection1.Close()
            End If
            Return Nothing

        End Try

    End Function
    Public Function HentKrakStatusListeFraDB() As DataSet
        Dim sqlstring As String = Nothing
        Dim sqlConnection1 As SqlConnection
        Dim myHentDataFraDB As New DataSet
        Dim HentDataAdapter As SqlDataAdapter
        Dim HentCommand As SqlCommand

        sqlConnection1 = Nothing

        Try
            sqlstring = "SELECT Sagsnr from Krak_Status"
            Try
                sqlConnection1 = New SqlConnection(mConnectionsString)
            Catch ex As Exception
            End Try
            sqlConnection1.Open()
            HentCommand = New SqlCommand(sqlstring, sqlConnection1)
            HentDataAdapter = New SqlDataAdapter
            HentDataAdapter.SelectCommand = HentCommand

            HentDataAdapter.Fill(myHentDataFraDB)
            HentDataAdapter = Nothing
            sqlConnection1.Close()
            Return myHentDataFraDB

        Catch ex As Exception
            If Not IsNothing(sqlConnection1) Then
                sqlConnection1.Close()
            End If
            Return Nothing

        End Try

    End Function

    ''' <summary>
    ''' Stores the credentials, builds a SQL-authentication connection string and opens ConnEvents
    ''' once to prove it works. The new string is stored before Open runs. After a False return, the
    ''' other functions therefore still use these new settings.
    ''' </summary>
    Public Function InitDB(ByVal dbUsername As String, ByVal dbPassword As String, ByVal dbServer As String, ByVal dbDatabaseName As String) As Boolean


        Try

            mDBUsername = dbUsername
            mDBPassword = dbPassword
            mDBServername = dbServer
            mDBDatabaseName = dbDatabaseName

            If IsNothing(ConnEvents) Then
                ConnEvents = New SqlConnection()
            End If

            ' ConnectionString may only be changed on a closed connection, so a repeated InitDB
            ' first closes the connection it opened before.
            If ConnEvents.State = ConnectionState.Open Then
                ConnEvents.Close()
            End If

            ' The builder quotes the values, so characters such as semicolons in a password cannot
            ' split the string. Every function creates connections from this one string, so they
            ' share one pool of 10 to 100 connections. A login attempt waits at most 20 seconds.
            mConnectionsString = (New SqlConnectionStringBuilder With {.UserID = dbUsername, .Password = dbPassword, _
                .InitialCatalog = dbDatabaseName, .DataSource = dbServer, .ConnectTimeout = 20, .MinPoolSize = 10, .MaxPoolSize = 100}).ConnectionString


            ConnEvents.ConnectionString = mConnectionsString

            ConnEvents.Open()

            mDBConnectionState = True
            Return True

        Catch ex As Exception
            mDBConnectionState = False
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Adds a status row without looking for an existing one. Unless the table itself rejects
    ''' duplicates, two calls for one number leave two rows, after which TjekSagsNummerIStatusListe
    ''' returns False.
    ''' </summary>
    Public Function InsertSagsNummerIStatusListe(ByVal SagsNummer As String, ByVal StatusBeskrivelse As String, ByVal Fejlkode As FejlType) As Boolean

        Dim sqlstring As String = Nothing
        Dim sqlConnection1 As SqlConnection
        Dim HentCommand As SqlCommand

        sqlConnection1 = Nothing

        Try
            sqlstring = "insert into Krak_Status (SagsNr, fejlbeskrivelse,statuskode) values (@SagsNr, @fejlbeskrivelse, @statuskode)"

            Try
                sqlConnection1 = New SqlConnection(mConnectionsString)
            Catch ex As Exception
            End Try
            sqlConnection1.Open()
            HentCommand = New SqlCommand(sqlstring, sqlConnection1)
            ' A parameter whose value is Nothing is not sent and the command fails, so Nothing
            ' arguments are replaced with an empty string and stored as such.
            HentCommand.Parameters.AddWithValue("@SagsNr", If(SagsNummer, String.Empty))
            HentCommand.Parameters.AddWithValue("@fejlbeskrivelse", If(StatusBeskrivelse, String.Empty))
            HentCommand.Parameters.AddWithValue("@statuskode", CInt(Fejlkode))

            HentCommand.ExecuteNonQuery()

            sqlConnection1.Close()


            Return True

        Catch ex As Exception
            If Not IsNothing(sqlConnection1) Then
                sqlConnection1.Close()
            End If
            Return False

        End Try


    End Function

    ''' <summary>
    ''' Deletes every status row with this case number and returns True whenever the command runs,
    ''' even when no row matched.
    ''' </summary>
    Public Function SletSagsNummerIStatusListe(ByVal Sagsnummer As String) As Boolean

        Dim sqlstring As String = Nothing
        Dim sqlConnection1 As SqlConnection
        Dim HentCommand As SqlCommand

        sqlConnection1 = Nothing

        Try
            sqlstring = "delete from Krak_Status where SagsNr = @SagsNr"

            Try
                sqlConnection1 = New SqlConnection(mConnectionsString)
            Catch ex As Exception
            End Try
            sqlConnection1.Open()
            HentCommand = New SqlCommand(sqlstring, sqlConnection1)
            HentCommand.Parameters.AddWithValue("@SagsNr", If(Sagsnummer, String.Empty))

            HentCommand.ExecuteNonQuery()

            sqlConnection1.Close()


            Return True

        Catch ex As Exception
            If Not IsNothing(sqlConnection1) Then
                sqlConnection1.Close()
            End If
            Return False

        End Try


    End Function
    
    ''' <summary>
    ''' Returns True only when exactly one active Krak_Upload row has this case number and the value
    ''' read back equals the argument. No row, several rows or any error give False.
    ''' </summary>
    Public Function TjekSagsNummerIKrakUpload(ByVal SagsNummer As String) As Boolean
        'Tjek om sagsnummer findes og er aktivt i Krak Upload

        Dim sqlstring As String = Nothing
        Dim sqlConnection1 As SqlConnection
        Dim myHentDataFraDB As New DataSet
        Dim HentDataAdapter As New SqlDataAdapter
        Dim HentCommand As SqlCommand

        sqlConnection1 = Nothing

        Try
            sqlstring = "SELECT SagsNr from Krak_Upload where SagsNr = @SagsNr and AktivPaaKrak = 1"
            Try
                sqlConnection1 = New SqlConnection(mConnectionsString)
            Catch ex As Exception
            End Try
            sqlConnection1.Open()

            HentCommand = New SqlCommand(sqlstring, sqlConnection1)
            HentCommand.Parameters.AddWithValue("@SagsNr", If(SagsNummer, String.Empty))
            HentDataAdapter.SelectCommand = HentCommand
            HentDataAdapter.Fill(myHentDataFraDB)


            If myHentDataFraDB.Tables.Count = 1 Then
                'Kontroller at der kun findes en række for sagsnummeret i krak upload.

                If myHentDataFraDB.Tables(0).Rows.Count = 1 Then
                    'Kun en række. Return True
                    Dim dr As DataRow = myHentDataFraDB.Tables(0).Rows(0)
                    ' A Nothing argument was sent as an empty string. VB treats Nothing and an
                    ' empty string as equal, so such an argument matches a row whose SagsNr is
                    ' empty.
                    Return (dr.Item(0) = SagsNummer)
                Else
                    'Ingen eller flere rækker.
                    Return False
                End If

            Else
                Return False
            End If

        Catch ex As Exception
            If Not IsNothing(sqlConnection1) Then
                sqlConnection1.Close()
            End If
            Return False

        Finally

            ' Finally runs on every return path, including both Return statements above; closing
            ' an already closed connection is harmless.
            HentDataAdapter = Nothing
            If Not IsNothing(sqlConnection1) Then sqlConnection1.Close()
        End Try

    End Function

    ''' <summary>
    ''' Same rules as TjekSagsNummerIKrakUpload, applied to Krak_Status without the active flag.
    ''' Duplicates left by repeated inserts make it return False.
    ''' </summary>
    Public Function TjekSagsNummerIStatusListe(ByVal SagsNummer As String) As Boolean
        'Tjek om sagsnummer findes i Krak Status

        Dim sqlstring As String = Nothing
        Dim sqlConnection1 As SqlConnection
        Dim myHentDataFraDB As New DataSet
        Dim HentDataAdapter As New SqlDataAdapter
        Dim HentCommand As SqlCommand

        sqlConnection1 = Nothing

        Try
            sqlstring = "SELECT SagsNr from Krak_Status where SagsNr = @SagsNr"
            Try
                sqlConnection1 = New SqlConnection(mConnectionsString)
            Catch ex As Exception
            End Try
            sqlConnection1.Open()

            HentCommand = New SqlCommand(sqlstring, sqlConnection1)
            HentCommand.Parameters.AddWithValue("@SagsNr", If(SagsNummer, String.Empty))
            HentDataAdapter.SelectCommand = HentCommand
            HentDataAdapter.Fill(myHentDataFraDB)


            If myHentDataFraDB.Tables.Count = 1 Then
                'Kontroller at der kun findes en statusmelding for sagsnummeret i krak status.

                If myHentDataFraDB.Tables(0).Rows.Count = 1 Then
                    'Kun en statusmelding. Return True
                    Dim dr As DataRow = myHentDataFraDB.Tables(0).Rows(0)
                    Return (dr.Item(0) = SagsNummer)
                Else
                    'Ingen eller flere statusmeddelelser.
                    Return False
                End If

            Else
                Return False
            End If

        Catch ex As Exception
            If Not IsNothing(sqlConnection1) Then
                sqlConnection1.Close()
            End If
            Return False

        Finally

            HentDataAdapter = Nothing
            If Not IsNothing(sqlConnection1) Then sqlConnection1.Close()
        End Try

    End Function


    ''' <summary>
    ''' Overwrites the description and code on every status row with this case number. When no such
    ''' row exists, nothing is inserted, yet True is still returned.
    ''' </summary>
    Public Function UpdateSagsNummerIStatusListe(ByVal SagsNummer As String, ByVal StatusBeskrivelse As String, ByVal Fejlkode As FejlType) As Boolean

        Dim sqlstring As String = Nothing
        Dim sqlConnection1 As SqlConnection
        Dim HentCommand As SqlCommand

        sqlConnection1 = Nothing

        Try
            sqlstring = "Update Krak_Status set fejlbeskrivelse = @fejlbeskrivelse, statuskode = @statuskode where Sagsnr = @SagsNr"

            Try
                sqlConnection1 = New SqlConnection(mConnectionsString)
            Catch ex As Exception
            End Try
            sqlConnection1.Open()
            HentCommand = New SqlCommand(sqlstring, sqlConnection1)
            HentCommand.Parameters.AddWithValue("@fejlbeskrivelse", If(StatusBeskrivelse, String.Empty))
            HentCommand.Parameters.AddWithValue("@statuskode", CInt(Fejlkode))
            HentCommand.Parameters.AddWithValue("@SagsNr", If(SagsNummer, String.Empty))

            HentCommand.ExecuteNonQuery()

            sqlConnection1.Close()


            Return True

        Catch ex As Exception
            If Not IsNothing(sqlConnection1) Then
                sqlConnection1.Close()
            End If
            Return False

        End Try


    End Function

 
End Module

Public Module Module1

    ''' <summary>
    ''' Written to statuskode as integers. The explicit values keep stored codes fixed regardless of
    ''' declaration order, e.g. UploadSuccess is 1 though declared last.
    ''' </summary>
    Public Enum FejlType
        FejlVedOpdatering = 2
        FejlVedUpload = 0
        OpdateretSuccess = 3
        SletHusFailed = 4
        UploadSuccess = 1
    End Enum


End Module
