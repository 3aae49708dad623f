''' <summary>
''' Tests clsSecurityCartabls end to end. It covers blacklist rows in OfflineBlackList and folder
''' records with colours and per-user read rights. It also covers deleting a folder, which clears
''' its blacklist rows and call membership, and putting a call into folders with a log entry.
''' Membership is a pipe-delimited id list held in OfflineCallInfo.SecurityCartablID.
''' </summary>
Public Class SecurityCartablsTests
    Inherits TestDb

    Private ReadOnly folders As New clsSecurityCartabls
    Private ReadOnly user As New clsSecurityManager

    <Fact>
    Public Sub BlacklistEntriesAreAddedUpdatedAndRemoved()
        ' A pool of its own with two connections: GetDTMFDetections keeps one, and each blacklist
        ' call must give the other back, or the next call cannot connect.
        clsSQLConnection.sConnectionString = ConnectionString & ";Max Pool Size=2;Connect Timeout=2;Application Name=blacklist"
        Assert.True(folders.AddInBL(3, "0912", "spam", 80, 7))
        Assert.True(folders.AddInBL(4, "0913", "other", 60, 7))
        Dim tb As New DataTable
        ' Only the entry for folder 3 comes back. The phone column carries a Persian header, and
        ' iId identifies the row for the later calls.
        Assert.True(folders.GetDTMFDetections(tb, 3))
        Assert.Equal(1, tb.Rows.Count)
        Assert.Equal("0912", tb.Rows(0)("شماره تلفن").ToString)
        Dim id As Integer = CInt(tb.Rows(0)("iId"))
        ' The user id is passed as a string and stored as 8 in iUserId.
        Assert.True(folders.UpdateInBL(id, "0999", "changed", 90, "8"))
        Dim row As DataRow = Table("SELECT * FROM OfflineBlackList WHERE iId = @p0", id).Rows(0)
        Assert.Equal({"0999", "changed", "90", "8"}, {row("chNum"), row("chDes"), row("iPercent"), row("iUserId")}.Select(Function(v) v.ToString))
        Assert.True(folders.RemoveInBL(id))
        Assert.True(folders.GetDTMFDetections(tb, 3))
        Assert.Equal(0, tb.Rows.Count)
        ' Removing an id that is already gone still returns True.
        Assert.True(folders.RemoveInBL(id))
    End Sub

    <Fact>
    Public Sub FoldersAreAddedEditedAndListed()
        Dim id As String = ""
        ' An empty id means a new folder, and the method fills id with the new key, 1.
        Assert.True(folders.AddOrEditOneCartable(id, "پرونده ویژه", "12", "#FFFF0000", "مهم"))
        Assert.Equal("1", id)
        Assert.Equal("1|پرونده ویژه|#FFFF0000|مهم|", folders.GetOneCartable(id))
        ' Since id is now "1", this call edits folder 1 instead of adding one.
        Assert.True(folders.AddOrEditOneCartable(id, "Sales", "34", "#FF00FF00", "calls"))
        Dim second As String = ""
        Assert.True(folders.AddOrEditOneCartable(second, "Support", "", "#FF0000FF", ""))
        Assert.Equal("2", second)
        ' Each folder is written as id, name, colour, description and the third argument joined by
        ' pipes, and ended by a tilde.
        Assert.Equal("1|Sales|#FF00FF00|calls|34~2|Support|#FF0000FF||~", folders.GetCardtabls(user))
        ' A right with m_bRead False on folder 1 hides that folder from this user's listing.
        user.m_UserInfo.arCartabls.Add(New clsSecurityManager.clsCartablRight With {.m_sId = "1", .m_bRead = False})
        Assert.Equal("2|Support|#FF0000FF||~", folders.GetCardtabls(user))
        Dim tb As New DataTable
        ' The DataTable overloads still return both folders after the rights change.
        Assert.True(folders.GetCartabls(tb, user))
        Assert.Equal(2, tb.Rows.Count)
        Dim tb2 As DataTable = Nothing
        ' With a Nothing table, GetCardtabls creates it, and an empty string means success.
        Assert.Equal("", folders.GetCardtabls(tb2, user))
        Assert.Equal(2, tb2.Rows.Count)
        ' GetColor parses a #AARRGGBB string; the green value is swapped for red to expect 255,
        ' 255, 0, 0. A plain colour name such as red gives Black.
        Assert.Equal(Color.FromArgb(255, 255, 0, 0), clsSecurityCartabls.GetColor(tb.Rows(0)("CartableColor").ToString.Replace("00FF00", "FF0000")))
        Assert.Equal(Color.Black, clsSecurityCartabls.GetColor("red"))
    End Sub

    <Fact>
    Public Sub DeleteAsksFirstAndClearsTheFolderEverywhere()
        Dim id As String = ""
        folders.AddOrEditOneCartable(id, "Old", "", "#FF000000", "")
        folders.AddInBL(CInt(id), "0912", "", 50, 1)
        ' Rows b and c check that only the whole id 1 is removed from a list, so 12 stays
        ' untouched.
        Exec("INSERT INTO OfflineCallInfo (CallID, SecurityCartablID) VALUES ('a', '|1|'), ('b', '|3|1|9|'), ('c', '|12|')")
        Dim result As Boolean = True
        ' Answering No to the confirmation keeps the folder and returns False.
        Assert.Equal(1, Answer(DialogResult.No, Sub() result = folders.DeleteCartable(id, "OfflineCallInfo")))
        Assert.False(result)
        Assert.Equal("1|Old|#FF000000||", folders.GetOneCartable(id))
        Assert.Equal(1, Answer(DialogResult.Yes, Sub() result = folders.DeleteCartable(id, "OfflineCallInfo")))
        Assert.True(result)
        Assert.Equal("", folders.GetOneCartable(id))
        Assert.Equal(0L, CLng(Scalar("SELECT COUNT(*) FROM OfflineBlackList")))
        ' Row a's list held only 1 and becomes empty. Row b loses its 1 but keeps 3 and 9.
        Assert.Equal({"", "|3|9|", "|12|"}, Table("SELECT SecurityCartablID FROM OfflineCallInfo ORDER BY CallID").Rows.Cast(Of DataRow).Select(Function(r) r(0).ToString))
        ' An empty id returns False without showing a box, since no Answer timer runs here.
        Assert.False(folders.DeleteCartable("", "OfflineCallInfo"))
    End Sub

    <Fact>
    Public Sub ACallIsPutInFoldersAndTheActionLogged()
        Exec("INSERT INTO OfflineCallInfo (CallID) VALUES ('a')")
        ' A call that is in no folder gives a lone pipe.
        Assert.Equal("|", folders.GetLastCartableSetting("a", "OfflineCallInfo"))
        Dim updated As String = Nothing
        ' A pool of its own with two connections: the log takes both, and a box tells of one that
        ' the update kept.
        clsSQLConnection.sConnectionString = ConnectionString & ";Max Pool Size=2;Connect Timeout=2;Application Name=folders"
        Dim added As Boolean
        ' The list "3||5|3" is stored as |3|5|, with the empty and repeated ids dropped. That
        ' value is also returned through updated, and no box is shown.
        Assert.Equal(0, Answer(DialogResult.OK, Sub() added = folders.AddToCartable("a", "3||5|3", updated, "OfflineCallInfo")))
        Assert.True(added)
        Assert.Equal("|3|5|", updated)
        Assert.Equal("|3|5|", folders.GetLastCartableSetting("a", "OfflineCallInfo"))
        Dim log As DataTable = Table("SELECT CallId, iType FROM tblPlayLog")
        ' A Cartable action row is logged in tblPlayLog for the call.
        Assert.Equal("a|" & CInt(clsPlayedLog.CallInfoActionType.Cartable), String.Join("|", log.Rows(0).ItemArray))
        Assert.Equal("|", folders.GetLastCartableSetting("none", "OfflineCallInfo"))
        ' An unknown call gives the same lone pipe, but an unknown table gives an empty string.
        Assert.Equal("", folders.GetLastCartableSetting("a", "NoSuchTable"))
    End Sub
End Class
