''' <summary>
''' Plain container of a database user name, password, server and database name.
''' </summary>
Public Class KrakConfiguration

    Public DBUsername As String
    Public DBPAssword As String
    Public DBServer As String
    Public DBDatabase As String


End Class
