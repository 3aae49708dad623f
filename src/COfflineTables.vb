' Loads offline record servers, their cards and their channels into a DataSet, and writes channel
' names, channel comments and card activity back to the database. Every method reuses one
' connection, one data adapter and one command. Before each query it clears the command's
' parameters and replaces its text, so calls must not overlap. Each method first passes the
' connection through m_sql.SimpleConnectToDB and keeps whatever it returns. Most failures come
' back as an error message string, or as False from the card update, rather than as exceptions.
Imports System.Data
Imports System.Data.SqlClient
Imports System.Drawing.Design
Imports System.Security.Cryptography

Public Class COfflineTables
    Dim m_con As SqlConnection
    Dim m_da As SqlDataAdapter
    Dim m_com As SqlCommand
    Public m_user As NorvivexSecurityManager.clsSecurityManager
    Public m_sql As NorvivexSecurityManager.clsSQLConnection




    ''' <summary>
    ''' A non-null connection string is also stored in the shared sConnectionString before the
    ''' connection is built. The command starts with empty text and is bound to that connection.
    ''' </summary>
    Public Sub New(ByVal constring As String)
        If constring IsNot Nothing Then
            NorvivexSecurityManager.clsSQLConnection.sConnectionString = constring
        End If
        m_con = New SqlConnection(constring)
        m_sql = New NorvivexSecurityManager.clsSQLConnection
        m_da = New SqlDataAdapter
        m_com = New SqlClient.SqlCommand("", m_con)
    End Sub

    ''' <summary>
    ''' Rebuilds ds from scratch with three tables, OfflineRecordServers, OfflineCard and
    ''' OfflineChannel, each limited to servers whose IsActive is not 2. Returns an empty string on
    ''' success; on failure it shows the exception message in a message box and returns that
    ''' message.
    ''' </summary>
    Public Function FillDs(ByRef ds As DataSet, ByVal iUserId As Integer) As String
        Try
            ' Clearing the rows and then the table collection lets the same DataSet be refilled on
            ' every call without name clashes.
            ds.Clear()
            ds.Tables.Clear()
            Dim dt2 As DataTable = Nothing
            Dim strChannels As String

            m_con = m_sql.SimpleConnectToDB(m_con)

            m_com.Connection = m_con
            m_com.Parameters.Clear()

            '' Record Servers

            m_com.CommandText = "select ServerName,ServerID,IsActive from OfflineRecordServers " & _
                                    "group by ServerName,ServerID,IsActive having isactive <> 2"

            ' Grouping by every selected column removes duplicate server rows, and the having
            ' clause drops servers with IsActive 2.
            m_da.SelectCommand = m_com
            dt2 = New DataTable("OfflineRecordServers")
            m_da.Fill(dt2)
            ds.Tables.Add(dt2)

            ''  tabels cards

            m_com.CommandText = "select ca.[CardID],ca.[RecordServerID],ca.[CardNum],ca.[Name],ca.[iActive] from OfflineCard  ca " & _
                                " inner join OfflineRecordServers srv on ca.RecordServerId = srv.ServerId " & _
                                "where srv.IsActive <> 2  order by ca.RecordServerID,ca.CardNum"

            m_da.SelectCommand = m_com
            Dim dt As New DataTable("OfflineCard")
            m_da.Fill(dt)
            ds.Tables.Add(dt)

            '' table canals

            strChannels = m_user.GetChannels()
            ' The filter text from m_user.GetChannels is appended verbatim after the IsActive
            ' condition, so it must start with its own connector such as And; an empty string adds
            ' nothing.
            m_com.CommandText = "SELECT c.[ChannelID],c.[RecordServerID], c.[CardID],c.[ChannelNum],c.[Name],c.[chComment] from OfflineChannel c " & _
                                "Inner Join OfflineCard ca on c.CardId = ca.CardId " & _
                                "Inner Join OfflineRecordServers srv On Srv.ServerId = c.RecordServerId " & _
                                " Where srv.IsActive <> 2 " & _
                                IIf(strChannels.Length > 0, " " & strChannels, "") & " order by c.RecordServerID,ca.CardNum,c.ChannelNum"

            m_da.SelectCommand = m_com
            Dim dt3 As New DataTable("OfflineChannel")
            m_da.Fill(dt3)
            ds.Tables.Add(dt3)



            Return ""
        Catch ex As Exception


            MsgBox(ex.Message & " in start refresh 3 ")

            Return ex.Message

        End Try
    End Function
    ''' <summary>
    ''' Returns "DUP" when another channel already has the name, and "" on success or when chName is
    ''' Nothing, in which case nothing is changed; otherwise it returns the exception message. For
    ''' example, renaming channel 5 to A while channel 7 is named A returns "DUP".
    ''' </summary>
    Public Function UpdateOfflineChannels(ByVal iId As Integer, ByVal chName As String, Optional ByVal chComment As String = Nothing) As String
        Dim obj As Object
        Try
            m_con = m_sql.SimpleConnectToDB(m_con)
            If chName Is Nothing Then
                Return ""
            Else
                m_com.Parameters.Clear()
                m_com.Parameters.AddWithValue("@Name", chName)
                m_com.CommandText = "Select ChannelID From OfflineChannel " & _
                                     "Where [Name]= @Name" & _
                                     " And ChannelID <> " & iId.ToString
                obj = Nothing
                Try
                    obj = m_com.ExecuteScalar
                    ' ExecuteScalar yields Nothing when no row matches, so any returned ID means
                    ' another channel holds the name.
                    If (Not IsDBNull(obj)) AndAlso (Not obj Is Nothing) Then
                        Return "DUP"
                    End If
                Catch ex As Exception
                    Return ex.Message
                End Try

                ' The @Name parameter added for the duplicate check is reused by this update,
                ' which is why parameters are not cleared here.
                m_com.CommandText = "Update OfflineChannel Set [Name]= @Name"

                ' A Nothing comment leaves chComment untouched, whereas an empty string overwrites
                ' it.
                If chComment IsNot Nothing Then
                    m_com.Parameters.AddWithValue("@Comment", chComment)
                    m_com.CommandText &= " ,chComment = @Comment "
                End If

                m_com.CommandText &= " Where ChannelID=" & iId.ToString

                m_com.ExecuteNonQuery()


                Return ""
            End If
        Catch ex As Exception

            Return ex.Message
        End Try

    End Function
    ''' <summary>
    ''' Returns True even when no card matches, because the affected-row count is ignored; it
    ''' returns False only when execution throws.
    ''' </summary>
    Public Function UpdateOfflineCardActivity(ByVal iCardId As Integer, ByVal newValue As String) As Boolean
        m_con = m_sql.SimpleConnectToDB(m_con)

        m_com.Parameters.Clear()
        m_com.Parameters.AddWithValue("@Active", newValue)
        m_com.CommandText = "Update OfflineCard Set iActive = @Active Where CardId = " & iCardId.ToString

        Try
            m_com.ExecuteNonQuery()
            Return True
        Catch ex As Exception
            Return False
        End Try

    End Function
End Class
