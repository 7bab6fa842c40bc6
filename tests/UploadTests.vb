Imports Xunit

''' <summary>Full runs against both stand-ins.</summary>
Public Class UploadTests
    Inherits Harness

    ''' <summary>
    ''' Three active listings, 101 already uploaded, one inactive, and 900 uploaded once but no longer in
    ''' Krak_Upload.
    ''' </summary>
    Private Sub Prepare(ByVal ejendomsTypeOfBlank As Object)
        StartDatabase()
        ' The service already holds 101 and 900, so 101 is an update and 900 is the one to delete.
        StartKrakService("101", "900")
        AddListing(101, True, 1, "http://krak.test/hus101")
        AddListing(102, True, 15)
        ' 103 gets NULL in the defaulted columns, while its EjendomsType comes from the caller:
        ' Nothing for WebPost and 2 for Soap.
        AddListing(103, True, ejendomsTypeOfBlank, blanks:=True)
        AddListing(104, False, 3)
        AddStatus("101", "Uploaded", 1)
        AddStatus("900", "Uploaded", 1)
    End Sub

    <Fact>
    Public Sub WebPostSendsNewAndKnownCasesAndDeletesTheStaleOne()
        Prepare(Nothing)

        Run(WebPost, WriteConfiguration("krak.cfg"))

        ' Known 101 becomes code 3, new 102 and 103 become code 1, and 900's row and house are
        ' gone; inactive 104 gets neither a status row nor a house.
        Assert.Equal("101=Sag Opdateret/3;102=Uploaded/1;103=Uploaded/1", Status())
        Dim stored = Houses()
        Assert.Equal({"101", "102", "103"}, stored.Keys.OrderBy(Function(k) k))
        Assert.Equal("101000", stored("101")("KontantPris"))
        Assert.Equal("15", stored("102")("EjendomsType"))
        ' The expected value is built with CStr under the same culture, so 61234567 / 100 matches
        ' whatever decimal separator the program produces.
        Assert.Equal(CStr(61234567 / 100), stored("102")("UTMKoordinatX"))
        Assert.Equal(CStr(12345678 / 100), stored("102")("UTMKoordinatY"))
        Assert.Equal("Åboulevarden", stored("102")("Vejnavn"))
        Assert.Equal("Hus nr 102 & have + kælder = 100%", stored("102")("IntroTekst"))
        ' For 103, the NULL EjendomsType arrives as "1", the NULL price as "0" and the NULL
        ' IntroTekst as an empty string.
        Assert.Equal("1", stored("103")("EjendomsType"))
        Assert.Equal("0", stored("103")("KontantPris"))
        Assert.Equal("", stored("103")("IntroTekst"))
    End Sub

    <Fact>
    Public Sub SoapSendsNewAndKnownCasesAndDeletesTheStaleOne()
        Prepare(2)

        Run(Soap, WriteConfiguration("krak.cfg"))

        Assert.Equal("101=Sag Opdateret/3;102=Uploaded/1;103=Uploaded/1", Status())
        Dim stored = Houses()
        Assert.Equal({"101", "102", "103"}, stored.Keys.OrderBy(Function(k) k))
        ' EjendomsType 1, 15 and 2 are expected to arrive as hustype 6, 8 and 11.
        Assert.Equal({"6", "8", "11"}, {CStr(stored("101")("hustype")), CStr(stored("102")("hustype")), CStr(stored("103")("hustype"))})
        Assert.Equal("http://krak.test/hus101", stored("101")("urlTilVisning"))
        ' 101 keeps its own UrlTilVisning, while 102 has NULL there and gets KrakUrlTilVisning
        ' from the configuration.
        Assert.Equal("http://krak.test/vis", stored("102")("urlTilVisning"))
        ' For 102: userID and username come from the configuration, kontantpris is 102 × 1000,
        ' both coordinates are divided by 100, and husnr is 102 Mod 50 = 2.
        Assert.Equal({"17", "krak", "102000", "612345.67", "123456.78", "Åboulevarden", "2", "8000", "Aarhus C", "hus102.jpg"},
                     {"userID", "username", "kontantpris", "utmX", "utmY", "vejnavn", "husnr", "postnr", "postdistrikt", "picture"}.Select(Function(name) CStr(stored("102")(name))))
        ' Blank 103 sends price 0 and an empty intro text.
        Assert.Equal({"0", ""}, {CStr(stored("103")("kontantpris")), CStr(stored("103")("introTekst"))})
    End Sub

    <Fact>
    Public Sub SoapWithWrongKrakPasswordRecordsFailedUploads()
        StartDatabase()
        StartKrakService()
        AddListing(101, True, 3)
        AddListing(102, True, 1)

        ' The service rejects the login, yet Run still requires exit code 0; both listings then
        ' get code 0 and the service stores nothing.
        Run(Soap, WriteConfiguration("krak.cfg", krakPassword:="wrong"))

        Assert.Equal("101=Fejl ved Upload/0;102=Fejl ved Upload/0", Status())
        Assert.Empty(Houses())
    End Sub
End Class
