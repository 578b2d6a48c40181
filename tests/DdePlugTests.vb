''' <summary>
''' Runs in a folder of its own, one test at a time: the program's files have fixed names there, and
''' libuser32.so (stubs/user32) serves the service Srv, topic tbl, from the table Srv.tbl.txt.
''' </summary>
Public Class DdePlugTests
    Implements IDisposable

    ''' <summary>
    ''' The table file the served values are read from. Each test writes it before connecting, then
    ''' rewrites it to make the served values change.
    ''' </summary>
    Private Const Table As String = "Srv.tbl.txt"
    ''' <summary>
    ''' Holds one name=value pair per line, each ending with a line feed. Tests derive variants with
    ''' Replace. For example, renaming "conv1=" to "x=" leaves the listed item conv1 with no value.
    ''' </summary>
    Private Const Values As String = "time1097260=10:15:02" & vbLf & "price1097260=101.25" & vbLf & "yield1097260=3.12" & vbLf &
        "time1134212=10:15:07" & vbLf & "price1134212=99.80" & vbLf & "yield1134212=4.05" & vbLf &
        "conv1=1.5" & vbLf & "USD=3.652" & vbLf & "etf1=1234" & vbLf

    ''' <summary>
    ''' Deletes every file a test reads or writes, so each test starts from nothing. File.Delete
    ''' does not throw when the file is absent.
    ''' </summary>
    Public Sub New()
        For Each Name In {Table, "DdeOutPut.Txt", "DDeLog.Txt", "Reading.txt", "BondList.csv", "DdeFields.csv"}
            File.Delete(Name)
        Next
        ' Dde_Agent.CallStopDde is shared state, so it is reset here in case an earlier test left
        ' it set.
        Dde_Agent.CallStopDde = False
    End Sub

    ''' <summary> Even after a failed test, no conversation is left for the next one. </summary>
    Private iDDE As Dde_Control

    ''' <summary>
    ''' xUnit calls Dispose after each test, whether it passed or failed. DisConnect(True) runs only
    ''' when the test created a control.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        If iDDE IsNot Nothing Then iDDE.DisConnect(True)
    End Sub

    ''' <summary> Connects and sets the lists as StartUp does. </summary>
    Private Sub Connected(ByVal TableText As String)
        ' With no table file, Connect is expected to fail (see
        ' ConnectFailsWhileTheServerIsNotRunning), so the table must be written first.
        File.WriteAllText(Table, TableText)
        iDDE = New Dde_Control("Srv", "tbl")
        Assert.True(iDDE.Connect())
        ' The second argument picks the list. The output lines of that list begin with this
        ' number, e.g. "3 USD||3.652". Each list ends with a comma, as LoadBondList returns it.
        iDDE.SetBonds("time1097260,time1134212,", 1)
        iDDE.SetBonds("conv1,", 2)
        iDDE.SetBonds("USD,", 3)
        iDDE.SetBonds("etf1,", 5)
        ' With bond time1097260, the line for 1097260 is expected to carry time, price and yield,
        ' in this order.
        iDDE.SetFields("time,price,yield,")
    End Sub

    Private Function Output() As String()
        ' The file is read again on every call, so the polls in WaitFor see lines written from
        ' other threads.
        Return File.ReadAllLines("DdeOutPut.Txt")
    End Function

    ''' <summary>
    ''' Polls up to 50 times at 100 ms, about 5 s. On timeout it returns silently, and the assertion
    ''' after it reports the failure.
    ''' </summary>
    Private Sub WaitFor(ByVal Done As Func(Of Boolean))
        For i = 1 To 50
            If Done() Then Return
            Threading.Thread.Sleep(100)
        Next
    End Sub

    <Fact>
    Public Sub LoadBondListReadsOneSectionAndLoadBondFieldsTheFieldList()
        Dim Form As New StartUp
        ' With neither csv file present, both loaders are expected to return "" rather than throw.
        Assert.Equal("", Form.LoadBondList("--Bonds--"))
        Assert.Equal("", Form.LoadBondFields())
        File.WriteAllLines("BondList.csv", {"--Bonds--", "time1097260", "time1134212", "--Convs--", "conv1", "--ETF--", "etf1"})
        File.WriteAllLines("DdeFields.csv", {"time", "price"})
        ' A section runs from its header to the next header. Each item gets a trailing comma. A
        ' header that is not in the file gives "".
        Assert.Equal("time1097260,time1134212,", Form.LoadBondList("--Bonds--"))
        Assert.Equal("etf1,", Form.LoadBondList("--ETF--"))
        Assert.Equal("", Form.LoadBondList("--FxRates--"))
        Assert.Equal("time,price,", Form.LoadBondFields())
    End Sub

    <Fact>
    Public Sub WriteAdviceHoldsLinesWhileReadingTxtExistsOrTheFileIsLocked()
        ' While Reading.txt exists, WriteAdvice is expected to return True but hold its lines
        ' back. Once the file is deleted, the next call writes a, b and c in order.
        File.WriteAllText("Reading.txt", "")
        Assert.True(GeneralTools.WriteAdvice("a"))
        Assert.True(GeneralTools.WriteAdvice("b"))
        Assert.False(File.Exists("DdeOutPut.Txt"))
        File.Delete("Reading.txt")
        Assert.True(GeneralTools.WriteAdvice("c"))
        Assert.Equal({"a", "b", "c"}, Output())
        ' While this reader holds the file, "d" must still return True and must appear before "e".
        Using Reader As New FileStream("DdeOutPut.Txt", FileMode.Open, FileAccess.Read, FileShare.ReadWrite)
            Assert.True(GeneralTools.WriteAdvice("d"))
        End Using
        Assert.True(GeneralTools.WriteAdvice("e"))
        Assert.Equal({"a", "b", "c", "d", "e"}, Output())
    End Sub

    <Fact>
    Public Sub StartWithoutTheListsWritesWhyAndDoesNotConnect()
        Using Form As New StartUp
            Try
                ' Without the csv lists, the form is expected to end during Load and leave a
                ' single message line.
                Form.Show()
            Catch ex As ObjectDisposedException
                ' Mono's, as the form is closed in its Load (README).
            End Try
        End Using
        Assert.Equal({"Msg : התחברות נכשלה רשימות שגויות"}, Output())
    End Sub

    <Fact>
    Public Sub SnapShotWritesALineAnItemWithAValueThenFinish()
        ' Renaming conv1 leaves the conv list without a value, so it writes no line. Each of the
        ' four lines written raises Advise once, giving Count 4.
        Connected(Values.Replace("conv1=", "x="))
        Dim Count As Integer = 0
        AddHandler iDDE.Advise, Sub(Item, Value) Count += 1
        Assert.True(iDDE.GetSnapShot())
        Assert.Equal({"1 1097260 ,10:15:02,101.25,3.12", "1 1134212 ,10:15:07,99.80,4.05",
                      "3 USD||3.652", "5 etf1||1234", "Msg : Finish SnapShot"}, Output())
        Assert.Equal(4, Count)
    End Sub

    <Fact>
    Public Sub HotLinkAppendsTheLineOfEachChangedItem()
        Connected(Values)
        iDDE.GetSnapShot()
        Assert.True(iDDE.StartHotLink())
        Dim Written As Integer = 0
        AddHandler iDDE.AdviseWrite, Sub() Written += 1
        ' Only listed items are linked, so the price change of 1097260 writes nothing. The 6
        ' snapshot lines plus the 2 written here give 8.
        File.WriteAllText(Table, Values.Replace("10:15:07", "10:16:00").Replace("3.652", "3.660").Replace("101.25", "101.30"))
        WaitFor(Function() Written = 2)
        Dim Lines = Output()
        Assert.Equal(8, Lines.Length)
        Assert.Contains("1 1134212 ,10:16:00,99.80,4.05", Lines)
        Assert.Contains("3 USD||3.660", Lines)
        ' Only USD differs from the last table, so exactly one more line is written, and it comes
        ' last.
        File.WriteAllText(Table, Values.Replace("10:15:07", "10:16:00").Replace("3.652", "3.670"))
        WaitFor(Function() Written = 3)
        Assert.Equal("3 USD||3.670", Output().Last())
    End Sub

    <Fact>
    Public Sub ConnectFailsWhileTheServerIsNotRunning()
        iDDE = New Dde_Control("Srv", "tbl")
        Assert.False(iDDE.Connect())
    End Sub

    <Fact>
    Public Sub StartHotLinkFailsWhenMoreThanATenthIsRefused()
        ' With conv1 missing, 1 of the 5 listed items is refused, which is more than a tenth.
        Connected(Values.Replace("conv1=", "x="))
        Assert.False(iDDE.StartHotLink())
        ' The links that did start go on.
        File.WriteAllText(Table, Values.Replace("conv1=", "x=").Replace("10:15:02", "10:16:00"))
        WaitFor(Function() Output().Length = 1)
        Assert.Equal({"1 1097260 ,10:16:00,101.25,3.12"}, Output())
        Assert.True(iDDE.DisConnect(False))
    End Sub

    <Fact>
    Public Sub DisConnectEndsBothConversations()
        Connected(Values)
        Assert.True(iDDE.StartHotLink())
        Assert.True(iDDE.DisConnect(False))
        ' The test expects each of the two conversations to log a line ending "= End Uninit".
        Assert.Equal(2, File.ReadAllLines("DDeLog.Txt").Count(Function(Line) Line.EndsWith("= End Uninit")))
        File.WriteAllText(Table, Values.Replace("3.652", "3.660"))
        ' A fixed wait is used here, because nothing is supposed to arrive to poll for.
        Threading.Thread.Sleep(1000)
        Assert.Empty(Output())
        ' The same control connects again.
        Assert.True(iDDE.Connect())
    End Sub

    <Fact>
    Public Sub DisConnectDuringAnAdviseIsLeftToTheAdvise()
        Connected(Values)
        Assert.True(iDDE.StartHotLink())
        Dim Asked As Boolean = True
        ' DisConnect called from inside an Advise is expected to return False. The disconnect
        ' still completes after the advise, logging both End Uninit lines.
        AddHandler iDDE.Advise, Sub(Item, Value) Asked = iDDE.DisConnect(False)
        File.WriteAllText(Table, Values.Replace("3.652", "3.660"))
        WaitFor(Function() File.ReadAllText("DDeLog.Txt").Contains("End Uninit"))
        Threading.Thread.Sleep(500)
        Assert.False(Asked)
        Assert.Equal(2, File.ReadAllLines("DDeLog.Txt").Count(Function(Line) Line.EndsWith("= End Uninit")))
    End Sub

    <Fact>
    Public Sub LineDataSkipsAMissingValueAndDropsABondWithoutTime()
        ' A missing price is left out of the comma-joined line. A missing time empties the whole
        ' line.
        Connected(Values.Replace("price1097260=", "x=").Replace("time1134212=", "x="))
        Assert.Equal("1097260 ,10:15:02,3.12", iDDE.GetLineDataByCold("1097260"))
        Assert.Equal("", iDDE.GetLineDataByCold("1134212"))
    End Sub

    <Fact>
    Public Sub ElevenFailedRequestsInARowGiveConnBugWhichEndsTheSnapShot()
        Connected(Values)
        Assert.True(iDDE.StartHotLink())
        ' Ten failed requests in a row each return "". The eleventh returns "Conn_Bug!". A good
        ' request after that still returns its value.
        For i = 1 To 10
            Assert.Equal("", iDDE.GetDataByCold("none"))
        Next
        Assert.Equal("Conn_Bug!", iDDE.GetDataByCold("none"))
        Assert.Equal("3.652", iDDE.GetDataByCold("USD"))
        ' Eleven bonds without values make the snapshot end with Conn_Bug! after the ETF line and
        ' return False.
        iDDE.SetBonds("time1,time2,time3,time4,time5,time6,time7,time8,time9,time10,time11,", 1)
        Assert.False(iDDE.GetSnapShot())
        Assert.Equal({"5 etf1||1234", "Conn_Bug!"}, Output().Skip(4))
        ' The hot link, started before, goes on.
        File.WriteAllText(Table, Values.Replace("3.652", "3.660"))
        ' The 6 lines so far plus the USD update give 7.
        WaitFor(Function() Output().Length = 7)
        Assert.Equal("3 USD||3.660", Output().Last())
        ' Conn_Bug! from an item of another type also ends it.
        iDDE.DisConnect(True)
        iDDE = New Dde_Control("Srv", "tbl")
        Assert.True(iDDE.Connect())
        ' Eleven conv items without values likewise end the snapshot, leaving only Conn_Bug! in
        ' the output.
        iDDE.SetBonds("c1,c2,c3,c4,c5,c6,c7,c8,c9,c10,c11,", 2)
        Assert.False(iDDE.GetSnapShot())
        Assert.Equal({"Conn_Bug!"}, Output())
    End Sub
End Class
