''' <summary>
''' Numeric codes identifying kinds of settings tables, with explicit values one to seven.
''' </summary>
Public Enum enmSettingTableType
    SecurityCartable = 1
    OfflineRecordServer = 2
    CallcenterMsgFormat = 3
    CallcenterMsgFilter = 4
    OfflineChannel = 5
    OfflineServiceScheduler_Archive = 6
    OfflineServiceScheduler_Offline = 7
End Enum
