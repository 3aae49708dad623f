Public Class ArchiveServerHelperTests
    Inherits TestDb

    Private ReadOnly helper As New clsArchiveServerHelper

    <Fact>
    Public Sub CheckTablesTellsWhetherOfflineCallInfoExists()
        Assert.True(helper.CheckTables())
        Exec("DROP TABLE OfflineCallInfo")
        Assert.False(helper.CheckTables())
    End Sub

    <Fact>
    Public Sub SchedulesAreAddedUpdatedAndDeleted()
        Assert.Equal(1, helper.AddScheduler(2, "08:00", "17:00", "3", "night", 5))
        Dim id As String = Scalar("SELECT iId FROM OfflineServiceScheduler WHERE chDes = @p0", "night").ToString
        Assert.Equal(1, helper.UpdateScheduler(id, "09:00", "18:00", "4", "day", 6))
        Dim row As DataRow = Table("SELECT * FROM OfflineServiceScheduler").Rows(0)
        ' iServiceId is still 2 after the update because UpdateScheduler takes no service id, only
        ' the times, weekday, description and editor.
        Assert.Equal({"2", "09:00", "18:00", "4", "day", "6"}, {row("iServiceId"), row("chStartTime"), row("chStopTime"), row("iWeekDay"), row("chDes"), row("iEditorUserId")}.Select(Function(v) v.ToString))
        ' A weekday that is not a number makes AddScheduler give -1 instead of throwing.
        Assert.Equal(-1, helper.AddScheduler(1, "01:00", "02:00", "x", "bad", 5))
        Assert.True(helper.DelScheduler(id))
        Assert.Equal(0, Table("SELECT * FROM OfflineServiceScheduler").Rows.Count)
    End Sub

    <Fact>
    Public Sub TimeShiftIsTheGapOfTheLatestPair()
        Assert.Equal(180, helper.GetLastTimeShifting())
        Assert.True(helper.SetCCtimeShift("10:00:00", "10:05:00"))
        Assert.True(helper.SetCCtimeShift("12:00:30", "12:00:00"))
        ' 30 is the gap between 12:00:30 and 12:00:00 from the later call, so the first call's
        ' pair, 300 seconds apart, no longer counts.
        Assert.Equal(30, helper.GetLastTimeShifting())
    End Sub

    <Fact>
    Public Sub CardActivityIsSetByServerNameAndCardNumber()
        AddRecorder()
        Assert.True(helper.SetCardActivity("Recorder 1", "1", False))
        Assert.Equal(0L, CLng(Scalar("SELECT iActive FROM OfflineCard WHERE CardID = 1")))
        Assert.False(helper.SetCardActivity("No such server", "1", True))
        Assert.False(helper.SetCardActivity("Recorder 1", "9", True))
        Assert.Equal(-1, helper.GetRecordServerId("No such server"))
        Assert.Equal(-1, helper.GetCardId("9", 1))
        ' Checked again to show that the failed calls, both asking for True, left the card
        ' inactive.
        Assert.Equal(0L, CLng(Scalar("SELECT iActive FROM OfflineCard WHERE CardID = 1")))
    End Sub

    <Fact>
    Public Sub LoginServerConnectionStringIsStored()
        Assert.Equal("", helper.SetNorvivexLoginClientConnectionString("Data Source=login"))
        Assert.Equal("Data Source=login", helper.GetNorvivexLoginClientConnectionString())
    End Sub

    <Fact>
    Public Sub DecoderAutoAdjustIsStored()
        Assert.True(helper.GetCCDecoderEnableAutoAdjust())
        Assert.True(helper.SetCCDecoderEnableAutoAdjust(False))
        Assert.False(helper.GetCCDecoderEnableAutoAdjust())
        Assert.True(helper.SetCCDecoderEnableAutoAdjust(True))
        Assert.True(helper.GetCCDecoderEnableAutoAdjust())
    End Sub

    <Fact>
    Public Sub TimeAdjustFlagsAreStored()
        Assert.True(helper.SetTA(True, False))
        Assert.Equal(New Boolean() {True, False}, helper.GetTA())
        Assert.True(helper.SetTA(False, True))
        Assert.Equal(New Boolean() {False, True}, helper.GetTA())
    End Sub

    <Fact>
    Public Sub ChannelEditsAreSavedThroughTheAdapter()
        AddRecorder()
        helper.GetTable("OfflineChannel", enmSettingTableType.OfflineChannel)
        Dim rows As DataRowCollection = helper.dtOfflineChannel.Tables(0).Rows
        Assert.Equal(2, rows.Count)
        rows(0)("Name") = "Front desk"
        rows(1).Delete()
        ' The values follow the column order of the table as GetTable loaded it, with Nothing in
        ' the first column.
        helper.dtOfflineChannel.Tables(0).Rows.Add(Nothing, 1, 1, 3, "Support")
        helper.daOfflineChannel.Update(helper.dtOfflineChannel)
        helper.GetTable("OfflineChannel", enmSettingTableType.OfflineChannel, "order by ChannelNum")
        Assert.Equal({"Front desk", "Support"}, helper.dtOfflineChannel.Tables(0).Rows.Cast(Of DataRow).Select(Function(r) r("Name").ToString))
    End Sub

    <Fact>
    Public Sub ScheduleEditsAreSavedThroughTheAdapter()
        helper.AddScheduler(1, "08:00", "17:00", "1", "first", 5)
        helper.AddScheduler(1, "09:00", "18:00", "2", "second", 5)
        ' Each pass loads service 1's rows, appends "+" to the first, deletes the last and adds
        ' one. The first pass leaves first+ and added; the second turns that into first++ and
        ' replaces added with a new added row, which the final check expects.
        For Each type As enmSettingTableType In {enmSettingTableType.OfflineServiceScheduler_Archive, enmSettingTableType.OfflineServiceScheduler_Offline}
            helper.GetTable("OfflineServiceScheduler", type, "where iServiceId = 1")
            Dim rows As DataRowCollection = helper.dtOfflineServiceScheduler.Tables(0).Rows
            rows(0)("chDes") = rows(0)("chDes").ToString & "+"
            rows(rows.Count - 1).Delete()
            helper.dtOfflineServiceScheduler.Tables(0).Rows.Add(Nothing, 1, "10:00", "11:00", 3, True, 5, "", 5, "", "added")
            helper.daOfflineServiceScheduler.Update(helper.dtOfflineServiceScheduler)
        Next
        helper.GetTable("OfflineServiceScheduler", enmSettingTableType.OfflineServiceScheduler_Archive, "order by iId")
        Assert.Equal({"first++", "added"}, helper.dtOfflineServiceScheduler.Tables(0).Rows.Cast(Of DataRow).Select(Function(r) r("chDes").ToString))
    End Sub

    <Fact>
    Public Sub DropMorgueDropsATableOrGivesTheError()
        Assert.Equal("", helper.DropMorgue("tblPlayLog"))
        Assert.Equal(0, Table("SELECT name FROM sysObjects WHERE name = 'tblPlayLog'").Rows.Count)
        ' Dropping a table that is already gone returns an error text naming the table instead of
        ' throwing.
        Assert.Contains("tblPlayLog", helper.DropMorgue("tblPlayLog"))
    End Sub
End Class
