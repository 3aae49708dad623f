Imports System.Data.SqlClient
Imports NorvivexSecurityManager.clsSQLConnection

Public Class clsChannel

    ''' <summary>
    ''' Table name spliced into the FROM clause of both alarm queries; it is Shared and public, so
    ''' changing it affects every caller at once.
    ''' </summary>
    Public Shared strCallInfoTable As String = "OfflineCallInfo"


    Public m_sFormalName As String
    Public m_sName As String
    Public m_UDPPort As String

    ''' <summary>
    ''' m_con and m_cmd are Shared, so all callers of the alarm queries share one connection and one
    ''' command, and m_cmd is bound to a connection only when first created.
    ''' </summary>
    Private Shared m_con As SqlConnection
    Private Shared m_cmd As SqlCommand
    Private Shared m_sql As New NorvivexSecurityManager.clsSQLConnection
    ''' <summary>
    ''' Returns one row per channel, ordered by channel id: its id and name from Offlinechannel, its
    ''' latest Persian start time as text, and its total Duration. Returns Nothing if any step
    ''' throws.
    ''' </summary>
    Shared Function GetAlarms() As DataTable
        Try

            Dim da As New SqlDataAdapter
            Dim dtMain As New DataTable

            m_con = m_sql.SimpleConnectToDB(m_con)

            If m_cmd Is Nothing Then
                m_cmd = New SqlCommand("", m_con)
            End If
            ' str(...,14,0) renders the maximum as 14 characters with no decimals, and the nested
            ' stuff calls insert at positions 5, 8, 11, 16 and 19. So digits grouped 4,2,2,2,2,2
            ' come out as dddd/dd/dd, three spaces, then dd:dd:dd. Duration is cast so it is
            ' summed as bigint.
            m_cmd.CommandText = "SELECT i.channelid,ch.[name], stuff(stuff(stuff(stuff(stuff(str(MAX(Persianstartsavedatetime),14,0),5,0,'/'),8,0,'/'),11,0,'   '),16,0,':'),19,0,':') AS sd ,sum(CAST(Duration as bigint)) as sum  " +
   " FROM " & strCallInfoTable & "  i  inner join Offlinechannel ch " +
  " on i.channelid = ch.channelid " +
   " GROUP BY ch.[name],i.channelid " +
   " ORDER BY i.channelid"


            da.SelectCommand = m_cmd
            dtMain.Clear()
            da.Fill(dtMain)
            Return dtMain

        Catch ex As Exception
            Return Nothing
        Finally
            ' Closing after every call means the next call reconnects through SimpleConnectToDB.
            m_con.Close()
        End Try
    End Function


    ''' <summary>
    ''' Runs the same grouping as GetAlarms, but over Gregorianstartsavedatetime and without the
    ''' bigint cast. Returns an empty string on success and Nothing on failure.
    ''' </summary>
    Shared Function GetTopAlarms() As String
        Try

            Dim da As New SqlDataAdapter
            Dim dtMain As New DataTable

            m_con = m_sql.SimpleConnectToDB(m_con)

            If m_cmd Is Nothing Then
                m_cmd = New SqlCommand("", m_con)
            End If

            m_cmd.CommandText = "SELECT i.channelid,ch.[name], stuff(stuff(stuff(stuff(stuff(str(MAX(Gregorianstartsavedatetime),14,0),5,0,'/'),8,0,'/'),11,0,'   '),16,0,':'),19,0,':') AS sd ,sum(duration) as sum " +
   " FROM " & strCallInfoTable & "  i  inner join Offlinechannel ch " +
  " on i.channelid = ch.channelid " +
   " GROUP BY ch.[name],i.channelid " +
   " ORDER BY i.channelid"


            da.SelectCommand = m_cmd
            dtMain.Clear()
            da.Fill(dtMain)
            Return ""

        Catch ex As Exception
            Return Nothing
        Finally
            m_con.Close()
        End Try
    End Function
    ''' <summary>
    ''' Renames the channel whose Name equals OldName. It returns False with no database work when
    ''' NewName is empty, and also when another channel already uses NewName, after showing a
    ''' message box.
    ''' </summary>
    Shared Function Rename(ByVal OldName As String, ByVal NewName As String) As Boolean
        Try
            Dim conn As SqlConnection
            If NewName.Length = 0 Then Exit Function
            With New NorvivexSecurityManager.clsSQLConnection
                conn = .SimpleConnectToDB(Nothing)
            End With
            Rename = False
            Try
                Dim cmd As New SqlCommand("SELECT COUNT(*) as M from OfflineChannel Where [Name] = @NewName", conn)
                cmd.Parameters.AddWithValue("@NewName", NewName)
                Dim res As Object = cmd.ExecuteScalar()
                If Not IsDBNull(res) AndAlso res > 0 Then
                    MsgBox("نام کانال تکراری است")

                    Return False
                End If
                ' The command is reused, so @NewName from the count query still binds here. Only
                ' @OldName is added, with Nothing sent as an empty string.
                cmd.CommandText = "Update OfflineChannel Set Name = @NewName Where [Name] = @OldName"
                cmd.Parameters.AddWithValue("@OldName", If(OldName, ""))
                cmd.ExecuteNonQuery()
                ' True is set once the update runs, even if no row matched OldName. Any database
                ' error leaves the result False.
                Rename = True
            Catch ex As Exception

            Finally
                conn.Close()

            End Try
        Catch ex As System.Exception

            Rename = False
        End Try
    End Function

    ''' <summary>
    ''' Changes a channel's Name and chComment in one update keyed by its current Name. Returns True
    ''' only when at least one row changed.
    ''' </summary>
    Shared Function SetComment(ByVal OldName As String, ByVal chChannelNewName As String, ByVal comment As String) As Boolean
        Try
            Dim conn As SqlConnection
            With New NorvivexSecurityManager.clsSQLConnection
                conn = .SimpleConnectToDB(Nothing)
            End With
            SetComment = False
            Try

                Dim cmd As New SqlCommand("SELECT COUNT(*) as M from OfflineChannel Where [Name] = @NewName", conn)
                cmd.Parameters.AddWithValue("@NewName", If(chChannelNewName, ""))
                ' The duplicate check runs only when the name changes, so saving a new comment
                ' under the same name is not rejected because of the channel's own row.
                If OldName <> chChannelNewName Then
                    Dim res As Object = cmd.ExecuteScalar()
                    If Not IsDBNull(res) AndAlso res > 0 Then
                        MsgBox("نام کانال تکراری است")

                        Return False
                    End If
                End If
                cmd.CommandText = "Update OfflineChannel Set Name = @NewName , " & _
                                         "chComment = @Comment Where [Name] = @OldName"
                cmd.Parameters.AddWithValue("@Comment", If(comment, ""))
                cmd.Parameters.AddWithValue("@OldName", If(OldName, ""))

                If cmd.ExecuteNonQuery > 0 Then
                    SetComment = True
                End If
            Catch ex As Exception

            Finally
                conn.Close()

            End Try
        Catch ex As System.Exception

            SetComment = False
        End Try
    End Function
    ''' <summary>
    ''' Renames by ChannelId, with no duplicate check. An empty NewName returns False before
    ''' connecting, and True means at least one row was updated.
    ''' </summary>
    Shared Function Rename(ByVal Id As Integer, ByVal NewName As String) As Boolean
        Try
            Dim conn As SqlConnection
            If NewName.Length = 0 Then Exit Function
            With New NorvivexSecurityManager.clsSQLConnection
                conn = .SimpleConnectToDB(Nothing)
            End With
            Rename = False
            Try
                Dim cmd As New SqlCommand("Update OfflineChannel Set Name = @NewName Where ChannelId = '" & Id.ToString & "'", conn)
                cmd.Parameters.AddWithValue("@NewName", NewName)
                If cmd.ExecuteNonQuery > 0 Then
                    Rename = True
                End If
            Catch ex As Exception

            Finally
                conn.Close()

            End Try
        Catch ex As System.Exception

            Rename = False
        End Try
    End Function

    Public Sub DisConnect()

    End Sub

End Class
