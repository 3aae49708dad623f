Imports System.Data.SqlClient
Imports NorvivexSecurityManager.clsSQLConnection
Imports System.Data.OleDb
Imports Microsoft.Win32
Imports System.Drawing.Imaging
Imports System.Security.Permissions
Imports System.Data

Public Class clsOfflineCallInfo
#Region "Variable"
    ''' <summary>
    ''' Shared table name, so every instance's updates target the same table.
    ''' </summary>
    Shared m_sCallInfoTable As String = "OfflineCallInfo"
    Public m_connecion As SqlConnection = Nothing
    ''' <summary>
    ''' The connection and command live on the instance and are reused by every method, which resets
    ''' the command text and connection before each run.
    ''' </summary>
    Public m_command As SqlCommand = Nothing
    Public m_sql As New NorvivexSecurityManager.clsSQLConnection
    ''' <summary>
    ''' Each member's name becomes a column name through ToString inside the SQL. A member must
    ''' therefore be spelled exactly like its column, and renaming one changes the statement it
    ''' produces.
    ''' </summary>
    Public Enum ColumnName
        CallID
        Row
        RecordServerID
        CardID
        ChannelID
        LocationID
        FileName
        SaveType
        StartSaveDatePersian
        StartSaveDataGregorian
        StartSaveTime
        PersianStartSaveDateTime
        GregorianStartSaveDateTime
        WeekDay
        StartSaveMode
        EndSaveMode
        RingCount
        Duration
        CallType
        FilesCount
        CallNumbers
        CallerID
        CallCenterSubscriber
        OfflineTone
        OfflineCid
        CallCenterTone
        CallCenterCid
        Mdc
        CallerIDType
        Played
        PlayLock
        CartablID
        SecurityCartablID
        FaxID
        IsDeleted
        IsProcessed
        IsArchived
        PalsNumber
        PRICallerID
        PRINumber
        PRISubscriber
        PhoneBookID
        PhoneBookName
        PhoneBookPercent
        Comment
        Refrenc

    End Enum
#End Region

#Region "Method"
    ''' <summary>
    ''' Updates one column of the call whose CallId matches, optionally narrowed by sFilter joined
    ''' with And. Returns True only when at least one row changed; errors are shown in a message box
    ''' and False is returned.
    ''' </summary>
    Public Function SetFiled(ByVal sCallId As String, ByVal sFiledName As ColumnName, ByVal Value As String, ByVal bString As Boolean, Optional ByVal sFilter As String = "") As Boolean
        Dim i As Integer
        Try
            m_connecion = m_sql.SimpleConnectToDB(m_connecion)
            If m_command Is Nothing Then
                m_command = New SqlCommand
            End If
            ' Cleared first because the reused command still holds the previous call's parameters.
            m_command.Parameters.Clear()
            ' With bString True the value is bound as @Value. Otherwise Value is pasted into the
            ' statement as written and must already be valid SQL, for example "1" for a numeric
            ' column.
            m_command.CommandText = "Update " & m_sCallInfoTable & " Set " & sFiledName.ToString & " = " & IIf(bString = True, "@Value", Value) & " Where CallId=@CallId" & IIf(sFilter.Length > 0, " And " & sFilter, "")
            If bString Then
                m_command.Parameters.AddWithValue("@Value", If(Value, ""))
            End If
            m_command.Parameters.AddWithValue("@CallId", If(sCallId, ""))
            m_command.Connection = m_connecion
            i = m_command.ExecuteNonQuery

            If i > 0 Then
                Return True

            End If

        Catch ex As Exception
            MsgBox(ex.Message & vbCrLf & "in Set Userd Tag", MsgBoxStyle.Exclamation)
        Finally
            Try
                ' The close has its own Try so a failure to close cannot replace the result
                ' already decided.
                m_connecion.Close()
            Catch ex As Exception

            End Try
        End Try
        Return False
    End Function
    ''' <summary>
    ''' Runs sQuery as a select and fills the caller's table after clearing its rows. Returns True
    ''' on success, or False after showing the error.
    ''' </summary>
    Public Function GetData(ByRef db As DataTable, ByVal sQuery As String) As Boolean

        Try
            m_connecion = m_sql.SimpleConnectToDB(m_connecion)
            If m_command Is Nothing Then
                m_command = New SqlCommand
            End If
            m_command.CommandText = sQuery
            m_command.Connection = m_connecion
            Dim Adapter As SqlDataAdapter = New SqlDataAdapter()
            Adapter.SelectCommand = m_command
            db.Clear()
            Adapter.Fill(db)
            Return True


        Catch ex As Exception
            MsgBox(ex.Message & vbCrLf & "in Get Data", MsgBoxStyle.Exclamation)
        Finally
            Try
                m_connecion.Close()
            Catch ex As Exception

            End Try
        End Try

        Return False

    End Function
    ''' <summary>
    ''' Like the other SetFiled but without CallId: sFilter alone forms the Where clause. An empty
    ''' filter leaves a bare Where, so the statement fails, the error is shown and False is
    ''' returned.
    ''' </summary>
    Public Function SetFiled(ByVal sFiledName As ColumnName, ByVal Value As String, ByVal bString As Boolean, ByVal sFilter As String) As Boolean

        Dim i As Integer
        Try
            m_connecion = m_sql.SimpleConnectToDB(m_connecion)
            If m_command Is Nothing Then
                m_command = New SqlCommand
            End If
            m_command.Parameters.Clear()
            m_command.CommandText = "Update " & m_sCallInfoTable & " Set " & sFiledName.ToString & " = " & IIf(bString = True, "@Value", Value) & " Where " + sFilter
            If bString Then
                m_command.Parameters.AddWithValue("@Value", If(Value, ""))
            End If
            m_command.Connection = m_connecion
            i = m_command.ExecuteNonQuery

            If i > 0 Then
                Return True

            End If

        Catch ex As Exception
            MsgBox(ex.Message & vbCrLf & "in Set Userd Tag", MsgBoxStyle.Exclamation)
        Finally
            Try
                m_connecion.Close()
            Catch ex As Exception

            End Try
        End Try
        Return False
    End Function

#End Region

End Class
