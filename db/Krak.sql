-- Tables of the Krak Uploader: the listings to send (Krak_Upload) and a status row per case (Krak_Status).
CREATE TABLE Krak_Upload (
    MaeglerID int NULL,
    mglDebitorNr int NULL,
    mglKaede nvarchar(50) NULL,
    Sagsnummer nvarchar(20) NULL,
    SagsNr int NULL,
    KontantPris int NULL,
    Udbetaling int NULL,
    BruttoYdelse int NULL,
    NettoYdelse int NULL,
    BoligAreal int NULL,
    GrundAreal int NULL,
    AntalRum int NULL,
    AntalEtager int NULL,
    EjendomsType int NULL,
    ByggeAar int NULL,
    IntroTekst nvarchar(4000) NULL,
    UTMKoordinatX float NULL,
    UTMKoordinatY float NULL,
    KrakVejNr int NULL,
    KrakHusNr int NULL,
    Vejnavn nvarchar(100) NULL,
    Husnummer int NULL,
    Husbogstav nvarchar(10) NULL,
    EjdAdrSide nvarchar(10) NULL,
    EjdAdrEtage nvarchar(10) NULL,
    EjdAdrStednavn nvarchar(100) NULL,
    Postnummer int NULL,
    Postdistrikt nvarchar(100) NULL,
    Picture nvarchar(500) NULL,
    UrlTilVisning nvarchar(500) NULL,
    AktivPaaKrak bit NOT NULL
);

CREATE TABLE Krak_Status (
    SagsNr nvarchar(20) NOT NULL,
    fejlbeskrivelse nvarchar(200) NULL,
    statuskode int NULL
);
