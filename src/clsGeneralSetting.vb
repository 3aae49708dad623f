Imports System.Data.SqlClient
Imports NorvivexSecurityManager

Public Class clsGeneralSetting

    ' Summary:
    ' init some simple property for Connection to data base
    ' to comunicate with data base
    Private m_cn As SqlConnection

    ' Summary:
    ' it is ojected from Connection Control Class 
    Private m_sql As clsSQLConnection
    ' Summary:
    ' get simple setting
    ' Paramiters:
    ' 
    ' Out:
    ' "" if fialed 
    Public Function GetGeneralSetting() As String


        ' Builds one pipe-delimited string from the first OfflineGeneralSetting row, in this
        ' order: DeleteMinCall, ArchivePath, ArchiveSize, WithAccess, WithPlayer, CodeMp3,
        ' MaxSqlRow, ServerName, ServerIP, UserName, Password, bUseIP, the chosen host,
        ' bSaveGDate. The result is an empty string when the table has no rows or any step throws.
        Dim cmd As SqlCommand
        Dim dr As SqlDataReader = Nothing
        Dim sGeneralSetting As String = ""
        Dim sServerName As String = ""
        Dim sServerIP As String = ""
        Dim bUseIP As Boolean = False

        Try
            m_cn = m_sql.SimpleConnectToDB(m_cn)

            ' Adds the bSaveGDate column before the select reads it. Any error from this ALTER,
            ' such as the column already existing, is swallowed so the select still runs.
            cmd = New SqlCommand("Alter table OfflineGeneralSetting Add bSaveGDate bit null", m_cn)
            Try
                cmd.ExecuteNonQuery()
            Catch ex As Exception

            End Try

            cmd.CommandText = "Select [ArchivePath],[ArchiveSize],[DeleteMinCall], " & _
                    " [WithAccess] ,[WithPlayer] ,[CodeMp3],[MaxSqlRow], " & _
                    " [ServerName],[ServerIP],[UserName],[Password],[bUseIP],[bSaveGDate] FROM  dbo.OfflineGeneralSetting"

            ' With CloseConnection, closing the reader also closes m_cn, so the connection is left
            ' closed when this method returns.
            dr = cmd.ExecuteReader(Data.CommandBehavior.CloseConnection)
            If dr.HasRows Then
                dr.Read()
                sGeneralSetting += dr("DeleteMinCall") & "|" & dr("ArchivePath") & "|" & dr("ArchiveSize") & "|" & dr("WithAccess") & "|" & dr("WithPlayer") & "|" & dr("CodeMp3") & "|" & dr("MaxSqlRow")
                sServerName = ""
                sServerIP = ""
                ' Each nullable text column still adds its separator when NULL, so the positions
                ' of the later fields stay fixed; a NULL ServerName yields an empty field.
                If IsDBNull(dr("ServerName")) Then
                    sGeneralSetting &= "|"
                Else
                    sGeneralSetting += ("|" & dr("ServerName"))
                    sServerName = "" & dr("ServerName")
                End If
                If IsDBNull(dr("ServerIP")) Then
                    sGeneralSetting &= "|"
                Else
                    sGeneralSetting += ("|" & dr("ServerIP"))
                    sServerIP = "" & dr("ServerIP")
                End If

                If IsDBNull(dr("UserName")) Then
                    sGeneralSetting &= "|"
                Else
                    sGeneralSetting += ("|" & dr("UserName"))

                End If
                If IsDBNull(dr("Password")) Then
                    sGeneralSetting &= "|"
                Else
                    sGeneralSetting += ("|" & dr("Password"))

                End If
                ' A NULL bUseIP appends only "|False" and no host field, so that string has 13
                ' fields instead of 14.
                If IsDBNull(dr("bUseIP")) Then
                    sGeneralSetting &= "|False"
                Else
                    sGeneralSetting &= "|" & dr("bUseIP").ToString
                    bUseIP = dr("bUseIP")
                    ' The host field repeats ServerIP when bUseIP is true and ServerName when it
                    ' is false. For example, bUseIP true, ServerIP ip and a NULL bSaveGDate end
                    ' the string with "|True|ip|True".
                    If bUseIP = True Then
                        sGeneralSetting &= "|" & sServerIP
                    Else
                        sGeneralSetting &= "|" & sServerName
                    End If
                End If
                If IsDBNull(dr("bSaveGDate")) Then
                    ' A NULL bSaveGDate is reported as True.
                    sGeneralSetting &= "|True"
                Else
                    sGeneralSetting += ("|" & dr("bSaveGDate"))
                End If
            End If

            dr.Close()

        Catch ex As Exception
            ' Any exception discards the partly built string, so callers never receive a truncated
            ' field list.
            sGeneralSetting = ""
        Finally
            If dr Is Nothing OrElse dr.IsClosed Then
            Else
                dr.Close()
            End If
        End Try
        Return sGeneralSetting
    End Function

    Public Function GetFaxSetting() As String

        Dim dr As SqlDataReader = Nothing
        Dim sGeneralSetting As String = ""

        ' Summarises the per-channel FaxDetection and FaxDecoding flags as two digits joined by
        ' "|". Each digit is 1 when every channel has the flag set, 0 when none does, and 2 when
        ' only some do; e.g. 4 channels, 4 detecting and 1 decoding give "1|2".
        Dim FaxDetectionCount As Integer
        Dim FaxDecodingCount As Integer
        Dim ChannelCount As Integer
        Dim cmd As SqlCommand
        Dim o As Object
        Try
            m_cn = m_sql.SimpleConnectToDB(m_cn)

            ChannelCount = 0
            FaxDecodingCount = 0
            FaxDetectionCount = 0
            cmd = New SqlCommand("Select COUNT(*) as M FROM  dbo.OfflineChannel ", m_cn)

            o = cmd.ExecuteScalar()

            If IsDBNull(o) Then
                ' This early exit returns "0|0" only when the total count comes back as DBNull.
                Return "0|0"
            End If

            ChannelCount = CInt(o)

            cmd.CommandText = "Select COUNT(*) as M FROM dbo.OfflineChannel WHERE [FaxDetection] = 1 "

            o = cmd.ExecuteScalar()
            If Not IsDBNull(o) Then
                FaxDetectionCount = CInt(o)
            End If

            cmd.CommandText = "Select COUNT(*) as M FROM dbo.OfflineChannel WHERE [FaxDecoding] = 1 "
            o = cmd.ExecuteScalar()
            If Not IsDBNull(o) Then
                FaxDecodingCount = CInt(o)
            End If

            sGeneralSetting = ""
            ' With no channels all three counts are 0, so the first test matches for both flags
            ' and the result is "1|1".
            If FaxDetectionCount = ChannelCount Then
                sGeneralSetting += "1"
            ElseIf FaxDetectionCount = 0 Then
                sGeneralSetting += "0"
            Else
                sGeneralSetting += "2"
            End If
            sGeneralSetting += "|"
            If FaxDecodingCount = ChannelCount Then
                sGeneralSetting += "1"
            ElseIf FaxDecodingCount = 0 Then
                sGeneralSetting += "0"
            Else
                sGeneralSetting += "2"
            End If
            Return sGeneralSetting
        Catch ex As Exception
            ' Any failure returns an empty string instead of a summary.
            sGeneralSetting = ""
        Finally
            If dr Is Nothing OrElse dr.IsClosed Then
            Else
                dr.Close()
            End If
        End Try
        Return sGeneralSetting
    End Function

    ''' <summary>
    ''' Updates DeleteMinCall in every OfflineGeneralSetting row, since the statement has no WHERE
    ''' clause. Returns an empty string on success or the exception message on failure.
    ''' </summary>
    Public Function SetDeleteMinCall(ByVal DeleteMinCall As String) As String
        Dim cmd As SqlCommand
        Try


            m_cn = m_sql.SimpleConnectToDB(m_cn)
            cmd = New SqlCommand("UPDATE OfflineGeneralSetting SET DeleteMinCall = @DeleteMinCall", m_cn)
            cmd.Parameters.AddWithValue("@DeleteMinCall", DeleteMinCall)
            cmd.ExecuteNonQuery()
            m_cn.Close()
            Return ""
        Catch ex As Exception
            Return ex.Message
        End Try
    End Function

    ''' <summary>
    ''' Sets both fax flags on every OfflineChannel row at once; in this class this is the only way
    ''' to clear the mixed state 2 that GetFaxSetting reports. The Booleans are written into the SQL
    ''' as 1 or 0 literals.
    ''' </summary>
    Public Function SetFaxSetting(ByVal bFaxDetection As Boolean, ByVal bFaxDecoding As Boolean) As String
        Dim cmd As SqlCommand
        Try


            m_cn = m_sql.SimpleConnectToDB(m_cn)

            cmd = New SqlCommand("UPDATE OfflineChannel SET FaxDetection = " & IIf(bFaxDetection, "1", "0") & ", FaxDecoding = " & IIf(bFaxDecoding, "1", "0"), m_cn)
            cmd.ExecuteNonQuery()
            m_cn.Close()
            Return ""
        Catch ex As Exception
            Return ex.Message
        End Try
    End Function

    ''' <summary>
    ''' Follows the SetDeleteMinCall pattern for ArchiveSize: the value goes through a parameter,
    ''' and the result is an empty string on success or the error message.
    ''' </summary>
    Public Function SetArchiveSize(ByVal ArchiveSize As String) As String
        Dim cmd As SqlCommand
        Try


            m_cn = m_sql.SimpleConnectToDB(m_cn)

            cmd = New SqlCommand("UPDATE OfflineGeneralSetting SET ArchiveSize = @ArchiveSize", m_cn)
            cmd.Parameters.AddWithValue("@ArchiveSize", ArchiveSize)
            cmd.ExecuteNonQuery()
            m_cn.Close()
            Return ""
        Catch ex As Exception
            Return ex.Message
        End Try
    End Function

    ''' <summary>
    ''' Writes every column that GetGeneralSetting reads except DeleteMinCall and bSaveGDate, in one
    ''' UPDATE over all rows. Returns an empty string on success or the exception message.
    ''' </summary>
    Public Function SetSetting(ByVal ArchivePath As String, ByVal ArchiveSize As String, ByVal bWithAccess As Boolean, ByVal bWithPlayer As Boolean, ByVal bCodeMp3 As Boolean, ByVal MaxSqlRow As String, ByVal ServerName As String, ByVal ServerIP As String, ByVal UserName As String, ByVal Password As String, ByVal UseIP As Boolean) As String
        Dim cmd As SqlCommand
        Dim sWithAccess As String
        Dim sWithPlayer As String
        Dim sCodeMp3 As String

        Try


            m_cn = m_sql.SimpleConnectToDB(m_cn)
            ' The Booleans become 1/0 literals placed directly in the SQL text, while the string
            ' values travel as parameters.
            sWithAccess = IIf(bWithAccess, "1", "0")
            sWithPlayer = IIf(bWithPlayer, "1", "0")
            sCodeMp3 = IIf(bCodeMp3, "1", "0")

            cmd = New SqlCommand("UPDATE OfflineGeneralSetting SET " & _
                                 "ArchivePath = @ArchivePath" & _
                                 " ,WithAccess = " & sWithAccess & _
                                 ",WithPlayer = " & sWithPlayer & _
                                 ",MaxSqlRow = @MaxSqlRow" & _
                                 ",CodeMp3 = " & sCodeMp3 & _
                                 ",ArchiveSize = @ArchiveSize" & _
                                 ",ServerName= @ServerName" & _
                                 " , ServerIP = @ServerIP" & _
                                 " ,UserName = @UserName" & _
                                 " , Password = @Password , bUseIP = " & IIf(UseIP, "1", "0"), m_cn)
            ' Nothing becomes an empty string for the path, server name, server IP, user name and
            ' password; MaxSqlRow and ArchiveSize are passed exactly as given.
            cmd.Parameters.AddWithValue("@ArchivePath", If(ArchivePath, ""))
            cmd.Parameters.AddWithValue("@MaxSqlRow", MaxSqlRow)
            cmd.Parameters.AddWithValue("@ArchiveSize", ArchiveSize)
            cmd.Parameters.AddWithValue("@ServerName", If(ServerName, ""))
            cmd.Parameters.AddWithValue("@ServerIP", If(ServerIP, ""))
            cmd.Parameters.AddWithValue("@UserName", If(UserName, ""))
            cmd.Parameters.AddWithValue("@Password", If(Password, ""))
            cmd.ExecuteNonQuery()
            m_cn.Close()
            Return ""
        Catch ex As Exception
            Return ex.Message
        End Try
    End Function
    ' Summary:
    ' initialize clsGeneralSetting
    ' save and get all setting
    Public Sub New()
        ' Summary:
        ' it is ojected from Connection Control Class 
        m_sql = New clsSQLConnection()
    End Sub

End Class
