''' <summary>
''' Tests the pipe-joined strings that clsGeneralSetting builds from OfflineGeneralSetting and from
''' the channels' fax flags, before and after its setters write them.
''' </summary>
Public Class GeneralSettingTests
    Inherits TestDb

    Private ReadOnly settings As New clsGeneralSetting

    <Fact>
    Public Sub GeneralSettingIsReadAfterItIsSet()
        Assert.Equal("0||0|False|False|False|1000|||||False||True", settings.GetGeneralSetting())
        Assert.Equal("", settings.SetSetting("D:\Archive", "50", True, False, True, "500", "rec1", "127.0.0.1", "admin", "secret", True))
        Assert.Equal("", settings.SetDeleteMinCall("7"))
        Assert.Equal("7|D:\Archive|50|True|False|True|500|rec1|127.0.0.1|admin|secret|True|127.0.0.1|True", settings.GetGeneralSetting())
        Assert.Equal("", settings.SetArchiveSize("80"))
        Exec("UPDATE OfflineGeneralSetting SET bUseIP = 0, bSaveGDate = 0")
        ' With bUseIP cleared, the thirteenth field changes from the IP to the recorder name rec1.
        ' With bSaveGDate cleared, the last field becomes False.
        Assert.Equal("7|D:\Archive|80|True|False|True|500|rec1|127.0.0.1|admin|secret|False|rec1|False", settings.GetGeneralSetting())
    End Sub

    <Fact>
    Public Sub FaxSettingTellsAllNoneOrSomeChannels()
        AddRecorder()
        Assert.Equal("0|0", settings.GetFaxSetting())
        Assert.Equal("", settings.SetFaxSetting(True, False))
        Assert.Equal("1|0", settings.GetFaxSetting())
        Exec("UPDATE OfflineChannel SET FaxDetection = 0, FaxDecoding = 1 WHERE ChannelID = 1")
        ' Each fax field is 0 when no channel has the flag, 1 when every channel has it and 2 when
        ' only some do. Flipping channel 1 alone therefore gives 2|2.
        Assert.Equal("2|2", settings.GetFaxSetting())
    End Sub
End Class
