' Holds SQL Server login, server and database name, plus an upload URL, as public fields.
Imports System.Data.SqlClient
Imports WindowsApplication1.WebPostTest.Module1

Public Class ServerConfiguration

    Public DSN_Username As String
    Public DSN_Password As String
    Public DSN_Servername As String
    Public DSN_DatabaseName As String
    Public KrakUploadUrl As String


End Class
