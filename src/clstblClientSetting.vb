' Holds one user's client settings as public fields and stores them in a SQL Server table, one row
' per user keyed by iUserId. Load makes sure the table exists through CheckTable, selects the
' user's row and copies its columns into the fields. When the user has no row, Load applies
' Default and saves. Save picks Insert or Update by whether iId is positive, so an instance
' updates only after it has been loaded or has inserted. All database methods share m_connecion
' and m_command, and they report failure by putting the exception message in the ByRef sError and
' returning False instead of throwing.
Imports NorvivexSecurityManager
Imports System.Data.SqlClient
Public Class clstblClientSetting
    Public Shared m_stblClientSetting As String = "tblClientSetting"
    Public m_connecion As SqlClient.SqlConnection = Nothing
    Public m_command As SqlClient.SqlCommand = Nothing
    ''' <summary>
    ''' Before each command, SimpleConnectToDB is passed the current m_connecion and its result
    ''' replaces it, so every method runs on whatever connection the helper hands back.
    ''' </summary>
    Public m_sql As NorvivexSecurityManager.clsSQLConnection
    ''' <summary>
    ''' Stays 0 until Load reads a row or Insert reads the new identity back, and Save's branch
    ''' depends on it.
    ''' </summary>
    Public iId As Integer = 0
    ''' <summary>
    ''' Holds English or Farsi. The column is nchar(10), and SQL Server pads fixed-length values, so
    ''' a loaded "Farsi" comes back followed by trailing spaces up to 10 characters.
    ''' </summary>
    Public iLanguage As String
    Public Const English As String = "English"
    Public Const Farsi As String = "Farsi"
    Public iShowIconWindow As Short
    Public iTimeAdjustMode As Short
    Public iLogMode As Short
    Public iShowRow As Integer
    Public iVolume As Integer
    Public iNotSaveAlarmHour As Integer
    Public bAlarmingNewRecord As Boolean
    Public bDecodeFsk As Boolean
    Public bAutoRun As Boolean
    Public bDefaultGoldwave As Boolean
    Public iblinklongsec As Short
    Public iIconwindonHeight As Integer
    Public iIconwindonWidth As Integer
    Public iIconwindonMode As Integer
    Public iCallCenterMaxDiffer As Short
    ''' <summary>
    ''' A Short kept in a bit column. Save writes 1 for any nonzero value. Loading a true bit
    ''' assigns Boolean True to a Short, which VB converts to -1, so after Load this field is 0 or
    ''' -1.
    ''' </summary>
    Public bShowInactiveCards As Short
    ''' <summary>
    ''' Stored as ntext. Insert and Update write an empty value as NULL, and Load turns NULL back
    ''' into an empty string.
    ''' </summary>
    Public chAdvanced As String
    Public strCallInfoTable As String
    Public strShowingElement As String
    Public strColumnsWidth As String
    Public bTopmostIconWindow As Boolean
    Public strIconWindowElement As String
    Public strMdiElement As String
    Private da As New SqlClient.SqlDataAdapter
    Private tb As New DataTable
    Public iUserId As Integer
    Public strFont, strCartables As String
    ''' <summary>
    ''' The values are not contiguous; Default stores All (10) in iShowIconWindow as a plain number.
    ''' </summary>
    Public Enum enmIconType
        None = 9
        All = 10
        Subscriber = 11
        [Call] = 0
        Cid = 2
        Answer = 1
        Ring = 3
        LongCall = 17
        Scheduling = 33
    End Enum
    Public Enum enmIconWindowMode
        [Default] = 0
        Minimal = 1
        Maximal = 2
    End Enum
    ''' <summary>
    ''' Stored in iLogMode as 1 to 3; Default uses Mediume, which is 2.
    ''' </summary>
    Public Enum enmLogState
        None = 1
        Mediume = 2
        high = 3
    End Enum
    ''' <summary>
    ''' Only the command and the helper are created here; m_connecion stays Nothing until the first
    ''' database method obtains it.
    ''' </summary>
    Public Sub New()

        m_command = New SqlClient.SqlCommand()
        m_sql = New NorvivexSecurityManager.clsSQLConnection
    End Sub
    ''' <summary>
    ''' Changes fields in memory only and writes nothing. iId, iUserId, iShowRow, iVolume,
    ''' iNotSaveAlarmHour and strCartables keep their current values, so on a fresh instance they
    ''' are saved as 0 or, for strCartables, as an empty string.
    ''' </summary>
    Public Sub [Default]()
        iLanguage = Farsi
        iShowIconWindow = enmIconType.All
        iTimeAdjustMode = 2
        iLogMode = enmLogState.Mediume
        bAlarmingNewRecord = False
        bDecodeFsk = True
        bAutoRun = False
        bDefaultGoldwave = False
        iblinklongsec = 180
        iIconwindonHeight = 180
        iIconwindonWidth = 260
        iCallCenterMaxDiffer = 3
        bShowInactiveCards = 0
        chAdvanced = ""
        iIconwindonMode = enmIconWindowMode.Default
        strCallInfoTable = "OfflineCallInfo"
        strShowingElement = ""
        strColumnsWidth = ""
        strFont = ""
        bTopmostIconWindow = False
        strIconWindowElement = ""
        strMdiElement = ""
    End Sub
    ''' <summary>
    ''' Creates the table only when sys.objects has no user table (type U) of that name. An existing
    ''' table is left as it is, even if its columns differ from this definition.
    ''' </summary>
    Public Sub CheckTable(ByRef sError As String)
        Try
            m_connecion = m_sql.SimpleConnectToDB(m_connecion)
            m_command.Connection = m_connecion
            ' The numeric and bit columns are NOT NULL, and Insert always supplies them as
            ' literals. Five of the string columns and both ntext columns allow NULL, which is why
            ' Load checks those with IsDBNull.
            m_command.CommandText = "IF NOT EXISTS (SELECT * FROM sys.objects WHERE object_id = OBJECT_ID(N'[dbo].[tblClientSetting]') AND type in (N'U')) CREATE TABLE [dbo].[tblClientSetting]( [iId] [int] IDENTITY(1,1) NOT NULL,  [iLanguage] [nchar](10) NOT NULL,  [iShowIconWindow] [smallint] NOT NULL,  [iTimeAdjustMode] [smallint] NOT NULL,  [iLogMode] [smallint] NOT NULL,  [iShowRow] [int] NOT NULL,  [iVolume] [int] NOT NULL,  [iNotSaveAlarmHour] [int] NOT NULL,  [bAlarmingNewRecord] [bit] NOT NULL,  [bDecodeFsk] [bit] NOT NULL,  [bAutoRun] [bit] NOT NULL,  [bDefaultGoldwave] [bit] NOT NULL,  [iblinklongsec] [smallint] NOT NULL,  [iIconwindonHeight] [int] NOT NULL,  [iIconwindonWidth] [int] NOT NULL,  [iIconwindonMode] [int] NOT NULL,  [iCallCenterMaxDiffer] [smallint] NOT NULL,  [bShowInactiveCards] [bit] NOT NULL,  [strCallInfoTable] [nvarchar](50) NOT NULL,  [strShowingElement] [nvarchar](255) NOT NULL,  [strColumnsWidth] [nvarchar](255) NULL,  [strIconWindowElement] [nvarchar](255) NULL,  [strMdiElement] [nvarchar](255) NULL,  [strFont] [nvarchar](255) NULL,  [strCartables] [ntext] NULL, [bTopmostIconWindow] [bit] NOT NULL,  [chAdvanced] [ntext] NULL, [iUserId] [int] NOT NULL  ) ON [PRIMARY]"
            m_command.ExecuteNonQuery()
        Catch ex As Exception
            sError = ex.Message
        End Try
    End Sub
    ''' <summary>
    ''' Stores iUserId on the instance first, because Insert and Update put Me.iUserId into their
    ''' SQL text.
    ''' </summary>
    Public Function Save(ByVal iUserId As Integer, ByRef sError As String) As Boolean
        Try
            Me.iUserId = iUserId
            ' iId is above 0 once Load has read an existing row or Insert has added one. A fresh
            ' instance takes the Insert path.
            If iId > 0 Then
                Return Update(sError)
            Else
                Return Insert(sError)
            End If
        Catch ex As Exception
            sError = ex.Message
            Return False
        End Try
    End Function
    Private Function Insert(ByRef sError As String) As Boolean
        Try
            m_connecion = m_sql.SimpleConnectToDB(m_connecion)
            m_command.Connection = m_connecion
            m_command.Parameters.Clear()
            ' Numeric and Boolean fields are joined into the SQL as literals, and string fields go
            ' in as parameters. For example, bDecodeFsk = True becomes ",1", and iblinklongsec =
            ' 180 becomes ",180".
            m_command.CommandText = " INSERT INTO [tblClientSetting] " & _
 " ([iLanguage] " & _
 " ,[iShowIconWindow] " & _
 " ,[iTimeAdjustMode] " & _
 " ,[iLogMode] " & _
 " ,[iShowRow] " & _
 " ,[iVolume] " & _
 " ,[iNotSaveAlarmHour] " & _
 " ,[bAlarmingNewRecord] " & _
 " ,[bDecodeFsk] " & _
 " ,[bAutoRun] " & _
 " ,[bDefaultGoldwave] " & _
 " ,[iblinklongsec] " & _
 " ,[iIconwindonHeight] " & _
 " ,[iIconwindonWidth] " & _
 " ,[iIconwindonMode] " & _
 " ,[iCallCenterMaxDiffer] " & _
 " ,[bShowInactiveCards] " & _
 " ,[strCallInfoTable] " & _
 " ,[strShowingElement] " & _
 " ,[strColumnsWidth] " & _
 " ,[strIconWindowElement] " & _
 " ,[strMdiElement] " & _
 " ,[strFont] " & _
 " ,[strCartables] " & _
 " ,[bTopmostIconWindow] " & _
 " ,[chAdvanced] " & _
 " ,[iUserId]) " & _
 " VALUES( " & _
 " @iLanguage " & _
 " ," & iShowIconWindow.ToString _
 & " ," & iTimeAdjustMode.ToString _
 & " ," & iLogMode.ToString _
 & " ," & iShowRow.ToString _
 & " ," & iVolume.ToString _
 & " ," & iNotSaveAlarmHour.ToString _
 & " ," & IIf(bAlarmingNewRecord = True, "1", "0") & _
 " ," & IIf(bDecodeFsk = True, "1", "0") & _
 " ," & IIf(bAutoRun = True, "1", "0") & _
 " ," & IIf(bDefaultGoldwave = True, "1", "0") & _
 " ," & iblinklongsec.ToString _
 & " ," & iIconwindonHeight.ToString _
 & " ," & iIconwindonWidth.ToString _
 & " ," & iIconwindonMode.ToString _
 & " ," & iCallCenterMaxDiffer.ToString _
 & " ," & IIf(bShowInactiveCards <> 0, "1", "0") & _
 " ,@strCallInfoTable " & _
 " ,@strShowingElement " & _
 " ,@strColumnsWidth " & _
 " ,@strIconWindowElement " & _
 " ,@strMdiElement " & _
 " ,@strFont " & _
 " ,@strCartables " & _
 " ," & IIf(bTopmostIconWindow = True, "1", "0") & _
 " ,@chAdvanced " & _
 " ," & iUserId.ToString _
 & ") "
            ' If(x, "") turns Nothing into an empty string. With a Nothing value, AddWithValue
            ' would leave the parameter without a value and the command would fail, and the NOT
            ' NULL string columns receive '' instead.
            m_command.Parameters.AddWithValue("@iLanguage", If(iLanguage, ""))
            m_command.Parameters.AddWithValue("@strCallInfoTable", If(strCallInfoTable, ""))
            m_command.Parameters.AddWithValue("@strShowingElement", If(strShowingElement, ""))
            m_command.Parameters.AddWithValue("@strColumnsWidth", If(strColumnsWidth, ""))
            m_command.Parameters.AddWithValue("@strIconWindowElement", If(strIconWindowElement, ""))
            m_command.Parameters.AddWithValue("@strMdiElement", If(strMdiElement, ""))
            m_command.Parameters.AddWithValue("@strFont", If(strFont, ""))
            m_command.Parameters.AddWithValue("@strCartables", If(strCartables, ""))
            ' An empty chAdvanced becomes DBNull.Value, so the column stores NULL rather than an
            ' empty ntext.
            m_command.Parameters.AddWithValue("@chAdvanced", IIf(chAdvanced.Length > 0, chAdvanced, DBNull.Value))
            m_command.ExecuteNonQuery()
            ' The new row's iId is read back, so the next Save on this instance updates it.
            m_command.CommandText = "Select MAX(iId) as m FROM [tblClientSetting]"
            ' ExecuteScalar returns an Object, which is converted implicitly to Integer when it is
            ' assigned to iId.
            iId = m_command.ExecuteScalar
            Return True
        Catch ex As Exception
            sError = ex.Message
            Return False
        End Try
    End Function
    ''' <summary>
    ''' The WHERE clause matches on iUserId, not iId, so every row of this user is rewritten. The
    ''' method returns True even when no row matched, because the affected-row count is not checked.
    ''' </summary>
    Private Function Update(ByRef sError As String) As Boolean
        Try
            m_connecion = m_sql.SimpleConnectToDB(m_connecion)
            m_command.Connection = m_connecion
            m_command.Parameters.Clear()
            ' Builds the SQL text the same way as Insert: literals for numbers and bits, and
            ' parameters for strings.
            m_command.CommandText = " UPDATE [tblClientSetting]" & _
 " SET [iLanguage] = @iLanguage" & _
 " ,[iShowIconWindow] = " & iShowIconWindow.ToString _
 & " ,[iTimeAdjustMode] = " & iTimeAdjustMode.ToString _
 & " ,[iLogMode] = " & iLogMode.ToString _
 & " ,[iShowRow] = " & iShowRow.ToString _
 & " ,[iVolume] = " & iVolume.ToString _
 & " ,[iNotSaveAlarmHour] = " & iNotSaveAlarmHour.ToString _
 & " ,[bAlarmingNewRecord] = " & IIf(bAlarmingNewRecord = True, "1", "0") & _
 " ,[bDecodeFsk] = " & IIf(bDecodeFsk = True, "1", "0") & _
 " ,[bAutoRun] = " & IIf(bAutoRun = True, "1", "0") & _
 " ,[bDefaultGoldwave] = " & IIf(bDefaultGoldwave = True, "1", "0") & _
 " ,[iblinklongsec] = " & iblinklongsec.ToString _
 & " ,[iIconwindonHeight] = " & iIconwindonHeight.ToString _
 & " ,[iIconwindonWidth] = " & iIconwindonWidth.ToString _
 & " ,[iIconwindonMode] = " & iIconwindonMode.ToString _
 & " ,[iCallCenterMaxDiffer] = " & iCallCenterMaxDiffer.ToString _
 & " ,[bShowInactiveCards] = " & IIf(bShowInactiveCards <> 0, "1", "0") & _
 " ,[strCallInfoTable] = @strCallInfoTable" & _
 " ,[strShowingElement] = @strShowingElement" & _
 " ,[strColumnsWidth] = @strColumnsWidth" & _
 " ,[strIconWindowElement] = @strIconWindowElement" & _
 " ,[strMdiElement] = @strMdiElement" & _
 " ,[strFont] = @strFont" & _
 " ,[strCartables] = @strCartables" & _
 " ,[bTopmostIconWindow] =" & IIf(bTopmostIconWindow = True, "1", "0") & _
 " ,[chAdvanced] = @chAdvanced" & _
 " ,[iUserId] = " & iUserId.ToString _
 & " Where [iUserId] = " & iUserId.ToString
            m_command.Parameters.AddWithValue("@iLanguage", If(iLanguage, ""))
            m_command.Parameters.AddWithValue("@strCallInfoTable", If(strCallInfoTable, ""))
            m_command.Parameters.AddWithValue("@strShowingElement", If(strShowingElement, ""))
            m_command.Parameters.AddWithValue("@strColumnsWidth", If(strColumnsWidth, ""))
            m_command.Parameters.AddWithValue("@strIconWindowElement", If(strIconWindowElement, ""))
            m_command.Parameters.AddWithValue("@strMdiElement", If(strMdiElement, ""))
            m_command.Parameters.AddWithValue("@strFont", If(strFont, ""))
            m_command.Parameters.AddWithValue("@strCartables", If(strCartables, ""))
            ' Uses the same empty-to-NULL rule as Insert, so chAdvanced round-trips as "" and
            ' NULL.
            m_command.Parameters.AddWithValue("@chAdvanced", IIf(chAdvanced.Length > 0, chAdvanced, DBNull.Value))

            m_command.ExecuteNonQuery()
            Return True
        Catch ex As Exception
            sError = ex.Message
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Trace for a new user 5: CheckTable creates the table if needed, and the SELECT finds no row.
    ''' Default runs, and Save(5) takes the Insert path because iId is 0. Insert reads back the new
    ''' iId, so a later Save on this instance updates. The result is Save's result. A message left
    ''' in sError by CheckTable is not cleared, even when the rest succeeds.
    ''' </summary>
    Public Function Load(ByVal iUserId As Integer, ByRef sError As String) As Boolean
        Try
            Me.iUserId = iUserId
            ' The CheckTable result is not checked; if table creation fails, the SELECT below
            ' fails as well and overwrites sError.
            CheckTable(sError)
            m_connecion = m_sql.SimpleConnectToDB(m_connecion)
            m_command.Connection = m_connecion
            m_command.CommandText = " SELECT [iId] " & _
   " ,[iLanguage] " & _
   " ,[iShowIconWindow] " & _
   " ,[iTimeAdjustMode] " & _
   " ,[iLogMode] " & _
   " ,[iShowRow] " & _
   " ,[iVolume] " & _
   " ,[iNotSaveAlarmHour] " & _
   " ,[bAlarmingNewRecord] " & _
   " ,[bDecodeFsk] " & _
   " ,[bAutoRun] " & _
   " ,[bDefaultGoldwave] " & _
   " ,[iblinklongsec] " & _
   " ,[iIconwindonHeight] " & _
   " ,[iIconwindonWidth] " & _
   " ,[iIconwindonMode] " & _
   " ,[iCallCenterMaxDiffer] " & _
   " ,[bShowInactiveCards] " & _
   " ,[strCallInfoTable] " & _
   " ,[strShowingElement] " & _
   " ,[strColumnsWidth] " & _
   " ,[strIconWindowElement] " & _
   " ,[strMdiElement] " & _
   " ,[strFont] " & _
   " ,[strCartables] " & _
   " ,[bTopmostIconWindow] " & _
   " ,[chAdvanced] " & _
   " ,[iUserId] " & _
   " FROM [tblClientSetting]" & _
   " Where iUserId = " & iUserId.ToString
            ' The adapter runs the shared m_command on the shared connection. A new DataTable is
            ' created on each call so rows from an earlier Load do not build up in it.
            da.SelectCommand = m_command
            tb = New DataTable()
            da.Fill(tb)
            ' First load for this user. Default() plus Save inserts a row because iId is still 0,
            ' and Insert reads the new iId back.
            If tb.Rows.Count = 0 Then
                [Default]()
                Return Save(iUserId, sError)
            ElseIf tb.Rows.Count > 0 Then
                ' Only the first row is read if the user has several. The Object values are
                ' converted implicitly to each field's type.
                iId = tb.Rows(0)("iId")
                iLanguage = tb.Rows(0)("iLanguage")
                iShowIconWindow = tb.Rows(0)("iShowIconWindow")
                iTimeAdjustMode = tb.Rows(0)("iTimeAdjustMode")
                iLogMode = tb.Rows(0)("iLogMode")
                iShowRow = tb.Rows(0)("iShowRow")
                iVolume = tb.Rows(0)("iVolume")
                iNotSaveAlarmHour = tb.Rows(0)("iNotSaveAlarmHour")
                bAlarmingNewRecord = tb.Rows(0)("bAlarmingNewRecord")
                bDecodeFsk = tb.Rows(0)("bDecodeFsk")
                bAutoRun = tb.Rows(0)("bAutoRun")
                bDefaultGoldwave = tb.Rows(0)("bDefaultGoldwave")
                iblinklongsec = tb.Rows(0)("iblinklongsec")
                iIconwindonHeight = tb.Rows(0)("iIconwindonHeight")
                iIconwindonWidth = tb.Rows(0)("iIconwindonWidth")
                iIconwindonMode = tb.Rows(0)("iIconwindonMode")
                iCallCenterMaxDiffer = tb.Rows(0)("iCallCenterMaxDiffer")
                ' Boolean True from the bit column is converted to the Short -1 here, and False to
                ' 0.
                bShowInactiveCards = tb.Rows(0)("bShowInactiveCards")
                ' strCallInfoTable and strShowingElement are NOT NULL, so they are read directly.
                ' Each nullable column below is checked with IsDBNull and becomes "" when NULL.
                strCallInfoTable = tb.Rows(0)("strCallInfoTable")
                strShowingElement = tb.Rows(0)("strShowingElement")
                If IsDBNull(tb.Rows(0)("strColumnsWidth")) Then
                    strColumnsWidth = ""
                Else
                    strColumnsWidth = tb.Rows(0)("strColumnsWidth")
                End If

                If IsDBNull(tb.Rows(0)("strIconWindowElement")) Then
                    strIconWindowElement = ""
                Else
                    strIconWindowElement = tb.Rows(0)("strIconWindowElement")
                End If
                If IsDBNull(tb.Rows(0)("strMdiElement")) Then
                    strMdiElement = ""
                Else
                    strMdiElement = tb.Rows(0)("strMdiElement")
                End If
                If IsDBNull(tb.Rows(0)("strColumnsWidth")) Then
                    strColumnsWidth = ""
                Else
                    strColumnsWidth = tb.Rows(0)("strColumnsWidth")
                End If

                If IsDBNull(tb.Rows(0)("strFont")) Then
                    strFont = ""
                Else
                    strFont = tb.Rows(0)("strFont")
                End If
                bTopmostIconWindow = tb.Rows(0)("bTopmostIconWindow")
                If IsDBNull(tb.Rows(0)("chAdvanced")) Then
                    chAdvanced = ""
                Else
                    chAdvanced = tb.Rows(0)("chAdvanced")
                End If
                If IsDBNull(tb.Rows(0)("strCartables")) Then
                    strCartables = ""
                Else
                    strCartables = tb.Rows(0)("strCartables")
                End If
                ' The value equals the filter value used in the SELECT, because the query matched
                ' on it.
                Me.iUserId = tb.Rows(0)("iUserId")
                Return True
            End If
        Catch ex As Exception
            sError = ex.Message
            Return False
        End Try
    End Function
End Class
