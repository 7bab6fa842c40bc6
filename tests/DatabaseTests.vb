Imports Xunit

''' <summary>Runs against the database stand-in while nothing listens where the Krak service would be.</summary>
Public Class DatabaseTests
    Inherits Harness

    ''' <summary>
    ''' Each case starts only the database stub, so nothing listens on the upload port and every
    ''' upload attempt fails.
    ''' </summary>
    <Theory, InlineData(WebPost), InlineData(Soap)>
    Public Sub StatusListRecordsFailedUploadsThenFailedUpdatesAndFailedDeletes(ByVal program As String)
        StartDatabase()
        AddListing(101, True, 3)
        AddListing(102, True, 1)
        AddListing(103, False, 3)
        AddStatus("900", "Uploaded", 1)
        Dim configuration As String = WriteConfiguration("krak.cfg")

        Run(program, configuration)
        ' After the first run, active listings 101 and 102 get upload-failure rows with code 0,
        ' and inactive 103 gets none; 900 has a stored row but no Krak_Upload listing, so it gets
        ' code 4.
        Assert.Equal("101=Fejl ved Upload/0;102=Fejl ved Upload/0;900=Sletning fejlet/4", Status())

        ' On the second run, 101 and 102 already have status rows, so they are handled as known
        ' cases and fail with code 2 instead.
        Run(program, configuration)
        Assert.Equal("101=Fejl ved Opdatering af sag/2;102=Fejl ved Opdatering af sag/2;900=Sletning fejlet/4", Status())
    End Sub

    <Theory, InlineData(WebPost), InlineData(Soap)>
    Public Sub WrongDatabasePasswordLeavesTheStatusListAlone(ByVal program As String)
        StartDatabase()
        AddListing(101, True, 3)
        AddStatus("900", "Uploaded", 1)

        ' Run still requires exit code 0 here, so a failed database login must end the program
        ' normally while the seeded row stays as it was.
        Run(program, WriteConfiguration("krak.cfg", databasePassword:="wrong"))

        Assert.Equal("900=Uploaded/1", Status())
    End Sub
End Class
