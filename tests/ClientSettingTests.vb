''' <summary>
''' Checks that clstblClientSetting creates tblClientSetting with a default Farsi row on the first
''' Load. It keeps a single row per user across Save and reload, and Default resets the stored
''' fields.
''' </summary>
Public Class ClientSettingTests
    Inherits TestDb

    <Fact>
    Public Sub FirstLoadCreatesTheTableAndADefaultRowAndLaterSavesAreKept()
        Dim sError As String = ""
        Dim settings As New clstblClientSetting
        Assert.True(settings.Load(4, sError))
        Assert.Equal(1L, CLng(Scalar("SELECT COUNT(*) FROM tblClientSetting WHERE iUserId = 4")))
        Assert.Equal(clstblClientSetting.Farsi, Trim(Table("SELECT iLanguage FROM tblClientSetting").Rows(0)(0)))
        settings.iLanguage = clstblClientSetting.English
        settings.iVolume = 70
        settings.chAdvanced = "x=1"
        Assert.True(settings.Save(4, sError))
        Assert.Equal(1L, CLng(Scalar("SELECT COUNT(*) FROM tblClientSetting")))
        Dim again As New clstblClientSetting
        Assert.True(again.Load(4, sError))
        ' iblinklongsec was never set, so 180 is the default written at creation, which survives
        ' the save.
        Assert.Equal({"English", "70", "x=1", "180"}, {Trim(again.iLanguage), again.iVolume.ToString, again.chAdvanced, again.iblinklongsec.ToString})
        ' Running CheckTable again on an existing table adds no row.
        again.CheckTable(sError)
        Assert.Equal(1L, CLng(Scalar("SELECT COUNT(*) FROM tblClientSetting")))
    End Sub

    <Fact>
    Public Sub DefaultResetsTheStoredFields()
        Dim settings As New clstblClientSetting With {.iLanguage = clstblClientSetting.English, .iLogMode = clstblClientSetting.enmLogState.high, .iVolume = 40}
        settings.Default()
        ' Default sets the language, the log mode (2) and the call-info table, but leaves iVolume
        ' at 40.
        Assert.Equal({"Farsi", "2", "40", "OfflineCallInfo"}, {settings.iLanguage, settings.iLogMode.ToString, settings.iVolume.ToString, settings.strCallInfoTable})
    End Sub
End Class
