' Example: what a caller of the library does. Start the SQL Server stand-in first, then run this
' with its port: mono Example.exe 14330
Module Example
    Sub Main(ByVal args As String())
        ' The first argument is the port the server listens on; without one, 14330 is used.
        Dim port As String = If(args.Length > 0, args(0), "14330")
        ' SimpleConnectToDB below opens its new connection on this shared string, so the string is
        ' set before anything connects.
        clsSQLConnection.sConnectionString = "Data Source=127.0.0.1," & port & ";User ID=sa;Password=x;Initial Catalog=SyvaTix"

        ' Create the database with the script shipped with the library.
        Dim con As SqlConnection = New clsSQLConnection().SimpleConnectToDB()
        ' The script is read from the executable's own folder, so CreateDatabase.sql must sit
        ' beside it, and the whole script goes to the server as one batch.
        Dim cmd As New SqlCommand(IO.File.ReadAllText(IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "CreateDatabase.sql")), con)
        cmd.ExecuteNonQuery()
        ' The literal ids 1 assume these are the first rows of the freshly created tables.
        cmd.CommandText = "INSERT INTO OfflineRecordServers (ServerName, IsActive) VALUES (N'Recorder 1', 1);" &
            "INSERT INTO OfflineCard (RecordServerID, CardNum, Name, iActive) VALUES (1, 1, N'Card 1', 1);" &
            "INSERT INTO OfflineChannel (RecordServerID, CardID, ChannelNum, Name) VALUES (1, 1, 1, N'Reception');" &
            "INSERT INTO OfflineChannel (RecordServerID, CardID, ChannelNum, Name) VALUES (1, 1, 2, N'Sales')"
        cmd.ExecuteNonQuery()
        con.Close()

        Dim tables As New COfflineTables(clsSQLConnection.sConnectionString)
        tables.m_user = New clsSecurityManager
        Dim ds As New DataSet
        Dim sError As String = tables.FillDs(ds, 1)
        ' FillDs reports failure through its returned text, so only an empty string means the
        ' tables were filled.
        If sError <> "" Then Console.WriteLine("FillDs failed: " & sError) : Return
        For Each server As DataRow In ds.Tables("OfflineRecordServers").Rows
            Console.WriteLine("Server " & server("ServerName").ToString)
            ' Each card is matched to its server, and each channel to its card, with
            ' DataTable.Select filters on the id columns.
            For Each card As DataRow In ds.Tables("OfflineCard").Select("RecordServerID = " & server("ServerID").ToString)
                Console.WriteLine("  Card " & card("CardNum").ToString & " " & card("Name").ToString)
                For Each channel As DataRow In ds.Tables("OfflineChannel").Select("CardID = " & card("CardID").ToString)
                    Console.WriteLine("    Channel " & channel("ChannelNum").ToString & " " & channel("Name").ToString)
                Next
            Next
        Next
        Console.WriteLine("General setting: " & New clsGeneralSetting().GetGeneralSetting())
    End Sub
End Module
