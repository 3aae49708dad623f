Imports System.Data.SqlClient
Imports System.Globalization


Public Class clsPlayedLog

#Region "Variable"

    Shared m_stblPlayLog As String = "tblPlayLog"
    Public m_connecion As SqlConnection = Nothing
    Public m_command As SqlCommand = Nothing
    ''' <summary>
    ''' Used by AddLog to mark the logged call as played.
    ''' </summary>
    Public m_cmd As New clsOfflineCallInfo
    Public m_sql As New NorvivexSecurityManager.clsSQLConnection
    Public Enum ColumnFileld
        iId
        iCPId
        chSystemUserName
        chUserName
        iUserId
        chIP
        CallId
        chDateP
        chDateG
        chTime
        bProfPlay
        iProjectCd
        iType
        chCommet
        chComment
    End Enum

    ''' <summary>
    ''' AddLog stores the member's integer value in iType, from Play as 0 to Delete as 9. Reordering
    ''' or inserting members changes the codes written for new rows.
    ''' </summary>
    Public Enum CallInfoActionType
        Play
        SendTo
        Cartable
        Archive
        ViewFax
        FindDirectory
        GetProperties
        Lock
        UnLock
        Delete

    End Enum

#End Region

#Region "Method"


    ''' <summary>
    ''' Returns each distinct chSystemUserName in the play log followed by a tilde, so names a and b
    ''' give "a~b~". An empty log, or any error, gives "".
    ''' </summary>
    Public Function GetSystemNames() As String
        Dim drnew As SqlDataReader = Nothing
        Try
            Dim cmd As SqlCommand
            Dim conn As SqlConnection
            Dim sSql As String
            Dim sProp As String
            conn = Nothing
            conn = m_sql.SimpleConnectToDB(conn)

            sSql = "select chSystemUserName from tblplaylog l  group by l.chSystemUserName"
            cmd = New SqlCommand(sSql, conn)
            ' With CloseConnection, closing the reader also closes the connection.
            drnew = cmd.ExecuteReader(CommandBehavior.CloseConnection)
            sProp = ""
            If drnew.HasRows Then
                While drnew.Read()
                    sProp = sProp + (drnew("chSystemUserName") + "~")
                End While
            End If
            drnew.Close()
            Return sProp
        Catch ex As Exception
            If drnew IsNot Nothing Then drnew.Close()
            Return ""
        End Try
    End Function

    Private Function GetIp() As String
        Dim strIpAddress As String
        Try
            If My.Computer.Network.IsAvailable = False Then
                Return "127.0.0.1"
            End If
            strIpAddress = System.Net.Dns.GetHostEntry(My.Computer.Name).AddressList(0).ToString
            ' Quotes, colons and percent signs are removed and the result is cut to 18 characters,
            ' so an IPv6 address with a zone suffix is shortened.
            strIpAddress = strIpAddress.Replace("'", "").Replace(":", "").Replace("%", "")
            If strIpAddress.Length > 18 Then
                strIpAddress = strIpAddress.Substring(0, 18)
            End If
            Return strIpAddress

        Catch ex As Exception
            Return "UnKnown"

        End Try
    End Function
    ''' <summary>
    ''' Today's date on the Persian calendar as year/MM/dd, with month and day padded to two digits.
    ''' </summary>
    Private Function GetPDate() As String

        Dim objPDate As New PersianCalendar
        Return objPDate.GetYear(Now).ToString() + "/" + objPDate.GetMonth(Now).ToString("00") + "/" + objPDate.GetDayOfMonth(Now).ToString("00")

    End Function
    Private Function GetGDate() As String
        Return Now.Year.ToString() + "/" + Now.Month.ToString("00") + "/" + Now.Day.ToString("00")
    End Function
    Private Function GetTime() As String
        Return Now.Hour.ToString("00") + ":" + Now.Minute.ToString("00") + ":" + Now.Second.ToString("00")
    End Function

    ''' <summary>
    ''' Writes one play-log row for a user's action on a call, then marks that call Played. It is
    ''' declared without a return type, so callers receive its True or False as Object.
    ''' </summary>
    Public Function AddLog(ByVal iUserId As Integer, ByVal CallId As String, ByVal bProfPlay As Boolean, ByVal type As CallInfoActionType, Optional ByRef sError As String = Nothing)
        m_connecion = m_sql.SimpleConnectToDB(m_connecion)
        If m_command Is Nothing Then
            m_command = New SqlCommand
        End If

        m_command.Connection = m_connecion
        If m_connecion Is Nothing Then
            MsgBox("Can not connect to sql server")
            Return False
        End If
        Dim iType As Integer = type
        Dim NickName As Object = Nothing

        Try
            ' A missing row, a null value or any query error all leave the nickname as an empty
            ' string, and spaces are stripped afterwards.
            m_command.CommandText = "Select NickName from [user] where id = " + iUserId.ToString
            NickName = m_command.ExecuteScalar
            If IsDBNull(NickName) OrElse NickName Is Nothing Then
                NickName = ""
            End If
        Catch ex As Exception

        End Try
        If IsDBNull(NickName) OrElse NickName Is Nothing Then
            NickName = ""
        End If
        NickName = NickName.ToString.Replace(" ", "")

        ' Cleared because m_command is reused across AddLog calls.
        m_command.Parameters.Clear()
        ' User id, the date and time strings, bProfPlay as 1 or 0, a fixed project code of 1 and
        ' the action code are written as literals. The system user name, IP, call id and nickname
        ' are bound as parameters.
        m_command.CommandText = " Insert Into " + m_stblPlayLog + " ( " +
                                " chSystemUserName,iUserId,chIP, CallId, " +
                                " chDateP,chDateG,chTime,chUserName, " +
                                " bProfPlay,iProjectCd,iType, " +
                                " chComment) Values (" +
                                "@SystemUserName," + iUserId.ToString + ",@IP,@CallId," +
                                "'" + GetPDate() + "','" + GetGDate() + "','" + GetTime() + "',@UserName, " +
                                IIf(bProfPlay, "1", "0") + ",1," + iType.ToString + ",'') "
        m_command.Parameters.AddWithValue("@SystemUserName", If(My.User.Name, ""))
        m_command.Parameters.AddWithValue("@IP", GetIp())
        m_command.Parameters.AddWithValue("@CallId", If(CallId, ""))
        m_command.Parameters.AddWithValue("@UserName", NickName.ToString)

        Try
            m_command.ExecuteNonQuery()

            ' Passing False makes SetFiled write 1 as a literal. It uses its own connection, and
            ' its result does not change the True returned here.
            m_cmd.SetFiled(CallId, clsOfflineCallInfo.ColumnName.Played, "1", False)
            Return True
        Catch ex As Exception
            MsgBox(ex.Message)
            ' A failed insert is both shown and passed back through sError.
            sError = ex.Message
            Return False
        Finally
            Try
                m_connecion.Close()
            Catch ex As Exception

            End Try
        End Try


    End Function

#End Region

End Class
