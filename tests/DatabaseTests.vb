''' <summary>
''' Tests of the database layer, each run through UI.Run on a new database from OpenNewDatabase and
''' checked with Query. They cover opening one file twice, which log messages are kept as LogLevel
''' changes, and compacting with CompactMDB.
''' </summary>
Public Class DatabaseTests

    <Fact>
    Sub ADatabaseFromTheSchemaOpensAgainAndAgain()
        UI.Run(Sub()
                   OpenNewDatabase()
                   Params.SaveValue("Config", "CompanyName", "Acme Books")
                   ' Counted before both opens, so any column that opening again adds or drops
                   ' changes the count.
                   Dim columns As Integer = Query("pragma table_info(zttblPaymentTrans)").Length
                   OpenCommand("Open=" & Backslashed(Database))
                   OpenCommand("Open=" & Backslashed(Database))
                   Assert.True(AppOpened)
                   Assert.Equal("Acme Books", Params.Item("Config/CompanyName"))
                   Assert.Equal(columns, Query("pragma table_info(zttblPaymentTrans)").Length)
                   ' Saving CompanyName and then opening the file twice must still leave exactly
                   ' one row for it.
                   Assert.Single(Query("select * from tblParams where ParamName = 'CompanyName'"))
               End Sub)
    End Sub

    <Fact>
    Sub TheLogKeepsMessagesAtOrUnderLogLevelSavesAndClears()
        UI.Run(Sub()
                   OpenNewDatabase()
                   OutputToLog("summary", 1)
                   OutputToLog("detail", 2)
                   ' Raised only after "detail" was logged, so the saved log holds "summary" and
                   ' "more detail" but not "detail".
                   Params.SaveValue("Config", "LogLevel", "2")
                   OutputToLog("more detail", 2)
                   Dim saved As String = Path.Combine(Folder, "log.txt")
                   SaveLog(Backslashed(saved))
                   Dim lines() As String = File.ReadAllLines(saved)
                   Assert.Equal(2, lines.Length)
                   Assert.EndsWith(": (16.1) summary", lines(0))
                   Assert.EndsWith(": (16.1) more detail", lines(1))
                   ClearLog()
                   Assert.Equal({"(16.1) Log file cleared"}, Query("select LogText from tblLog").Select(Function(r) r(0).ToString()))
               End Sub)
    End Sub

    <Fact>
    Sub CompactLeavesASmallerDatabaseWithAllItsRows()
        UI.Run(Sub()
                   OpenNewDatabase()
                   For index As Integer = 1 To 200
                       AddPubEan("978" & index, New String("x"c, 200))
                   Next
                   ' Leaves IDs 1 to 20; the lookup below expects ID 20 to hold key 97820.
                   Execute("delete from tblAccLookup where ID > 20")
                   Dim before As Long = New FileInfo(Database).Length
                   CompactMDB()
                   Assert.True(New FileInfo(Database).Length < before)
                   Assert.Equal(20, Query("select * from tblAccLookup").Length)
                   Assert.Equal(New String("x"c, 200), LookupPubEan("97820"))
                   ' Compacting must leave only the database in Folder, with no copy or temporary
                   ' file beside it.
                   Assert.Single(Directory.GetFiles(Folder))
               End Sub)
    End Sub

End Class
