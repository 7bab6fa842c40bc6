Namespace WebPostTest

''' <summary>
''' Public fields for database connection values, the upload address and the Krak service login, set directly.
''' </summary>
Public Class ServerConfiguration

    Public DSN_Username As String
    Public DSN_Password As String
    Public DSN_Servername As String
    Public DSN_DatabaseName As String
    Public KrakUploadUrl As String
    Public KrakUserID As String
    Public KrakUsername As String
    Public KrakPassword As String
    Public KrakUrlTilVisning As String


End Class
End Namespace
