Imports System.Data.SqlClient
Imports NorvivexSecurityManager.clsLogin
Imports NorvivexSecurityManager
Public Class clsArchiveServerHelper

    ''' <summary>
    ''' Connection shared by most methods; each call passes the current value to SimpleConnectToDB
    ''' and stores what comes back, so one connection object is reused across calls.
    ''' </summary>
    Private m_con As SqlConnection = Nothing
    ''' <summary>
    ''' Connection helper used by every method except CheckTables, which makes its own instance.
    ''' </summary>
    Private m_sql As clsSQLConnection = Nothing
    ''' <summary>
    ''' Command reused by several methods, which reset CommandText and clear Parameters before each
    ''' use. Methods that declare a local m_command hide this field and leave it untouched.
    ''' </summary>
    Private m_command As SqlCommand = Nothing

    ''' <summary>
    ''' Each table type has three members. The public DataSet holds what GetTable last loaded. The
    ''' adapter filled it. The command builder gives that adapter its insert, update and delete
    ''' commands, so a caller can edit the DataSet and call Update on the same adapter.
    ''' </summary>
    Public dtOfflineRecordServer As DataSet = Nothing
    Public daOfflineRecordServer As SqlDataAdapter
    ''' <summary>
    ''' Set by GetTable together with daOfflineRecordServer, so it always belongs to the adapter
    ''' currently in that field.
    ''' </summary>
    Dim cmbOfflineRecordServer As SqlCommandBuilder

    Public dtCallcenterMsgFormat As DataSet = Nothing
    Public daCallcenterMsgFormat As SqlDataAdapter
    Dim cmbCallcenterMsgFormat As SqlCommandBuilder

    Public dtCallCenterMsgFilter As DataSet = Nothing
    Public daCallCenterMsgFilter As SqlDataAdapter
    Dim cmbCallCenterMsgFilter As SqlCommandBuilder

    Public dtOfflineChannel As DataSet = Nothing
    Public daOfflineChannel As SqlDataAdapter
    Dim cmbOfflineChannel As SqlCommandBuilder


    ''' <summary>
    ''' Both scheduler table types (Archive and Offline) write to this one set and adapter, so
    ''' whichever was loaded last replaces the other.
    ''' </summary>
    Public dtOfflineServiceScheduler As DataSet = Nothing
    Public daOfflineServiceScheduler As SqlDataAdapter
    Dim cmbOfflineServiceScheduler As SqlCommandBuilder

    ''' <summary>
    ''' Creates the helpers and four empty adapters, so those public adapter fields are not Nothing
    ''' before GetTable runs. daOfflineServiceScheduler is not created here and stays Nothing until
    ''' GetTable loads a scheduler type.
    ''' </summary>
    Public Sub New()
        m_sql = New clsSQLConnection
        m_command = New SqlCommand
        daOfflineRecordServer = New SqlDataAdapter
        daOfflineChannel = New SqlDataAdapter
        daCallCenterMsgFilter = New SqlDataAdapter
        daCallcenterMsgFormat = New SqlDataAdapter
        m_sc = New NorvivexSecurityManager.clsUsers
    End Sub

    ''' <summary>
    ''' Returns True only when sysObjects lists a user table (xtype 'U') named OfflineCallInfo. It
    ''' returns False when no connection comes back or when any exception occurs.
    ''' </summary>
    Public Function CheckTables() As Boolean
        Try
            Dim sql As New clsSQLConnection
            m_con = sql.SimpleConnectToDB(m_con)

            ' Exit Function returns the Boolean default, False.
            If m_con Is Nothing Then
                Exit Function
            End If

            Dim command As New SqlCommand("Select *  from sysObjects Where name like 'OfflineCallInfo' and  xtype = 'U'  ", m_con)
            Dim reader As SqlDataReader = Nothing
            Dim Answer As Boolean = False
            Try
                ' With CloseConnection, closing the reader also closes m_con, so no separate Close
                ' is needed here.
                reader = command.ExecuteReader(CommandBehavior.CloseConnection)

                If reader.HasRows Then
                    Answer = True
                End If

                reader.Close()

            Catch ex As Exception

                Answer = False
            Finally
                ' Closes the reader if an exception left it open after ExecuteReader.
                If Not ((Not reader Is Nothing) _
                                       AndAlso reader.IsClosed) Then

                    reader.Close()

                End If
            End Try

            Return Answer

        Catch ex As Exception
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Deletes the scheduler row whose iId matches, passing iId as a parameter. It returns True
    ''' once the statement runs, even if no row matched, and False on any exception.
    ''' </summary>
    Public Function DelScheduler(ByVal iId As String) As Boolean

        Dim sQuery As String = "Delete From  [dbo].[OfflineServiceScheduler] Where iId = @iId"

        ' Same pattern in all the shared-command methods: create the command only if the field is
        ' Nothing, then overwrite its text for this call.
        If m_command Is Nothing Then m_command = New SqlCommand(sQuery)
        Try
            m_con = m_sql.SimpleConnectToDB(m_con)
            m_command.CommandText = sQuery
            ' Clearing is required because the shared command may still hold parameters from an
            ' earlier call. Adding a name that is already there would make the command invalid.
            m_command.Parameters.Clear()
            m_command.Parameters.AddWithValue("@iId", iId)
            m_command.Connection = m_con
            m_command.ExecuteNonQuery()

            Return True

        Catch ex As Exception

        Finally
            ' Errors from Close are swallowed, so a close failure never changes the returned
            ' value.
            Try

                m_con.Close()
            Catch ex As Exception

            End Try

        End Try

        Return False

    End Function


    Public Function AddScheduler(ByVal iServerId As Integer, ByVal sStartTime As String, ByVal sStopTime As String, ByVal sWeekDay As String, ByVal sDes As String, ByVal iUserId As Integer) As Integer

        Dim sQuery As String = "INSERT INTO [dbo].[OfflineServiceScheduler]" & _
                                "([iServiceId] ,[chStartTime] ,[chStopTime] ,[iWeekDay] ,[bActive] ,[iCreatorUserId] ,[chCreationTime] ,[iEditorUserId] ,[chLastEditedTime] ,[chDes])" & _
                                " VALUES" & _
                                "(" & _
                                    iServerId.ToString & _
                                    ",@StartTime" & _
                                " , " & _
                                    "@StopTime" & _
                                " , " & _
                                    "@WeekDay" & _
                                " ,1, " & _
                                    iUserId.ToString & _
                                    ",'" & _
                                    Now.ToString & _
                                    "'," & _
                                    iUserId.ToString & _
                                    ",'" & _
                                    Now.ToString & _
                                    "',@Des" & _
                                " )"

        If m_command Is Nothing Then m_command = New SqlCommand(sQuery)
        Try
            m_con = m_sql.SimpleConnectToDB(m_con)
            m_command.CommandText = sQuery
            m_command.Parameters.Clear()
            m_command.Parameters.AddWithValue("@StartTime", sStartTime)
            m_command.Parameters.AddWithValue("@StopTime", sStopTime)
            m_command.Parameters.AddWithValue("@WeekDay", sWeekDay)
            m_command.Parameters.AddWithValue("@Des", sDes)
            m_command.Connection = m_con
            m_command.ExecuteNonQuery()

            ' Returning inside Try still runs the Finally block, so the connection is closed
            ' before the caller sees 1.
            Return 1

        Catch ex As Exception

        Finally
            Try

                m_con.Close()
            Catch ex As Exception

            End Try

        End Try

        Return -1
    End Function

    ''' <summary>
    ''' Changes start time, stop time, weekday and description, and stamps the editor and edit time
    ''' on the row with this iId. The creator columns and bActive keep their values. Returns 1 on
    ''' success and -1 on failure.
    ''' </summary>
    Public Function UpdateScheduler(ByVal iId As String, ByVal sStartTime As String, ByVal sStopTime As String, ByVal sWeekDay As String, ByVal sDes As String, ByVal iUserId As Integer) As Integer

        Dim sQuery As String = "Update [dbo].[OfflineServiceScheduler]" & _
                             "Set [chStartTime] = @StartTime" & _
                             " , [chStopTime] = @StopTime" & _
                             " , [iWeekDay] = @WeekDay" & _
                             " , [iEditorUserId] =" & iUserId.ToString & _
                             ",[chLastEditedTime] = '" & Now.ToString & _
                             "',[chDes] = @Des" & _
                             " Where iId = @iId"


        If m_command Is Nothing Then m_command = New SqlCommand(sQuery)
        Try
            m_con = m_sql.SimpleConnectToDB(m_con)
            m_command.CommandText = sQuery
            m_command.Parameters.Clear()
            m_command.Parameters.AddWithValue("@StartTime", sStartTime)
            m_command.Parameters.AddWithValue("@StopTime", sStopTime)
            m_command.Parameters.AddWithValue("@WeekDay", sWeekDay)
            m_command.Parameters.AddWithValue("@Des", sDes)
            m_command.Parameters.AddWithValue("@iId", iId)
            m_command.Connection = m_con
            m_command.ExecuteNonQuery()

            Return 1

        Catch ex As Exception

        Finally
            Try

                m_con.Close()
            Catch ex As Exception

            End Try

        End Try

        Return -1
    End Function

    ''' <summary>
    ''' Reads the newest tblCZ_CCTimeShift row (highest iId) and parses both H:M:S strings. It
    ''' places both times on today's date and returns the absolute difference in seconds. Example:
    ''' chCCTime "10:00:30" and chTVSTime "09:58:00" give 150. With Math.Abs, which time is later
    ''' does not affect the result.
    ''' </summary>
    Public Function GetLastTimeShifting() As Integer

        Dim reader As SqlDataReader = Nothing

        ' Default result, returned when the table is empty or any read or parse step throws.
        Dim iAnswer As Integer = 180

        Try
            If m_command Is Nothing Then m_command = New SqlCommand

            m_con = m_sql.SimpleConnectToDB(m_con)

            m_command.Connection = m_con

            m_command.CommandText = "Select Top 1 chCCTime,chTVSTime from  tblCZ_CCTimeShift Order by iId Desc"

            reader = m_command.ExecuteReader()

            If (reader.HasRows) Then

                reader.Read()

                Dim sCCtime As String = reader("chCCTime")

                Dim sTVStime As String = reader("chTVSTime")

                ' The reader is closed before parsing, so a parse exception leaves nothing open
                ' for Finally to close.
                reader.Close()

                Dim sCC() As String = sCCtime.Split(":")

                Dim sTVS() As String = sTVStime.Split(":")

                ' Each string must split on ':' into at least three integer parts. A shorter
                ' string or a non-number throws, and the method then returns 180.
                Dim iTVSHour As Integer = Integer.Parse(sTVS(0))
                Dim iTVSMin As Integer = Integer.Parse(sTVS(1))
                Dim iTVSSec As Integer = Integer.Parse(sTVS(2))

                Dim iCCHour As Integer = Integer.Parse(sCC(0))
                Dim iCCMin As Integer = Integer.Parse(sCC(1))
                Dim iCCSec As Integer = Integer.Parse(sCC(2))

                ' Putting both times on the same date makes the subtraction measure only the
                ' time-of-day gap.
                Dim dOne As New Date(Now.Year, Now.Month, Now.Day, iTVSHour, iTVSMin, iTVSSec)
                Dim dSecond As New Date(Now.Year, Now.Month, Now.Day, iCCHour, iCCMin, iCCSec)

                Dim tsDiff As TimeSpan = dSecond - dOne


                Return CInt(Math.Abs(tsDiff.TotalSeconds))

            End If

        Catch ex As Exception
        Finally
            ' Covers an exception thrown between ExecuteReader and the explicit Close.
            If (reader IsNot Nothing) _
                                   AndAlso Not reader.IsClosed Then

                reader.Close()

            End If
        End Try

        Return iAnswer
    End Function

    ''' <summary>
    ''' Adds a new time pair instead of updating one. GetLastTimeShifting reads only the highest
    ''' iId, so the most recent call here sets its next result. Returns True on success and False on
    ''' any exception.
    ''' </summary>
    Public Function SetCCtimeShift(ByVal chCCTime As String, ByVal chRecorderTime As String) As Boolean

        Dim sQ As String = "INSERT INTO [tblCZ_CCTimeShift]" & _
                "([chCCTime], [chTVSTime])" & _
                "VALUES(@CCTime, @TVSTime)"

        If m_command Is Nothing Then m_command = New SqlCommand(sQ)
        Try
            m_command.CommandText = sQ
            m_command.Parameters.Clear()
            m_command.Parameters.AddWithValue("@CCTime", chCCTime)
            m_command.Parameters.AddWithValue("@TVSTime", chRecorderTime)

            m_con = m_sql.SimpleConnectToDB(m_con)

            m_command.Connection = m_con

            m_command.ExecuteNonQuery()

            Return True

        Catch ex As Exception
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Returns the ServerId for an exact name match. ExecuteScalar takes the first column of the
    ''' first row, so if several rows match, the first one returned wins. Returns -1 when no row
    ''' matches, the value is NULL, or an error occurs.
    ''' </summary>
    Public Function GetRecordServerId(ByVal sRecordServerName As String) As Integer
        Dim sSQL As String = "SELECT ServerId FROM OfflineRecordServers WHERE ServerName =  @ServerName"
        If (m_command Is Nothing) Then m_command = New SqlCommand(sSQL)
        Try
            m_command.CommandText = sSQL
            m_command.Parameters.Clear()
            m_command.Parameters.AddWithValue("@ServerName", sRecordServerName)
            m_con = m_sql.SimpleConnectToDB(m_con)
            m_command.Connection = m_con
            Dim dwRes As Object = m_command.ExecuteScalar()
            If dwRes Is Nothing OrElse IsDBNull(dwRes) Then
                Return -1
            End If
            Return CInt(dwRes)

        Catch ex As Exception

        End Try
        Return -1
    End Function

    ''' <summary>
    ''' Looks up a card by number within one record server. The integer server id goes into the text
    ''' and the card number is a parameter. Returns -1 when no row matches, the value is NULL, or an
    ''' error occurs.
    ''' </summary>
    Public Function GetCardId(ByVal sCardNum As String, ByVal iServerId As Integer) As Integer
        Dim sSQL As String = "SELECT CardId FROM OfflineCard WHERE RecordServerId = " & iServerId.ToString & " AND CardNum = @CardNum"
        If (m_command Is Nothing) Then m_command = New SqlCommand(sSQL)
        Try
            m_command.CommandText = sSQL
            m_command.Parameters.Clear()
            m_command.Parameters.AddWithValue("@CardNum", sCardNum)
            m_con = m_sql.SimpleConnectToDB(m_con)
            m_command.Connection = m_con
            Dim dwRes As Object = m_command.ExecuteScalar()
            If dwRes Is Nothing OrElse IsDBNull(dwRes) Then
                Return -1
            End If
            Return CInt(dwRes)

        Catch ex As Exception

        End Try
        Return -1
    End Function

    ''' <summary>
    ''' Reads sConnectionString from the first row of LoginServerGeneralSetting. A NULL value or an
    ''' error gives "". An empty table makes ExecuteScalar return Nothing, and that Nothing is what
    ''' this method returns.
    ''' </summary>
    Public Function GetNorvivexLoginClientConnectionString() As String
        Dim sSQL As String = "Select sConnectionString from LoginServerGeneralSetting"
        ' These locals hide the class fields, so this method neither changes nor depends on the
        ' shared command and connection.
        Dim m_command As New SqlCommand(sSQL)
        Dim m_con As SqlConnection = Nothing
        Try
            m_command.CommandText = sSQL
            m_con = m_sql.SimpleConnectToDB(m_con)
            m_command.Connection = m_con
            Dim dwRes As Object = m_command.ExecuteScalar()
            If IsDBNull(dwRes) Then
                Return ""
            End If
            Return dwRes
        Catch ex As Exception
            Return ""
        Finally
            Try
                m_con.Close()
            Catch ex As Exception

            End Try
        End Try
    End Function

    ''' <summary>
    ''' Writes the connection string to every row of LoginServerGeneralSetting, since there is no
    ''' Where clause. Returns "" on success, or the exception message, so callers treat any
    ''' non-empty result as failure.
    ''' </summary>
    Public Function SetNorvivexLoginClientConnectionString(ByVal sCon As String) As String
        Dim sSQL As String = "Update LoginServerGeneralSetting set  sConnectionString = @sCon"
        Dim m_command As New SqlCommand(sSQL)
        Dim m_con As SqlConnection = Nothing
        Try
            m_command.CommandText = sSQL
            m_command.Parameters.AddWithValue("@sCon", sCon)
            m_con = m_sql.SimpleConnectToDB(m_con)
            m_command.Connection = m_con
            m_command.ExecuteNonQuery()
            Return ""

        Catch ex As Exception
            Return ex.Message
        Finally
            Try
                m_con.Close()
            Catch ex As Exception

            End Try
        End Try
    End Function

    ''' <summary>
    ''' Resolves the server name with GetRecordServerId, then the card number with GetCardId, and
    ''' returns False if either gives -1. It then sets iActive on that CardId. Both lookups and the
    ''' update reuse the shared command and connection, one after another.
    ''' </summary>
    Public Function SetCardActivity(ByVal sRecordServerName As String, ByVal sCardNum As String, ByVal bIsActive As Boolean) As Boolean
        Dim iRecordServerId As Integer = GetRecordServerId(sRecordServerName)
        If (iRecordServerId < 0) Then Return False
        Dim iCardId As Integer = GetCardId(sCardNum, iRecordServerId)
        If (iCardId < 0) Then Return False
        Dim sSQL As String
        ' Example: bIsActive True and card id 42 give " UPDATE OfflineCard SET iActive = 1 WHERE
        ' CardId = 42".
        sSQL = " UPDATE OfflineCard SET iActive = " & IIf(bIsActive, "1", "0") & " WHERE CardId = " & iCardId.ToString
        If (m_command Is Nothing) Then m_command = New SqlCommand(sSQL)
        Try
            m_con = m_sql.SimpleConnectToDB(m_con)
            m_command.CommandText = sSQL
            m_command.Connection = m_con
            m_command.ExecuteNonQuery()

            Return True
        Catch ex As Exception
            Return False
        End Try


    End Function

    ''' <summary>
    ''' Returns False only when some CallCenterGeneralSetting row has EnableAutoAdjust = 0. No such
    ''' row, an empty table or an error all give True.
    ''' </summary>
    Public Function GetCCDecoderEnableAutoAdjust() As Boolean

        Dim sSQL As String = "SELECT  EnableAutoAdjust from CallCenterGeneralSetting WHERE EnableAutoAdjust = 0 "
        Dim bAnswer As Boolean = True
        Dim m_command As New SqlCommand(sSQL)
        Dim obj As Object = Nothing
        Try
            m_con = m_sql.SimpleConnectToDB(m_con)
            m_command.Connection = m_con
            obj = m_command.ExecuteScalar
            If obj Is Nothing OrElse IsDBNull(obj) Then
                bAnswer = True
            Else
                bAnswer = False
            End If

        Catch ex As Exception

        Finally

            ' The connection is closed only if it exists and is open, so Close is never called on
            ' Nothing.
            If (Not m_con Is Nothing) AndAlso (m_con.State = ConnectionState.Open) Then
                m_con.Close()
            End If
        End Try

        Return bAnswer
    End Function

    ''' <summary>
    ''' Writes 1 or 0 to EnableAutoAdjust on every row. Returns True on success and False on any
    ''' exception.
    ''' </summary>
    Public Function SetCCDecoderEnableAutoAdjust(ByVal EAT As Boolean) As Boolean
        Dim sSQL As String = "UPDATE CallCenterGeneralSetting SET EnableAutoAdjust = " & IIf(EAT, "1", "0")
        Dim m_command As New SqlCommand(sSQL)
        Try
            m_con = m_sql.SimpleConnectToDB(m_con)
            m_command.Connection = m_con
            m_command.ExecuteNonQuery()
            Return True
        Catch ex As Exception
            Return False
        Finally
            If (Not m_con Is Nothing) AndAlso (m_con.State = ConnectionState.Open) Then
                m_con.Close()
            End If
        End Try

    End Function

    ''' <summary>
    ''' Returns a two-element Boolean array: index 0 is bArchiveTA and index 1 is bRecorderTA, from
    ''' the first row of tblCentralizerSetting. Both stay False when the table is empty or reading
    ''' fails. The return type is Array, so callers must cast the result.
    ''' </summary>
    Public Function GetTA() As Array
        Dim reader As SqlDataReader = Nothing
        Dim sSQL As String = "SELECT  * from tblCentralizerSetting "
        ' An upper bound of 1 gives two elements, indexes 0 and 1.
        Dim bConfig(1) As Boolean
        bConfig(0) = False
        bConfig(1) = False
        Dim m_command As New SqlCommand(sSQL)

        Try
            m_con = m_sql.SimpleConnectToDB(m_con)
            m_command.Connection = m_con
            reader = m_command.ExecuteReader

            If reader.HasRows Then
                reader.Read()
                bConfig(0) = reader.Item("bArchiveTA")
                bConfig(1) = reader.Item("bRecorderTA")
                reader.Close()

            End If


        Catch ex As Exception


        Finally
            If (reader IsNot Nothing) _
                      AndAlso Not reader.IsClosed Then

                reader.Close()

            End If

            If (Not m_con Is Nothing) AndAlso (m_con.State = ConnectionState.Open) Then
                m_con.Close()
            End If

        End Try


        Return bConfig
    End Function

    ''' <summary>
    ''' Writes both flags to every row of tblCentralizerSetting, as 1 or 0. Returns False only when
    ''' the statement throws.
    ''' </summary>
    Public Function SetTA(ByVal bTAArchive As Boolean, ByVal bTArecorder As Boolean) As Boolean
        Dim sSQL As String = "Update tblCentralizerSetting Set bArchiveTA = " & IIf(bTAArchive, "1", "0") & " , bRecorderTA =  " & IIf(bTArecorder, "1", "0")
        Dim m_command As New SqlCommand(sSQL)

        Try
            m_con = m_sql.SimpleConnectToDB(m_con)
            m_command.Connection = m_con

            m_command.ExecuteNonQuery()


        Catch ex As Exception

            Return False
        Finally
            If (Not m_con Is Nothing) AndAlso (m_con.State = ConnectionState.Open) Then
                m_con.Close()
            End If

        End Try

        Return True


    End Function
    ''' <summary>
    ''' Builds the query by joining the table name and sAdditional as raw text. Example:
    ''' "OfflineChannel" with "WHERE iId &gt; 5" gives "SELECT * from OfflineChannel WHERE iId &gt;
    ''' 5". The type decides which adapter and builder pair is replaced, so a later Update on that
    ''' adapter writes back to this table.
    ''' </summary>
    Public Function GetTable(ByVal sTableName As String, ByVal type As enmSettingTableType, Optional ByVal sAdditional As String = "") As DataSet
        Dim sSQL As String = "SELECT * from " & sTableName & " " & sAdditional
        Dim dsAnswer As New DataSet
        Dim bIsFilled As Boolean = False
        Try
            m_con = m_sql.SimpleConnectToDB(m_con)
            ' Case Else handles the record-server type and any other enum value, matching the Else
            ' branch further down.
            Select Case type
                Case enmSettingTableType.CallcenterMsgFormat
                    daCallcenterMsgFormat = New SqlDataAdapter(sSQL, m_con)
                    cmbCallcenterMsgFormat = New SqlCommandBuilder(daCallcenterMsgFormat)
                    daCallcenterMsgFormat.Fill(dsAnswer)
                Case enmSettingTableType.CallcenterMsgFilter
                    daCallCenterMsgFilter = New SqlDataAdapter(sSQL, m_con)
                    cmbCallCenterMsgFilter = New SqlCommandBuilder(daCallCenterMsgFilter)
                    daCallCenterMsgFilter.Fill(dsAnswer)
                Case enmSettingTableType.OfflineChannel
                    daOfflineChannel = New SqlDataAdapter(sSQL, m_con)
                    cmbOfflineChannel = New SqlCommandBuilder(daOfflineChannel)
                    daOfflineChannel.Fill(dsAnswer)
                Case enmSettingTableType.OfflineServiceScheduler_Archive
                    daOfflineServiceScheduler = New SqlDataAdapter(sSQL, m_con)
                    cmbOfflineServiceScheduler = New SqlCommandBuilder(daOfflineServiceScheduler)
                    daOfflineServiceScheduler.Fill(dsAnswer)
                Case enmSettingTableType.OfflineServiceScheduler_Offline
                    daOfflineServiceScheduler = New SqlDataAdapter(sSQL, m_con)
                    cmbOfflineServiceScheduler = New SqlCommandBuilder(daOfflineServiceScheduler)
                    daOfflineServiceScheduler.Fill(dsAnswer)
                Case Else
                    daOfflineRecordServer = New SqlDataAdapter(sSQL, m_con)
                    cmbOfflineRecordServer = New SqlCommandBuilder(daOfflineRecordServer)
                    daOfflineRecordServer.Fill(dsAnswer)
            End Select
            ' Set only after Fill has finished without throwing. On failure the method returns
            ' Nothing and the public DataSet fields keep their earlier values.
            bIsFilled = True
        Catch ex As Exception

        Finally
            If (Not m_con Is Nothing) AndAlso (m_con.State = ConnectionState.Open) Then
                m_con.Close()
            End If
        End Try
        ' Stores the result in the DataSet field that matches the adapter chosen above, keeping
        ' each field paired with its adapter.
        If (bIsFilled) Then
            If (type = enmSettingTableType.CallcenterMsgFormat) Then
                dtCallcenterMsgFormat = dsAnswer
            ElseIf (type = enmSettingTableType.CallcenterMsgFilter) Then
                dtCallCenterMsgFilter = dsAnswer
            ElseIf (type = enmSettingTableType.OfflineChannel) Then
                dtOfflineChannel = dsAnswer
            ElseIf (type = enmSettingTableType.OfflineServiceScheduler_Archive) Then
                dtOfflineServiceScheduler = dsAnswer
            ElseIf (type = enmSettingTableType.OfflineServiceScheduler_Offline) Then
                dtOfflineServiceScheduler = dsAnswer
            Else

                dtOfflineRecordServer = dsAnswer
            End If
            Return dsAnswer
        End If
        Return Nothing
    End Function

    ''' <summary>
    ''' Drops the table whose name is joined into the statement. Returns "" on success or the
    ''' exception message on failure.
    ''' </summary>
    Public Function DropMorgue(ByVal name As String) As String
        Dim sSQL As String = "Drop Table " + name
        Dim command As New SqlCommand(sSQL)
        Try
            m_con = m_sql.SimpleConnectToDB(m_con)
            command.Connection = m_con
            command.ExecuteNonQuery()
        Catch ex As Exception
            Return ex.Message
        Finally
            If (Not m_con Is Nothing) AndAlso (m_con.State = ConnectionState.Open) Then
                m_con.Close()
            End If
        End Try
        Return ""
    End Function
    ''' <summary>
    ''' Public field set to a new instance in the constructor.
    ''' </summary>
    Public m_sc As NorvivexSecurityManager.clsUsers
End Class
