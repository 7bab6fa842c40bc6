Namespace WebPostTest
Module SQLModule
    ''' <summary>
    ''' InitDB opens this connection and leaves it open; no other function here uses it, so it only
    ''' proves the credentials work.
    ''' </summary>
    Private ConnEvents As SqlClient.SqlConnection
    Private mDBUsername As String
    Private mDBPassword As String
    Private mDBServername As String
    Private mDBDatabaseName As String
    ''' <summary>
    ''' Set to True only after ConnEvents.Open succeeds in InitDB, and to False when any step there
    ''' throws.
    ''' </summary>
    Private mDBConnectionState As Boolean
    Private mServerID As String
    ''' <summary>
    ''' InitDB builds this string. Until then it is Nothing, so each data function fails at Open and
    ''' returns its failure value.
    ''' </summary>
    Private mConnectionsString As String

    ''' <summary>
    ''' Returns every Krak_Upload row with AktivPaaKrak = 1 as one table, or Nothing on any error.
    ''' An empty result is a DataSet whose table has zero rows, not Nothing.
    ''' </summary>
    Public Function HentKrakdataFraDB() As DataSet

        Dim sqlCommand As String = Nothing
        Dim ds As New DataSet
        Dim mySqlConnection As SqlClient.SqlConnection
        mySqlConnection = Nothing
        Try
            ' The two converted UTM columns have no alias, so readers must take them by position.
            ' Counting from MaeglerID at 0, they are columns 16 and 17.
            sqlCommand = "SELECT MaeglerID,mglDebitorNr,mglKaede,Sagsnummer,SagsNr," & _
                         "KontantPris,Udbetaling,BruttoYdelse,NettoYdelse,BoligAreal,GrundAreal,AntalRum," & _
                         "AntalEtager,EjendomsType,ByggeAar,IntroTekst,convert(bigint,UTMKoordinatX),convert(bigint,UTMKoordinatY)," & _
                         "KrakVejNr,KrakHusNr,Vejnavn,Husnummer,Husbogstav,EjdAdrSide,EjdAdrEtage," & _
                         "EjdAdrStednavn,Postnummer,Postdistrikt,Picture,UrlTilVisning " & _
                         "from Krak_Upload where AktivPaaKrak = 1"

            ' If the constructor throws, mySqlConnection stays Nothing, the Open call below
            ' raises, and the outer Catch turns that into the failure return; every function below
            ' follows the same pattern.
            Try
                mySqlConnection = New SqlClient.SqlConnection(mConnectionsString)
            Catch ex As Exception

            End Try

            mySqlConnection.Open()
            Dim mySqlCommand As New SqlClient.SqlCommand(sqlCommand, mySqlConnection)
            Dim mySqlDataAdapter As New SqlClient.SqlDataAdapter
            mySqlDataAdapter.SelectCommand = mySqlCommand
            mySqlDataAdapter.Fill(ds)

            mySqlDataAdapter = Nothing
            mySqlConnection.Close()
            Return ds
        Catch ex As Exception
            ' The guard is needed because the connection may never have been created.
            If Not IsNothing(mySqlConnection) Then mySqlConnection.Close()
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Returns all Sagsnr values from Krak_Status, or Nothing on any error.
    ''' </summary>
    Public Function HentKrakStatusListeFraDB() As DataSet

        Dim sqlCommand As String = Nothing
        Dim ds As New DataSet
        Dim mySqlConnection As SqlClient.SqlConnection
        mySqlConnection = Nothing

        Try
            sqlCommand = "SELECT Sagsnr from Krak_Status"

            Try
                mySqlConnection = New SqlClient.SqlConnection(mConnectionsString)
            Catch ex As Exception

            End Try

            mySqlConnection.Open()
            Dim mySqlCommand As New SqlClient.SqlCommand(sqlCommand, mySqlConnection)
            Dim mySqlDataAdapter As New SqlClient.SqlDataAdapter
            mySqlDataAdapter.SelectCommand = mySqlCommand
            mySqlDataAdapter.Fill(ds)
            mySqlDataAdapter = Nothing
            mySqlConnection.Close()
            Return ds
        Catch ex As Exception
            If Not IsNothing(mySqlConnection) Then mySqlConnection.Close()
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Stores the credentials and builds a SQL-login connection string with a 20-second connect
    ''' timeout and a pool of 10 to 100 connections, then opens ConnEvents to test it. Returns False
    ''' if either step fails; by then mConnectionsString may already hold the new string.
    ''' </summary>
    Public Function InitDB(ByVal dbUsername As String, ByVal dbPassword As String, ByVal dbServer As String, ByVal dbDatabaseName As String) As Boolean
        Try
            mDBUsername = dbUsername
            mDBPassword = dbPassword
            mDBServername = dbServer
            mDBDatabaseName = dbDatabaseName
            If IsNothing(ConnEvents) Then ConnEvents = New SqlClient.SqlConnection
            ' An open connection is closed first because its ConnectionString cannot be changed
            ' while it is open.
            If ConnEvents.State = ConnectionState.Open Then ConnEvents.Close()
            mConnectionsString = (New SqlClient.SqlConnectionStringBuilder With {.UserID = dbUsername, .Password = dbPassword, .InitialCatalog = dbDatabaseName, _
                               .DataSource = dbServer, .ConnectTimeout = 20, .MinPoolSize = 10, .MaxPoolSize = 100}).ConnectionString
            ConnEvents.ConnectionString = mConnectionsString
            ConnEvents.Open()
            mDBConnectionState = True
            Return True
        Catch exception As Exception
            mDBConnectionState = False
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Adds one Krak_Status row for the case number with its description and status code, and
    ''' returns False on any error. Nothing for either string is stored as an empty string.
    ''' </summary>
    Public Function InsertSagsNummerIStatusListe(ByVal SagsNummer As String, ByVal StatusBeskrivelse As String, _
                                                 ByVal Fejlkode As Module1.FejlType) As Boolean
        Dim sqlCommand As String = Nothing
        Dim mySqlConnection As SqlClient.SqlConnection
        mySqlConnection = Nothing
        Try
            ' The enum is concatenated as its integer value, not its name: FejlVedOpdatering
            ' produces the text ",@Fejlbeskrivelse,2)". Only the two strings go in as parameters.
            sqlCommand = "insert into Krak_Status (SagsNr, fejlbeskrivelse,statuskode) values (" & _
                        "@SagsNr,@Fejlbeskrivelse," & Fejlkode & ")"

            Try
                mySqlConnection = New SqlClient.SqlConnection(mConnectionsString)
            Catch ex As Exception

            End Try

            mySqlConnection.Open()
            Dim mySqlCommand As New SqlClient.SqlCommand(sqlCommand, mySqlConnection)
            mySqlCommand.Parameters.AddWithValue("@SagsNr", If(SagsNummer, ""))
            mySqlCommand.Parameters.AddWithValue("@Fejlbeskrivelse", If(StatusBeskrivelse, ""))
            mySqlCommand.ExecuteNonQuery()
            mySqlConnection.Close()
            Return True
        Catch ex As Exception
            If Not IsNothing(mySqlConnection) Then mySqlConnection.Close()
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Deletes every Krak_Status row with this SagsNr. Returns True even when no row matched,
    ''' because the affected-row count is not checked.
    ''' </summary>
    Public Function SletSagsNummerIStatusListe(ByVal Sagsnummer As String) As Boolean
        Dim sqlCommand As String = Nothing
        Dim mySqlConnection As SqlClient.SqlConnection
        mySqlConnection = Nothing

        Try
            sqlCommand = "delete from Krak_Status where SagsNr = @SagsNr"

            Try
                mySqlConnection = New SqlClient.SqlConnection(mConnectionsString)
            Catch ex As Exception

            End Try

            mySqlConnection.Open()
            Dim mySqlCommand As New SqlClient.SqlCommand(sqlCommand, mySqlConnection)
            mySqlCommand.Parameters.AddWithValue("@SagsNr", If(Sagsnummer, ""))
            mySqlCommand.ExecuteNonQuery()
            mySqlConnection.Close()
            Return True
        Catch ex As Exception
            If Not IsNothing(mySqlConnection) Then mySqlConnection.Close()
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Returns True only when Krak_Upload holds exactly one active row with this SagsNr and the
    ''' value read back equals the argument. Zero rows, two or more rows, or any error give False.
    ''' </summary>
    Public Function TjekSagsNummerIKrakUpload(ByVal SagsNummer As String) As Boolean

        Dim sqlCommand As String = Nothing
        Dim ds As New DataSet
        Dim mySqlConnection As SqlClient.SqlConnection
        mySqlConnection = Nothing
        Dim mySqlDataAdapter As New SqlClient.SqlDataAdapter

        Try
            sqlCommand = "SELECT SagsNr from Krak_Upload where SagsNr = @SagsNr and AktivPaaKrak = 1"

            Try
                mySqlConnection = New SqlClient.SqlConnection(mConnectionsString)
            Catch ex As Exception

            End Try
            mySqlConnection.Open()

            Dim mySqlCommand As New SqlClient.SqlCommand(sqlCommand, mySqlConnection)
            mySqlCommand.Parameters.AddWithValue("@SagsNr", If(SagsNummer, ""))
            mySqlDataAdapter.SelectCommand = mySqlCommand
            mySqlDataAdapter.Fill(ds)

            If ds.Tables.Count = 1 Then
                If ds.Tables(0).Rows.Count = 1 Then
                    Dim dr As DataRow
                    'den ene og eneste row trækkes ud.
                    dr = ds.Tables(0).Rows(0)
                    ' SQL already matched the value, and .NET compares it again here. For example,
                    ' with SagsNr "123" the result is True only if the stored value reads back as
                    ' exactly "123".
                    Return dr(0) = SagsNummer
                Else
                    Return False
                End If
            Else
                Return False
            End If

        Catch ex As Exception
            If Not IsNothing(mySqlConnection) Then mySqlConnection.Close()
            Return False
        Finally
            mySqlDataAdapter = Nothing
            If Not IsNothing(mySqlConnection) Then mySqlConnection.Close()
        End Try
    End Function

    ''' <summary>
    ''' Same check as TjekSagsNummerIKrakUpload, but against Krak_Status and without the active
    ''' flag. For example, two rows for "123" give False even though the number is present.
    ''' </summary>
    Public Function TjekSagsNummerIStatusListe(ByVal SagsNummer As String) As Boolean

        Dim sqlCommand As String = Nothing
        Dim ds As New DataSet
        Dim mySqlConnection As SqlClient.SqlConnection
        mySqlConnection = Nothing
        Dim mySqlDataAdapter As New SqlClient.SqlDataAdapter

        Try
            sqlCommand = "SELECT SagsNr from Krak_Status where SagsNr = @SagsNr"

            Try
                mySqlConnection = New SqlClient.SqlConnection(mConnectionsString)
            Catch ex As Exception

            End Try
            mySqlConnection.Open()

            Dim mySqlCommand As New SqlClient.SqlCommand(sqlCommand, mySqlConnection)
            mySqlCommand.Parameters.AddWithValue("@SagsNr", If(SagsNummer, ""))
            mySqlDataAdapter.SelectCommand = mySqlCommand
            mySqlDataAdapter.Fill(ds)

            If ds.Tables.Count = 1 Then
                If ds.Tables(0).Rows.Count = 1 Then
                    Dim dr As DataRow
                    'den ene og eneste row trækkes ud.
                    dr = ds.Tables(0).Rows(0)
                    Return dr(0) = SagsNummer
                Else
                    Return False
                End If
            Else
                Return False
            End If

        Catch ex As Exception
            If Not IsNothing(mySqlConnection) Then mySqlConnection.Close()
            Return False
        Finally
            mySqlDataAdapter = Nothing
            If Not IsNothing(mySqlConnection) Then mySqlConnection.Close()
        End Try

    End Function

    ''' <summary>
    ''' Rewrites the description and status code of every Krak_Status row with this Sagsnr,
    ''' concatenating the code as an integer as the insert does. Returns True even if no row
    ''' matched.
    ''' </summary>
    Public Function UpdateSagsNummerIStatusListe(ByVal SagsNummer As String, ByVal StatusBeskrivelse As String, _
                                                 ByVal Fejlkode As Module1.FejlType) As Boolean
        Dim sqlCommand As String = Nothing
        Dim mySqlConnection As SqlClient.SqlConnection
        mySqlConnection = Nothing
        Try
            sqlCommand = "Update Krak_Status set fejlbeskrivelse = " & _
                        "@Fejlbeskrivelse, statuskode = " & Fejlkode & " where Sagsnr = @SagsNr"

            Try
                mySqlConnection = New SqlClient.SqlConnection(mConnectionsString)
            Catch ex As Exception

            End Try

            mySqlConnection.Open()
            Dim mySqlCommand As New SqlClient.SqlCommand(sqlCommand, mySqlConnection)
            ' SqlClient binds parameters by name, so adding them in a different order from the SQL
            ' text is fine.
            mySqlCommand.Parameters.AddWithValue("@Fejlbeskrivelse", If(StatusBeskrivelse, ""))
            mySqlCommand.Parameters.AddWithValue("@SagsNr", If(SagsNummer, ""))
            mySqlCommand.ExecuteNonQuery()
            mySqlConnection.Close()
            Return True
        Catch ex As Exception
            If Not IsNothing(mySqlConnection) Then mySqlConnection.Close()
            Return False
        End Try

    End Function

End Module
End Namespace
