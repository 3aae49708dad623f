''' <summary>
''' Exercises clsOfflineCallInfo column updates, clsPlayedLog's play log and clsRecorderServers'
''' save-mode switching against the OfflineCallInfo, tblPlayLog and OfflineChannel tables. Each test
''' seeds rows, makes the call, then checks the stored columns.
''' </summary>
Public Class CallInfoAndPlayLogTests
    Inherits TestDb

    <Fact>
    Public Sub FieldsAreSetByCallIdOrFilterAndReadBack()
        Exec("INSERT INTO OfflineCallInfo (CallID, ChannelID, Comment) VALUES ('a', 1, ''), ('b', 2, ''), ('c', 2, '')")
        Dim info As New clsOfflineCallInfo
        Assert.True(info.SetFiled("a", clsOfflineCallInfo.ColumnName.Comment, "urgent", True))
        ' The call id and the filter are combined, so only row b is changed. Row a is on ChannelID
        ' 1, so the next call matches no row and returns False.
        Assert.True(info.SetFiled("b", clsOfflineCallInfo.ColumnName.Played, "1", False, "ChannelID = 2"))
        Assert.False(info.SetFiled("a", clsOfflineCallInfo.ColumnName.Played, "1", False, "ChannelID = 2"))
        ' The overload without a call id updates every row the filter selects, here b and c.
        Assert.True(info.SetFiled(clsOfflineCallInfo.ColumnName.IsDeleted, "1", False, "ChannelID = 2"))
        Dim db As New DataTable
        Assert.True(info.GetData(db, "SELECT CallID, Comment, Played, IsDeleted FROM OfflineCallInfo ORDER BY CallID"))
        ' Columns never written are DBNull and join as empty text, so a shows empty Played and
        ' IsDeleted.
        Assert.Equal({"a|urgent||", "b||True|True", "c|||True"}, db.Rows.Cast(Of DataRow).Select(Function(r) String.Join("|", r.ItemArray)))
    End Sub

    <Fact>
    Public Sub PlayIsLoggedAndTheCallMarkedPlayed()
        Exec("INSERT INTO [user] (NickName) VALUES (@p0)", "Sara K")
        Exec("INSERT INTO OfflineCallInfo (CallID, Played) VALUES ('a', 0)")
        Dim log As New clsPlayedLog
        Assert.True(log.AddLog(1, "a", True, clsPlayedLog.CallInfoActionType.Play))
        Dim row As DataRow = Table("SELECT * FROM tblPlayLog").Rows(0)
        ' The stored user name is the nickname with its space removed, and the Play action is
        ' stored as iType 0.
        Assert.Equal({"1", "a", "SaraK", "True", "0"}, {row("iUserId"), row("CallId"), row("chUserName"), row("bProfPlay"), row("iType")}.Select(Function(v) v.ToString))
        Assert.True(CBool(Scalar("SELECT Played FROM OfflineCallInfo")))
        ' GetSystemNames ends each name with a tilde.
        Assert.Equal(row("chSystemUserName").ToString & "~", log.GetSystemNames())
    End Sub

    <Fact>
    Public Sub ChannelsSaveModeIsChangedByServerOrCard()
        AddRecorder()
        Exec("INSERT INTO OfflineCard (RecordServerID, CardNum, Name) VALUES (1, 2, 'Card 2')")
        Exec("INSERT INTO OfflineChannel (RecordServerID, CardID, ChannelNum, Name) VALUES (1, 2, 1, 'Other')")
        Dim servers As New clsRecorderServers
        ' Without a card argument, every channel of the server gets SaveMode 1. With card "2" and
        ' state "0", only that card's channel changes, which gives 1, 1, 0. An empty string means
        ' success.
        Assert.Equal("", servers.ChangeState("Recorder 1", "1"))
        Assert.Equal("", servers.ChangeState("Recorder 1", "2", "0"))
        Assert.Equal({"1", "1", "0"}, Table("SELECT SaveMode FROM OfflineChannel ORDER BY ChannelID").Rows.Cast(Of DataRow).Select(Function(r) r(0).ToString))
    End Sub
End Class
