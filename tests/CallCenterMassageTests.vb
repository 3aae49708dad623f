''' <summary>
''' Checks that clsCallCenterMassage reads a CallCenterMessage row into its TCallCenterMessage
''' structure, and that it writes a comment and a named column back by message id. Each test inserts
''' rows with the TestDb helpers, calls the class, then reads the stored values back with plain SQL.
''' </summary>
Public Class CallCenterMassageTests
    Inherits TestDb

    Private ReadOnly messages As New clsCallCenterMassage

    <Fact>
    Public Sub MessageInfoCarriesItsPersianStartDate()
        Exec("INSERT INTO CallCenterMessage (IsTransfer, IsInternal, IsNotAnswer, Direction, Duration, Ring, CallNumber, Co, StartDate, StartTime, RawMessage) " &
             "VALUES (0, 1, 0, 2, 65, 3, @p0, @p1, 20240320, 93005, @p2)", "0212222", "Co1", "raw")
        Dim m As clsCallCenterMassage.TCallCenterMessage = messages.GetMessageInfo(ConnectionString, "SELECT * FROM CallCenterMessage")
        Assert.Equal(1, m.m_iMessageId)
        Assert.Equal("0212222", m.m_sCallNumber)
        Assert.True(m.m_bIsInternal)
        Assert.Equal(65, m.m_iDuration)
        Assert.Equal("", m.m_sComment)
        Assert.Equal("20240320", m.m_sStartDate)
        ' The Gregorian start date 20240320 is expected back as 14030101 in the Persian field, and
        ' the time 93005 is padded to six digits as 093005.
        Assert.Equal("14030101", m.m_sPersianStartDate)
        Assert.Equal("093005", m.m_sStartTime)
        ' A query on a missing table must surface as a SqlException rather than return an empty
        ' structure.
        Assert.ThrowsAny(Of SqlException)(Function() messages.GetMessageInfo(ConnectionString, "SELECT * FROM NoSuchTable"))
    End Sub

    <Fact>
    Public Sub CommentAndFieldsAreSaved()
        Exec("INSERT INTO CallCenterMessage (Ext) VALUES (@p0)", "100")
        Assert.True(messages.SaveComment(ConnectionString, 1, "call back"))
        Assert.True(messages.SetField(ConnectionString, 1, "Ext", "200", True))
        Dim row As DataRow = Table("SELECT Comment, Ext FROM CallCenterMessage").Rows(0)
        Assert.Equal({"call back", "200"}, {row(0).ToString, row(1).ToString})
    End Sub
End Class
