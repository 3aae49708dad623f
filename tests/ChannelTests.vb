''' <summary>
''' Tests clsChannel's alarm report and its rename and comment updates on the recorder tree that
''' AddRecorder seeds. AddCall writes the same number into both the Persian and the Gregorian
''' save-time columns, so alarms can be checked from a single value.
''' </summary>
Public Class ChannelTests
    Inherits TestDb

    Private Shared Sub AddCall(ByVal id As String, ByVal channel As Integer, ByVal saved As Long, ByVal duration As Integer)
        Exec("INSERT INTO OfflineCallInfo (CallID, ChannelID, PersianStartSaveDateTime, GregorianStartSaveDateTime, Duration) VALUES (@p0, @p1, @p2, @p2, @p3)", id, channel, saved, duration)
    End Sub

    <Fact>
    Public Sub AlarmsGiveEachChannelsLastSaveAndTotalDuration()
        AddRecorder()
        AddCall("a", 1, 14030101120000, 10)
        AddCall("b", 1, 14030102133005, 20)
        AddCall("c", 2, 14021229080000, 5)
        Dim alarms As DataTable = clsChannel.GetAlarms()
        ' For channel 1, the later save 14030102133005 is shown as 1403/01/02   13:30:05. Its
        ' durations 10 and 20 sum to 30.
        Assert.Equal({"1|Reception|1403/01/02   13:30:05|30", "2|Sales|1402/12/29   08:00:00|5"},
                     alarms.Rows.Cast(Of DataRow).Select(Function(r) String.Join("|", r.ItemArray)))
        Assert.Equal("", clsChannel.GetTopAlarms())
        ' Once OfflineCallInfo is dropped, both alarm queries return Nothing instead of throwing.
        Exec("DROP TABLE OfflineCallInfo")
        Assert.Null(clsChannel.GetTopAlarms())
        Assert.Null(clsChannel.GetAlarms())
    End Sub

    <Fact>
    Public Sub ChannelsAreRenamedByNameOrId()
        AddRecorder()
        Assert.True(clsChannel.Rename("Reception", "Front desk"))
        Assert.True(clsChannel.Rename(2, "Shop"))
        Assert.True(clsChannel.SetComment("Shop", "Store", "open late"))
        Dim rows As DataTable = Table("SELECT Name, chComment FROM OfflineChannel ORDER BY ChannelID")
        Assert.Equal({"Front desk", "Store", "open late"}, {rows.Rows(0)(0), rows.Rows(1)(0), rows.Rows(1)(1)}.Select(Function(v) v.ToString))
    End Sub

    <Fact>
    Public Sub ATakenNameShowsAMessageAndAnEmptyNameIsRefused()
        AddRecorder()
        Dim result As Boolean = True
        ' Renaming to a name another channel already holds shows one box and returns False. The
        ' final count confirms that Reception was left unchanged.
        Assert.Equal(1, Answer(DialogResult.OK, Sub() result = clsChannel.Rename("Reception", "Sales")))
        Assert.False(result)
        Assert.Equal(1, Answer(DialogResult.OK, Sub() result = clsChannel.SetComment("Reception", "Sales", "")))
        Assert.False(result)
        ' An empty new name is refused without a box, whether the channel is given by name or by
        ' id.
        Assert.False(clsChannel.Rename("Reception", ""))
        Assert.False(clsChannel.Rename(1, ""))
        Assert.Equal(1L, CLng(Scalar("SELECT COUNT(*) FROM OfflineChannel WHERE Name = @p0", "Reception")))
    End Sub
End Class
