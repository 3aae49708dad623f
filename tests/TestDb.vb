' Test helpers: each test starts on a fresh stand-in database (the base class drops every table and
' runs the library's script), plain SQL with parameters, and answers to the library's message boxes.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

Public MustInherit Class TestDb
    Public Shared ReadOnly ConnectionString As String = "Data Source=127.0.0.1," &
        If(Environment.GetEnvironmentVariable("SQLSERVER_STANDIN_PORT"), "14330") & ";User ID=sa;Password=x"

    Protected Sub New()
        clsSQLConnection.sConnectionString = ConnectionString
        For Each row As DataRow In Table("SELECT name FROM sysObjects WHERE xtype = 'U'").Rows
            Exec("DROP TABLE [" & row(0).ToString & "]")
        Next
        Exec(IO.File.ReadAllText(IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "CreateDatabase.sql")))
    End Sub

    ''' <summary>Server 1 "Recorder 1" with card 1 (CardNum 1) and channels 1 "Reception" and 2 "Sales".</summary>
    Public Shared Sub AddRecorder()
        Exec("INSERT INTO OfflineRecordServers (ServerName, IsActive) VALUES (@p0, 1)", "Recorder 1")
        Exec("INSERT INTO OfflineCard (RecordServerID, CardNum, Name, iActive) VALUES (1, 1, @p0, 1)", "Card 1")
        Exec("INSERT INTO OfflineChannel (RecordServerID, CardID, ChannelNum, Name, FaxDetection, FaxDecoding) VALUES (1, 1, 1, @p0, 0, 0)", "Reception")
        Exec("INSERT INTO OfflineChannel (RecordServerID, CardID, ChannelNum, Name, FaxDetection, FaxDecoding) VALUES (1, 1, 2, @p0, 0, 0)", "Sales")
    End Sub

    Private Shared Function Run(Of T)(ByVal sql As String, ByVal values As Object(), ByVal work As Func(Of SqlCommand, T)) As T
        Using con As New SqlConnection(ConnectionString), cmd As New SqlCommand(sql, con)
            For i As Integer = 0 To values.Length - 1
                cmd.Parameters.AddWithValue("@p" & i, values(i))
            Next
            con.Open()
            Return work(cmd)
        End Using
    End Function

    Public Shared Function Exec(ByVal sql As String, ByVal ParamArray values As Object()) As Integer
        Return Run(sql, values, Function(cmd) cmd.ExecuteNonQuery())
    End Function

    Public Shared Function Scalar(ByVal sql As String, ByVal ParamArray values As Object()) As Object
        Return Run(sql, values, Function(cmd) cmd.ExecuteScalar())
    End Function

    Public Shared Function Table(ByVal sql As String, ByVal ParamArray values As Object()) As DataTable
        Return Run(sql, values, Function(cmd)
                                    Dim result As New DataTable
                                    Call New SqlDataAdapter(cmd).Fill(result)
                                    Return result
                                End Function)
    End Function

    ''' <summary>
    ''' Runs the action, answering each message box that it shows as a person would, and returns
    ''' how many boxes it showed. The answer comes from a timer on this thread, which ticks in the
    ''' box's own message loop (a second thread that touches the forms races Mono's WinForms).
    ''' </summary>
    Public Shared Function Answer(ByVal result As DialogResult, ByVal action As Action) As Integer
        Dim answered As New HashSet(Of Form)
        Using timer As New Timer With {.Interval = 50}
            AddHandler timer.Tick, Sub()
                                       For Each box As Form In Application.OpenForms.Cast(Of Form).ToList()
                                           If box.Visible AndAlso answered.Add(box) Then box.DialogResult = result
                                       Next
                                   End Sub
            timer.Start()
            action()
        End Using
        Return answered.Count
    End Function
End Class
