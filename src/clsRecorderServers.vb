Imports NorvivexSecurityManager.clsSQLConnection
Imports System.Data.SqlClient

Public Class clsRecorderServers

#Region " Variables "

    ''' <summary>
    ''' Kept on the instance and passed back to SimpleConnectToDB by every member.
    ''' </summary>
    Dim m_con As SqlConnection = Nothing
    Dim sql As New NorvivexSecurityManager.clsSQLConnection

#End Region

#Region " Properties "

    ''' <summary>
    ''' Returns the CardID of card number sCard on server sServerId, or -1 when no such card exists.
    ''' </summary>
    Private ReadOnly Property CardId(ByVal sServerId As Integer, ByVal sCard As String) As Integer
        Get
            m_con = sql.SimpleConnectToDB(m_con)

            Dim com As New SqlCommand("SELECT CardID FROM [OfflineCard] WHERE [RecordServerID] = " + sServerId.ToString + " AND CardNum = @CardNum", m_con)
            com.Parameters.AddWithValue("@CardNum", sCard.ToString)
            Dim res As Object = com.ExecuteScalar()
            If res Is Nothing OrElse IsDBNull(res) Then
                Return -1
            Else
                Return res
            End If
        End Get
    End Property

    ''' <summary>
    ''' Returns the ServerID of the server named sServer, or -1 when no server has that name.
    ''' </summary>
    Private ReadOnly Property ServerId(ByVal sServer As String) As Integer
        Get
            m_con = sql.SimpleConnectToDB(m_con)

            Dim com As New SqlCommand("SELECT ServerID FROM [OfflineRecordServers] WHERE [ServerName] = @ServerName", m_con)
            com.Parameters.AddWithValue("@ServerName", If(sServer, ""))
            Dim res As Object = com.ExecuteScalar()
            If res Is Nothing OrElse IsDBNull(res) Then
                Return -1
            Else
                Return res
            End If
        End Get
    End Property

#End Region

#Region " Methods "

    ''' <summary>
    ''' Sets SaveMode on every channel of the named server, returning "" on success or the exception
    ''' message on failure. An unknown server yields id -1, so the update then matches only channels
    ''' whose RecordServerID is -1.
    ''' </summary>
    Public Function ChangeState(ByVal sServer As String, ByVal sSaveMode As String) As String
        Try

            m_con = sql.SimpleConnectToDB(m_con)
            Dim iServerId As Integer = ServerId(sServer)
            Dim com As New SqlCommand("UPDATE [OfflineChannel] SET [SaveMode] = @SaveMode WHERE [RecordServerID] = " + iServerId.ToString, m_con)
            com.Parameters.AddWithValue("@SaveMode", If(sSaveMode, ""))
            com.ExecuteNonQuery()
            Return ""

        Catch ex As Exception
            Return ex.Message
        End Try
    End Function

    ''' <summary>
    ''' Limits the change to one card. The server is resolved first because card numbers are looked
    ''' up within a server, and a failed lookup at either step puts -1 into the Where clause.
    ''' </summary>
    Public Function ChangeState(ByVal sServer As String, ByVal sCard As String, ByVal sSaveMode As String) As String
        Try

            m_con = sql.SimpleConnectToDB(m_con)
            Dim iServerId As Integer = ServerId(sServer)
            Dim iCardId As Integer = CardId(iServerId, sCard)
            Dim com As New SqlCommand("UPDATE [OfflineChannel] SET [SaveMode] = @SaveMode WHERE [CardID] = " + iCardId.ToString, m_con)
            com.Parameters.AddWithValue("@SaveMode", If(sSaveMode, ""))
            com.ExecuteNonQuery()
            Return ""

        Catch ex As Exception
            Return ex.Message
        End Try
    End Function

#End Region

End Class
