' Stand-in for clsSQLConnection of the maker's security library NorvivexSecurityManager, which is
' not available here. It does the real work: it opens connections on its shared connection string.

Public Class clsSQLConnection
    Public Shared sConnectionString As String = ""

    ''' <summary>
    ''' Returns the connection it is given, opened when it is not open, or a new open connection
    ''' on sConnectionString when given none. Nothing when it cannot connect.
    ''' </summary>
    Public Function SimpleConnectToDB(Optional ByVal con As SqlConnection = Nothing) As SqlConnection
        Try
            If con Is Nothing Then con = New SqlConnection(sConnectionString)
            If con.ConnectionString = "" Then con.ConnectionString = sConnectionString
            If con.State <> ConnectionState.Open Then con.Open()
            Return con
        Catch ex As Exception
            Return Nothing
        End Try
    End Function
End Class
