''' <summary>
''' Checks the parameter store and the two small text parsers it is built on. Params reads each
''' value from tblParams and falls back to the parameter's declared default when no row exists.
''' OpenCommand parses a command line to open a database. CommaList and TaggedValues are also tested
''' on their own, without a database, to pin down their separators, case rules and indexing.
''' </summary>
Public Class ParameterTests

    <Fact>
    Sub CommandLineOpenWithRunOpensThatDatabase()
        UI.Run(Sub()
                   Dim database As String = Backslashed(NewDatabase())
                   AppClose()
                   ' "Open=path;Run" opens the database, after which LogLevel reads its default of
                   ' 1.
                   OpenCommand("Open=" & database & ";Run")
                   Assert.True(AppOpened)
                   Assert.Equal(database, gstrMDBPath)
                   Assert.Equal("1", Params.Item("Config/LogLevel"))
               End Sub)
    End Sub

    <Fact>
    Sub ABarePathOpensThatDatabase()
        UI.Run(Sub()
                   Dim database As String = Backslashed(NewDatabase())
                   AppClose()
                   ' A quoted path with no tag is taken as the database to open.
                   OpenCommand("""" & database & """")
                   Assert.True(AppOpened)
                   Assert.Equal(database, gstrMDBPath)
               End Sub)
    End Sub

    <Fact>
    Sub AParameterReadsItsDefaultUntilAValueIsSaved()
        UI.Run(Sub()
                   OpenNewDatabase()
                   Assert.Equal("150000", Params.Item("BatchDetails/TimeoutConnect"))
                   Params.SaveValue("BatchDetails", "TimeoutConnect", "90000")
                   OpenCommand("Open=" & Backslashed(Database))
                   Assert.Equal("90000", Params.Get("BatchDetails/TimeoutConnect"))
                   ' "0150000" equals the default as a number, so saving it deletes the stored row
                   ' instead of storing the value.
                   Params.SaveValue("BatchDetails", "TimeoutConnect", "0150000")
                   Assert.Empty(Query("select * from tblParams where ParamName = 'TimeoutConnect'"))
                   Params.SaveValue("BatchDetails", "TimeoutConnect", "60000")
                   ' An empty value also removes the row, and the default 150000 is read again.
                   Params.SaveValue("BatchDetails", "TimeoutConnect", "")
                   Assert.Equal("150000", Params.Item("BatchDetails/TimeoutConnect"))
                   Assert.Empty(Query("select * from tblParams where ParamName = 'TimeoutConnect'"))
               End Sub)
    End Sub

    <Fact>
    Sub SavingAValueKeepsTheOtherStoredValuesAndNoConnectionOpen()
        UI.Run(Sub()
                   OpenNewDatabase()
                   Params.SaveValue("BatchDetails", "TimeoutConnect", "90000")
                   ' Opens a second store on the same file that declares only two parameters. The
                   ' 150000 default given to Add must not overwrite the stored 90000 when a
                   ' different value is saved.
                   Dim store As New AppParamsMDB With {.DBPath = gstrMDBPath}
                   store.Add("BatchDetails", "TimeoutConnect", AppParamsMDB.ParamType.ParamNumber, "", AppParamsMDB.ParamAmendable.AmendOK, "", "", "150000")
                   store.Add("BatchDetails", "User", AppParamsMDB.ParamType.ParamText, "", AppParamsMDB.ParamAmendable.AmendOK)
                   ' Comparing the open handle count before and after shows that SaveValue and
                   ' Load leave no connection to the file open.
                   Dim openFiles As Integer = HandlesOn(Database)
                   store.SaveValue("BatchDetails", "User", "U2")
                   Assert.Equal("90000", store.Item("BatchDetails/TimeoutConnect"))
                   Params.Load()
                   Assert.Equal(openFiles, HandlesOn(Database))
               End Sub)
    End Sub

    ''' <summary>
    ''' How many of this process's open files are the given file.
    ''' </summary>
    Private Function HandlesOn(ByVal path As String) As Integer
        ' Lists this process's descriptor links under /proc that point at the path, one per output
        ' line, so the count only works where /proc exists.
        Using find As Process = Process.Start(New ProcessStartInfo("find", "/proc/" & Process.GetCurrentProcess().Id & "/fd -lname " & path) With {.UseShellExecute = False, .RedirectStandardOutput = True})
            Return find.StandardOutput.ReadToEnd().Split({vbLf}, StringSplitOptions.RemoveEmptyEntries).Length
        End Using
    End Function

    <Fact>
    Sub GroupsAndItemsInGroupListEveryParameter()
        UI.Run(Sub()
                   OpenNewDatabase()
                   Dim groups As New CommaList With {.Text = Params.Groups}
                   ' The groups come back as one comma list, in alphabetical order here.
                   Assert.Equal("Accounts,BatchDetails,Config,ErrorMsgs,Messages,SageAccounts", groups.Text)
                   Assert.Equal("AllocatePayments,IgnoreRecordsBeforeDate,ImportStatusType,LinkType,ProcessPartial", Params.ItemsInGroup("Accounts"))
                   Dim total As Integer
                   ' CommaList indexes from 1, and the item counts of all groups must add up to
                   ' Params.Count.
                   For index As Integer = 1 To groups.Count
                       total += New CommaList With {.Text = Params.ItemsInGroup(groups.Item(index))}.Count
                   Next
                   Assert.Equal(Params.Count, total)
               End Sub)
    End Sub

    <Fact>
    Sub TaggedValuesSplitEachPairAtItsFirstEquals()
        ' Pairs are split at ";" and each pair at its first "=", so a value may itself contain
        ' "=". The trailing ";" adds no pair, which gives 3.
        Dim tv As New TaggedValues With {.Text = "Open=http://h/p?a=1;Run;default=10;"}
        Assert.Equal(3, tv.Count)
        ' Tag lookup ignores case.
        Assert.Equal("http://h/p?a=1", tv.Item("open"))
        ' A bare tag exists with an empty value, so the fallback is used only when the tag is
        ' missing.
        Assert.True(tv("Run"))
        Assert.Equal("", tv.Item("Run", "x"))
        Assert.False(tv("Close"))
        Assert.Equal("x", tv.Item("Close", "x"))
        ' Add replaces an existing tag's value, and Text is rebuilt without a trailing separator.
        tv.Add("Open", "b")
        tv.Remove("Run")
        Assert.Equal("Open=b;default=10", tv.Text)
        ' With a different separator, a ";" becomes part of the value.
        Dim param As New TaggedValues With {.Separator = "¬"}
        param.Text = "ParamName=A;B¬ParamValue=1"
        Assert.Equal("A;B", param.Item("ParamName"))
    End Sub

    <Fact>
    Sub CommaListCountsItsItemsFromOne()
        ' Items are trimmed, so the space after the comma is dropped, and Exists ignores case.
        Dim list As New CommaList With {.Text = "V, A"}
        Assert.Equal(2, list.Count)
        Assert.Equal("V", list.Item(1))
        Assert.Equal("A", list.Item(2))
        Assert.True(list.Exists("a"))
        Assert.False(list.Exists("X"))
        list.Add("X")
        ' Text is rejoined without spaces, and an empty text holds no items.
        Assert.Equal("V,A,X", list.Text)
        Assert.Equal(0, New CommaList With {.Text = ""}.Count)
    End Sub

End Class
