''' <summary>
''' Exercises COfflineTables. It loads the recorder tree into a DataSet, renames channels with a
''' duplicate-name check, and switches a card's activity flag.
''' </summary>
Public Class OfflineTablesTests
    Inherits TestDb

    Private ReadOnly tables As New COfflineTables(ConnectionString) With {.m_user = New clsSecurityManager}

    <Fact>
    Public Sub FillDsLoadsTheRecorderTreeOfActiveServers()
        AddRecorder()
        ' The server with IsActive 2, and its card and channel, must be left out of the loaded
        ' tree.
        Exec("INSERT INTO OfflineRecordServers (ServerName, IsActive) VALUES (@p0, 2)", "Removed")
        Exec("INSERT INTO OfflineCard (RecordServerID, CardNum, Name, iActive) VALUES (2, 1, @p0, 1)", "Old card")
        Exec("INSERT INTO OfflineChannel (RecordServerID, CardID, ChannelNum, Name) VALUES (2, 2, 1, @p0)", "Old channel")
        Dim ds As New DataSet
        Assert.Equal("", tables.FillDs(ds, 1))
        ' A second FillDs into the same DataSet still yields one row per item, so reloading does
        ' not append duplicates.
        Assert.Equal("", tables.FillDs(ds, 1))
        Assert.Equal({"Recorder 1"}, ds.Tables("OfflineRecordServers").Rows.Cast(Of DataRow).Select(Function(r) r("ServerName").ToString))
        Assert.Equal({"Card 1"}, ds.Tables("OfflineCard").Rows.Cast(Of DataRow).Select(Function(r) r("Name").ToString))
        Assert.Equal({"Reception", "Sales"}, ds.Tables("OfflineChannel").Rows.Cast(Of DataRow).Select(Function(r) r("Name").ToString))
    End Sub

    <Fact>
    Public Sub ChannelNameAndCommentAreUpdatedUnlessTheNameIsTaken()
        AddRecorder()
        Assert.Equal("", tables.UpdateOfflineChannels(1, "Front desk", "ground floor"))
        ' A name another channel holds yields "DUP" and changes nothing. Without a comment
        ' argument, channel 2 keeps an empty chComment.
        Assert.Equal("DUP", tables.UpdateOfflineChannels(2, "Front desk"))
        Assert.Equal("", tables.UpdateOfflineChannels(2, "Shop"))
        Dim rows As DataTable = Table("SELECT Name, chComment FROM OfflineChannel ORDER BY ChannelID")
        Assert.Equal({"Front desk", "ground floor", "Shop", ""}, {rows.Rows(0)(0), rows.Rows(0)(1), rows.Rows(1)(0), rows.Rows(1)(1)}.Select(Function(v) v.ToString))
    End Sub

    <Fact>
    Public Sub CardActivityIsUpdated()
        AddRecorder()
        ' The string "0" is stored as 0 in iActive.
        Assert.True(tables.UpdateOfflineCardActivity(1, "0"))
        Assert.Equal(0L, CLng(Scalar("SELECT iActive FROM OfflineCard WHERE CardID = 1")))
    End Sub
End Class
