<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Every test works through the same module-level globals (NetPath, IvTopRec0, ivlist0, custaray0
''' and the rest), which is why the assembly attribute turns off parallel runs. xUnit builds a new
''' instance for each test and disposes it afterwards, so each test starts from an empty folder.
''' </summary>
Public Class InvModuleTests
    Implements IDisposable

    ''' <summary>
    ''' The trailing slash is needed because the code under test joins NetPath and a file name with
    ''' plain concatenation, as in NetPath &amp; "ANamedata.bw1".
    ''' </summary>
    Private ReadOnly folder As String = IO.Path.Combine(IO.Path.GetTempPath(), IO.Path.GetRandomFileName()) & "/"

    ' Each test gets its own empty data folder as NetPath.
    Public Sub New()
        IO.Directory.CreateDirectory(folder)
        NetPath = folder
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Deletes the folder recursively, along with every data file the test created.
        IO.Directory.Delete(folder, True)
    End Sub

    ' Runs act and closes the boxes it shows with the answers in turn, then with Cancel; gives the
    ' titles of the boxes shown.
    Private Shared Function Boxes(act As Action, ParamArray answers() As DialogResult) As List(Of String)
        ' Titles are gathered in the order the boxes closed, so their count also counts the boxes
        ' shown.
        Dim titles As New List(Of String)
        ' A Windows Forms timer ticks only while messages are pumped, which a modal box shown
        ' inside act does, so the boxes are closed on the UI thread.
        Using closer As New Timer With {.Interval = 200}
            AddHandler closer.Tick, Sub()
                                        ' ToArray takes a copy first, because setting DialogResult
                                        ' closes the form and changes OpenForms.
                                        For Each box As Form In Application.OpenForms.Cast(Of Form).ToArray()
                                            titles.Add(box.Text)
                                            ' With answers {Retry}, the first box gets Retry
                                            ' (titles.Count 1, answers(0)) and the second and
                                            ' later boxes get Cancel.
                                            box.DialogResult = If(titles.Count <= answers.Length, answers(titles.Count - 1), DialogResult.Cancel)
                                        Next
                                    End Sub
            closer.Start()
            act()
        End Using
        Return titles
    End Function

    ' Runs act while name is locked, as Boxes does. The lock is let go after 30 s, so a retry that
    ' never asks again ends too.
    Private Shared Function Locked(name As String, act As Action, ParamArray answers() As DialogResult) As List(Of String)
        ' FileShare.None makes every other open of the file fail until the stream is disposed, and
        ' OpenOrCreate leaves an empty file behind when none existed.
        Dim lock As IO.FileStream = IO.File.Open(NetPath & name, IO.FileMode.OpenOrCreate, IO.FileAccess.ReadWrite, IO.FileShare.None)
        ' With a period of -1 the timer fires once, on a pool thread, so the lock can drop while
        ' act is still retrying.
        Using release As New Threading.Timer(Sub() lock.Dispose(), Nothing, 30000, -1)
            Locked = Boxes(act, answers)
        End Using
        ' Frees the lock at once when act ends before the 30 s are up.
        lock.Dispose()
    End Function

    ''' <summary>
    ''' Fills only the header and ivlist0(1) to ivlist0(lines), each line with quantity n and part
    ''' name "name n"; no slot is reserved, so callers run FindEmptyInvoice next.
    ''' </summary>
    Private Shared Sub NewInvoice(name As String, lines As Integer)
        cleanInvTop(IvTopRec0)
        IvTopRec0.name0 = name
        IvTopRec0.PageLen0 = lines.ToString
        For n As Integer = 1 To lines
            cleanInvline(ivlist0(n))
            ivlist0(n).Qty0 = n.ToString
            ivlist0(n).partname0 = name & " " & n
        Next
    End Sub

    <Fact>
    Public Sub BCaseFCapitalisesEachWord()
        ' Letters after a space, a comma or a full stop are capitalised and the rest is left as it
        ' was ("mcDONALD" becomes "McDONALD"). A string that starts with a space comes back
        ' unchanged.
        Assert.Equal("John Smith,Jr.X McDONALD", BCaseF("john smith,jr.x mcDONALD"))
        Assert.Equal(" a", BCaseF(" a"))
    End Sub

    <Fact>
    Public Sub NewRecordsAreClearedAndStampedWithToday()
        ' InvTop is a structure; boxing it lets FieldInfo.SetValue change this one copy, where an
        ' unboxed local would only have a temporary copy changed.
        Dim top As ValueType = New InvTop()
        For Each field In GetType(InvTop).GetFields()
            field.SetValue(top, "?")
        Next
        IvTopRec0 = top
        cleanInvTop(IvTopRec0)
        For Each field In GetType(InvTop).GetFields()
            ' Passes only when recordnum0 alone keeps its "?" and every other field is
            ' overwritten.
            Assert.True((field.GetValue(IvTopRec0) = "?") = (field.Name = "recordnum0"), field.Name)
        Next
        Assert.Equal(Today.ToString("dd") & Today.ToString("MM") & Today.ToString("yyyy"), IvTopRec0.IDay0 & IvTopRec0.IMonth0 & IvTopRec0.IYear0)
        Assert.Equal(Today.ToString("yyyyMMdd"), IvTopRec0.crdate0)

        custrec0.custnum0 = "00042" : custrec0.name0 = "Smith"
        ClearcustRecord()
        Assert.Equal("00042", custrec0.custnum0)
        ' ClearcustRecord keeps the customer number and sets the name to one space rather than to
        ' empty.
        Assert.Equal(" ", custrec0.name0)
    End Sub

    <Fact>
    Public Sub LoadcustReadsTheListWithTheCashCustomerFirst()
        Dim written As ValueType = New cust()
        Dim letter As Integer = 0
        For Each field In GetType(cust).GetFields()
            ' Each field is filled with its own letter to its full fixed width, so a shifted or
            ' cut field would fail the comparison below.
            Dim width As Integer = CType(field.GetCustomAttributes(GetType(VBFixedStringAttribute), False)(0), VBFixedStringAttribute).Length
            field.SetValue(written, New String(ChrW(65 + letter), width))
            letter += 1
        Next
        custrec0 = written
        ' Records 2 and 3 are written before any record 1 exists.
        saveone("ANamedata.bw1", 0, 2, 10, custln)
        ClearcustRecord()
        custrec0.name0 = "Jöns"
        saveone("ANamedata.bw1", 0, 3, 10, custln)

        Dim endi As Integer
        Loadcust("ANamedata.bw1", endi, custln)
        Assert.Equal(3, endi)
        ' custnum0 is left out because loading sets it from the record number ("00002", "00003");
        ' chTag0 is not compared either.
        For Each field In GetType(cust).GetFields().Where(Function(f) f.Name <> "custnum0" AndAlso f.Name <> "chTag0")
            Assert.Equal(field.GetValue(written), field.GetValue(custaray0(2)))
        Next
        Assert.Equal("00002", custaray0(2).custnum0)
        Assert.Equal("00003", custaray0(3).custnum0)
        Assert.Equal("Jöns", Trim(custaray0(3).name0))
        Assert.Equal("*** Cash Customer ***", Trim(custaray0(1).name0))
        ' Record 1 now exists in the file: "00001" followed by the 21-character cash customer
        ' name, 26 characters in all.
        Assert.Equal("00001*** Cash Customer ***", IO.File.ReadAllText(NetPath & "ANamedata.bw1").Substring(0, 26))
    End Sub

    <Fact>
    Public Sub LoadcustStartsANewListFromOneRecord()
        Dim endi As Integer
        ClearcustRecord()
        custrec0.name0 = "Smith"
        saveone("ANamedata.bw1", 0, 1, 10, custln)
        ' When the file holds only record 1, Loadcust shows one box titled "Invoicing" and puts a
        ' plain, untrimmed "Cash Customer" in slot 1.
        Assert.Equal({"Invoicing"}, Boxes(Sub() Loadcust("ANamedata.bw1", endi, custln)))
        Assert.Equal(1, endi)
        Assert.Equal("Cash Customer", custaray0(1).name0)
    End Sub

    <Fact>
    Public Sub MemoAndNotesKeepRecord2AndReadRecord1AsBlank()
        memo0.TextMemo0 = "Call back Monday"
        notes0.TextNotes0 = "Paid in cash"
        saveone("memo.dat", 0, 2, 11, 256)
        saveone("notes.dat", 0, 2, 12, 2000)
        memo0.TextMemo0 = "" : notes0.TextNotes0 = ""
        loadone("memo.dat", 0, 2, 11, 256)
        loadone("notes.dat", 0, 2, 12, 2000)
        Assert.Equal("Call back Monday", Trim(memo0.TextMemo0))
        Assert.Equal("Paid in cash", Trim(notes0.TextNotes0))
        loadone("memo.dat", 0, 1, 11, 256)
        loadone("notes.dat", 0, 1, 12, 2000)
        ' Record 1 of each file was never written and reads back as blank.
        Assert.Equal("", Trim(memo0.TextMemo0) & Trim(notes0.TextNotes0))
    End Sub

    <Fact>
    Public Sub FindEmptyInvoiceReservesASlot()
        Dim rc As Integer
        cleanInvTop(IvTopRec0)
        FindEmptyInvoice("Iinvtop.iv4", 0, rc, IvTopLn)
        Assert.Equal(1, rc)
        loadone("Iinvtop.iv4", 0, 1, 20, IvTopLn)
        ' Reserving a slot writes locktag0 "1" into that record on disk.
        Assert.Equal("1", IvTopRec0.locktag0)

        ' Record 4 is deleted but further back than the last 21 records, record 10 is deleted but locked.
        For n As Integer = 2 To 25
            cleanInvTop(IvTopRec0)
            IvTopRec0.name0 = If(n = 4 OrElse n = 10, "* DELETED *", "Smith")
            IvTopRec0.locktag0 = If(n = 10, "1", "0")
            saveone("Iinvtop.iv4", 0, n, 20, IvTopLn)
        Next
        cleanInvTop(IvTopRec0)
        Assert.Empty(Boxes(Sub() FindEmptyInvoice("Iinvtop.iv4", 0, rc, IvTopLn)))
        ' Record 4 lies outside the last 21 and record 10 is locked, so a new slot, 26, is added
        ' without any box.
        Assert.Equal(26, rc)

        ' Record 6 is the first of the last 21 records now.
        IvTopRec0.name0 = "* DELETED *" : IvTopRec0.locktag0 = "0"
        saveone("Iinvtop.iv4", 0, 6, 20, IvTopLn)
        cleanInvTop(IvTopRec0)
        ' The box is closed with Cancel and rc is still 6.
        Assert.Equal({"Save New Invoice"}, Boxes(Sub() FindEmptyInvoice("Iinvtop.iv4", 0, rc, IvTopLn)))
        Assert.Equal(6, rc)

        Using full As IO.FileStream = IO.File.Create(NetPath & "full.iv4")
            full.SetLength(9000L * IvTopLn)
        End Using
        FindEmptyInvoice("full.iv4", 0, rc, IvTopLn)
        ' A file 9000 records long gives rc 0.
        Assert.Equal(0, rc)
    End Sub

    <Fact>
    Public Sub SaveInvoiceWritesPage2OnlyAbove20LinesAndOnce()
        Dim rc As Integer
        NewInvoice("Smith", 20)
        FindEmptyInvoice("Iinvtop.iv4", 0, rc, IvTopLn)
        saveInvoice("I", rc)
        ' With 20 lines everything fits on the first page, so no page 2 file is made.
        Assert.False(IO.File.Exists(NetPath & "Iinvbot2.iv4"))

        NewInvoice("Jones", 25)
        FindEmptyInvoice("Iinvtop.iv4", 0, rc, IvTopLn)
        saveInvoice("I", rc)
        ' Saved again after its header is read back, page 2 is overwritten in place.
        loadone("Iinvtop.iv4", 0, rc, 20, IvTopLn)
        ivlist0(25).partname0 = "Jones 25 again"
        saveInvoice("I", rc)
        ' The file stays one record long, so the second save rewrote page 2 rather than adding a
        ' record.
        Assert.Equal(Ivbot2Ln, New IO.FileInfo(NetPath & "Iinvbot2.iv4").Length)

        cleanInvTop(IvTopRec0)
        loadone("Iinvtop.iv4", 0, rc, 20, IvTopLn)
        Assert.Equal({"2", "Jones", "25", "1"}, {Trim(IvTopRec0.recordnum0), Trim(IvTopRec0.name0), Trim(IvTopRec0.PageLen0), Trim(IvTopRec0.Page2recnum0)})
        loadone("Iinvbot.iv4", 0, rc, 21, IvbotLn)
        Assert.Equal("Jones 1", Trim(IvBot10.line0(0).partname0))
        loadone("Iinvbot2.iv4", 0, Val(IvTopRec0.Page2recnum0), 22, Ivbot2Ln)
        Assert.Equal("25", Trim(IvBot20.line0(4).Qty0))
        Assert.Equal("Jones 25 again", Trim(IvBot20.line0(4).partname0))

        ' While page 2 is locked, Retry asks again after six more tries; Cancel then links no page 2.
        NewInvoice("Brown", 25)
        FindEmptyInvoice("Iinvtop.iv4", 0, rc, IvTopLn)
        Dim titles As List(Of String) = Locked("Iinvbot2.iv4", Sub() saveInvoice("I", rc), DialogResult.Retry)
        Assert.Equal({"File Locked", "File Locked"}, titles.Take(2))
        ' Retry answers the first box, Cancel the second, and a third box follows; the header is
        ' still saved, with Page2recnum0 "0".
        Assert.Equal(3, titles.Count)
        loadone("Iinvtop.iv4", 0, rc, 20, IvTopLn)
        Assert.Equal({"Brown", "0"}, {Trim(IvTopRec0.name0), Trim(IvTopRec0.Page2recnum0)})
    End Sub

    <Fact>
    Public Sub RecordCountIsReadAndWritten()
        Dim endi As Integer
        reci0 = "00042"
        saveone("count.dat", 0, 2, 0, 7)
        Dim bytes() As Byte = IO.File.ReadAllBytes(NetPath & "count.dat")
        ' Record 2 starts at byte 7, one record length of 7 in; it holds the string length 5 and
        ' then the characters from byte 9.
        Assert.Equal(5, bytes(7))
        Assert.Equal("00042", Text.Encoding.ASCII.GetString(bytes, 9, 5))
        loadone("count.dat", endi, 1, 0, 7)
        ' endi comes back as 2, the value saved above.
        Assert.Equal(2, endi)

        IO.File.WriteAllBytes(NetPath & "empty.dat", {})
        loadone("empty.dat", endi, 1, 0, 7)
        Assert.Equal(0, endi)
        ' An empty data file gives a count of 0 and is deleted.
        Assert.False(IO.File.Exists(NetPath & "empty.dat"))
    End Sub

    <Fact>
    Public Sub ALockedFileIsRetriedThenCancelled()
        ' endi starts at 5 so the test can see it reset to 0 when the load is cancelled.
        Dim endi As Integer = 5
        Dim titles As List(Of String)
        Dim clock As Stopwatch = Stopwatch.StartNew()
        titles = Locked("Iinvtop.iv4", Sub() loadone("Iinvtop.iv4", endi, 1, 20, IvTopLn), DialogResult.Retry)
        ' The retries run at least 11 s before the box comes back.
        Assert.True(clock.Elapsed.TotalSeconds >= 11)
        Assert.Equal(0, endi)
        Assert.Equal({"File Locked", "File Locked"}, titles.Take(2))
        Assert.Equal(3, titles.Count)
    End Sub

    <Fact>
    Public Sub AMissingFolderFailsAtOnce()
        Dim loaded, saved, customers As Integer
        Dim titles As List(Of String)
        Dim clock As Stopwatch = Stopwatch.StartNew()
        NetPath = folder & "missing/"
        titles = Boxes(Sub()
                           loadone("Iinvtop.iv4", loaded, 1, 20, IvTopLn)
                           saveone("Iinvtop.iv4", saved, 1, 20, IvTopLn)
                           Loadcust("ANamedata.bw1", customers, custln)
                       End Sub)
        Assert.True(clock.Elapsed.TotalSeconds < 2)
        Assert.Equal({0, 0, 0}, {loaded, saved, customers})
        ' A missing folder gives one box per call, none titled "File Locked", within 2 s, and
        ' every count stays 0.
        Assert.Equal(3, titles.Count)
        Assert.DoesNotContain("File Locked", titles)
    End Sub
End Class
