Imports System.Globalization
Imports System.IO
Imports System.Net
Imports System.Reflection
Imports System.Threading
Imports Mono.Data.Sqlite
Imports Newtonsoft.Json.Linq
Imports Xunit

''' <summary>Listens where the tests' App.config points mandi_api_urlname and records each post.</summary>
Public Class PostRecorder
    Implements IDisposable
    ''' <summary>Script, companyid and body of each post, in order.</summary>
    Public ReadOnly Posts As New List(Of String())
    Private ReadOnly listener As New HttpListener()

    Public Sub New()
        ' PostRecorder is a class fixture, so this one listener on port 8089 serves every test in
        ' Form1Tests, which is why each test clears Posts in its constructor.
        listener.Prefixes.Add("http://127.0.0.1:8089/mandi/")
        listener.Start()
        ' GetContext blocks, so serving runs on its own thread; as a background thread it cannot
        ' keep the test process alive.
        Dim serving As New Thread(AddressOf Serve) With {.IsBackground = True}
        serving.Start()
    End Sub

    Private Sub Serve()
        Do
            Dim context As HttpListenerContext
            Try
                ' Once Dispose closes the listener, the waiting GetContext throws, and returning
                ' here ends the serving thread.
                context = listener.GetContext()
            Catch ex As Exception
                Return
            End Try
            Using reader As New StreamReader(context.Request.InputStream)
                ' The lock guards Posts against the test thread, which reads and clears the list
                ' while this thread adds to it.
                SyncLock Posts
                    Posts.Add({Path.GetFileName(context.Request.Url.AbsolutePath), context.Request.QueryString("companyid"), reader.ReadToEnd()})
                End SyncLock
            End Using
            ' The post is recorded before the response is closed, so a caller that waits for the
            ' answer finds its post already in Posts.
            context.Response.Close()
        Loop
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        listener.Close()
    End Sub
End Class

''' <summary>
''' Each test runs Form1's uploads as Form1_Load does, over a new company (tests/data.sql) whose
''' Printing3 row has company id 42, financial start 01-04-2026 and club flag 1.
''' </summary>
Public Class Form1Tests
    Implements IClassFixture(Of PostRecorder), IDisposable

    Private ReadOnly server As PostRecorder
    ''' <summary>
    ''' xUnit builds a new Form1Tests for each test, so the GUID gives every test its own folder and
    ''' databases, and no test sees another's files.
    ''' </summary>
    Private ReadOnly folder As String = Path.Combine(Path.GetTempPath(), "mandisynch-" & Guid.NewGuid().ToString("N"))
    Private ReadOnly form As New Form1()

    Public Sub New(ByVal recorder As PostRecorder)
        server = recorder
        ' Posts still holds the previous test's uploads, because the recorder is shared across the
        ' class.
        server.Posts.Clear()
        Directory.CreateDirectory(folder)
        Dim here As String = AppDomain.CurrentDomain.BaseDirectory
        Dim schema As String = File.ReadAllText(Path.Combine(here, "schema.sql"))
        ' The schema and the data go in as one batch, so mb23.mdb is a fresh company database for
        ' each test.
        Load(Path.Combine(folder, "mb23.mdb"), schema & File.ReadAllText(Path.Combine(here, "data.sql")))
        ' The first Printing3 column gets the test folder through @m3 (bound in Load), which is
        ' where mb23.mdb was just built.
        Load(Path.Combine(folder, "Printing.mdb"), schema & "INSERT INTO Printing3 VALUES (@m3, '42', '01-04-2026', 1);")
        ' OpenComapines reads Printing3, so the shared cnDAOPrinting must be open first.
        ' OpenDatabase turns the backslash into the platform's separator and does not use the
        ' password in Connect.
        cnDAOPrinting = de.OpenDatabase(folder & "\Printing.mdb", False, False, "MS Access;PWD=" + "YOUR_DB_PASSWORD")
        form.OpenComapines()
    End Sub

    Private Sub Load(ByVal file As String, ByVal sql As String)
        Using cn As New SqliteConnection("Data Source=" & file), cmd As New SqliteCommand(sql, cn)
            cn.Open()
            ' Adding @m3 to every batch is harmless. Only the Printing.mdb batch refers to it.
            cmd.Parameters.AddWithValue("@m3", folder)
            cmd.ExecuteNonQuery()
        End Using
    End Sub

    ''' <summary>The rows of the one post made to script, whose company id must be 42.</summary>
    Private Function Posted(ByVal script As String) As JArray
        ' Single throws unless exactly one post went to that script, so every caller also checks
        ' that the script was posted once.
        Dim post As String() = server.Posts.Single(Function(p) p(0) = script)
        Assert.Equal("42", post(1))
        Return JArray.Parse(post(2))
    End Function

    Private Function Field(ByVal name As String) As String
        ' The private field's value comes back as Object and is converted to String on return. A
        ' wrong field name makes GetField give Nothing, so the call throws.
        Return GetType(Form1).GetField(name, BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(form)
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        form.Dispose()
        Directory.Delete(folder, True)
    End Sub

    <Fact>
    Public Sub OpenComapinesReadsPrinting3AndOpensTheCompanyDatabase()
        Assert.Equal("42", Field("GetSeverCompanyID"))
        Assert.Equal("01-04-2026", Field("GetFinFromDate"))
        Assert.Equal(1, Val(Field("GetClubEntry")))
        ' The name is read raw here, apostrophe and all. The test at 374 expects the same crate
        ' type name without it, as CleanLicString gives.
        Assert.Equal("Peti's", cnDAO.OpenRecordset("Select * From CrateType")!CrateTypeName)
    End Sub

    <Fact>
    Public Sub IsRunningCountsProcessesByNameWithoutExtension()
        Dim probe As String = Path.Combine(folder, "msyncprobe")
        ' Copying sleep under a new name gives two processes with a known name, so the count does
        ' not depend on what else is running.
        File.Copy("/bin/sleep", probe)
        Dim running = {Process.Start(probe, "30"), Process.Start(probe, "30")}
        Try
            ' The name is passed with .exe and still matches the copies, which have no extension.
            Assert.Equal(2, form.isRunning("msyncprobe.exe"))
        Finally
            For Each p As Process In running
                p.Kill()
                ' The processes are killed in Finally so they do not outlive a failed assert.
                ' Waiting for exit lets Dispose delete the folder holding their executable.
                p.WaitForExit()
            Next
        End Try
    End Sub

    <Fact>
    Public Sub GetLastSynchPostsAnEmptyObject()
        form.GetLastSynch()
        Dim post As String() = server.Posts.Single()
        Assert.Equal({"last_synch.php", "42", "{}"}, post)
    End Sub

    <Fact>
    Public Sub SyncAccountPostsBalancesLastSaleCratesAndLastReceipt()
        form.SyncAccount()
        Dim rows As JArray = Posted("account_sync.php")
        Assert.Equal({"Rams", "Shyam", "Zero"}, rows.Select(Function(r) CStr(r("accountname"))))
        Assert.Equal({50.0, -50.0, 0.0}, rows.Select(Function(r) CDbl(r("amount1"))))
        ' amount2 shows the absolute value with two decimals, marked Dr. when positive and Cr.
        ' otherwise: 50 gives 50.00 Dr., -50 gives 50.00 Cr., and 0 gives 0.00 Cr.
        Assert.Equal({"50.00 Dr.", "50.00 Cr.", "0.00 Cr."}, rows.Select(Function(r) CStr(r("amount2"))))
        Assert.Equal({"Last Sale : 03-12", "", ""}, rows.Select(Function(r) CStr(r("lastsale"))))
        Assert.Equal({6.0, -3.0, 0.0}, rows.Select(Function(r) CDbl(r("crate"))))
        Assert.Equal({"Last Rect : 02-12", "", ""}, rows.Select(Function(r) CStr(r("lastreceipt"))))
        Assert.Equal(42, CInt(rows(0)("companyid")))
    End Sub

    <Fact>
    Public Sub SyncCrateEntryPostsARunningBalancePerAccount()
        form.SyncCrateEntry()
        Dim rows As JArray = Posted("crate_sync.php")
        Assert.Equal({"C.Iss.", "C.Rec.", "C.Rec."}, rows.Select(Function(r) CStr(r("tt"))))
        ' The balance runs per account: the third row belongs to another account and starts afresh
        ' at 3 Iss. instead of carrying on from 6 Rec.
        Assert.Equal({"10 Rec.", "6 Rec.", "3 Iss."}, rows.Select(Function(r) CStr(r("bal1"))))
        Assert.Equal({10.0, 0.0, 0.0}, rows.Select(Function(r) CDbl(r("is"))))
        Assert.Equal({"Rams", "Rams", "Shyam"}, rows.Select(Function(r) CStr(r("an"))))
    End Sub

    <Fact>
    Public Sub LedgerIsDeletedThenOpeningBalancesThenEntriesOrGroupedDays()
        form.GetJsonLedgerDeleteAll()
        form.GetJsonLedgerOnlyOpBal()
        form.GetJsonLedger()
        form.GetJsonClubLedger()
        ' The four calls must post in this order, the delete before any ledger rows.
        Assert.Equal({"ledgerdelete_sync.php", "ledger_sync.php", "ledger_sync.php", "ledger_sync.php"}, server.Posts.Select(Function(p) p(0)))

        Dim opening As JArray = JArray.Parse(server.Posts(1)(2))
        Assert.Equal({"Rams", "Shyam"}, opening.Select(Function(r) CStr(r("an"))))
        Assert.Equal({100.0, -50.0}, opening.Select(Function(r) CDbl(r("amt1"))))
        ' Opening balances carry no decimals (100 Dr.), unlike the entries' 160.00 Dr.
        Assert.Equal({"100 Dr.", "50 Cr."}, opening.Select(Function(r) CStr(r("bal1"))))
        Assert.Equal("01-04-2026", CStr(opening(0)("dt")))

        Dim entries As JArray = JArray.Parse(server.Posts(2)(2))
        ' The balance runs on from the opening 100: +60 gives 160, +40 gives 200, -10 gives 190,
        ' and -140 gives 50. The rows are not in vi order.
        Assert.Equal({"160.00 Dr.", "200.00 Dr.", "190.00 Dr.", "50.00 Dr."}, entries.Select(Function(r) CStr(r("bal1"))))
        Assert.Equal({"n1", "", "r", "cash"}, entries.Select(Function(r) CStr(r("om6"))))
        Assert.Equal({11, 12, 15, 13}, entries.Select(Function(r) CInt(r("vi"))))

        Dim days As JArray = JArray.Parse(server.Posts(3)(2))
        Assert.Equal({"01-12-2026", "01-12-2026", "02-12-2026"}, days.Select(Function(r) CStr(r("dt"))))
        ' The first day row merges the first two entries, 60 + 40 = 100, and ends on their closing
        ' balance of 200. One date can still give two rows, as 01-12-2026 does here.
        Assert.Equal({100.0, -10.0, -140.0}, days.Select(Function(r) CDbl(r("amt1"))))
        Assert.Equal({"200.00 Dr.", "190.00 Dr.", "50.00 Dr."}, days.Select(Function(r) CStr(r("bal1"))))
        ' Grouped rows join their entries' notes with line breaks.
        Assert.Equal({vbCrLf & "n1" & vbCrLf, "r" & vbCrLf, "cash" & vbCrLf}, days.Select(Function(r) CStr(r("om6"))))
    End Sub

    <Fact>
    Public Sub CrateTypesAndItemsArePostedWithCleanedNames()
        form.GetJsonCrateType()
        form.GetJsonItems()
        Assert.Equal("Petis", CStr(Posted("cratetype_sync.php").Single()("cn")))
        Assert.Equal("Kinnows AB", CStr(Posted("items_sync.php").Single()("in")))
    End Sub

    <Fact>
    Public Sub DaySummaryTotalsOnlyTheLatestSaleDate()
        form.GetJsonDaySummary()
        Dim row As JToken = Posted("daysummary_sync.php").Single()
        Assert.Equal("03-12-2026", CStr(row("dt")))
        Assert.Equal(4.0, CDbl(row("ng")))
        Assert.Equal(20.0, CDbl(row("ea")))
        Assert.Equal(120.0, CDbl(row("na")))

        ' The same day where dates are month first.
        server.Posts.Clear()
        Dim culture As CultureInfo = Thread.CurrentThread.CurrentCulture
        ' Under en-US, dates are month first, yet the expected dt is unchanged, so the posted date
        ' must not follow the thread culture.
        Thread.CurrentThread.CurrentCulture = New CultureInfo("en-US")
        Try
            form.GetJsonDaySummary()
        Finally
            ' Restored in Finally so a failure cannot leave later tests on en-US.
            Thread.CurrentThread.CurrentCulture = culture
        End Try
        Assert.Equal("03-12-2026", CStr(Posted("daysummary_sync.php").Single()("dt")))
    End Sub

    <Fact>
    Public Sub StockLeavesOutLotsThatRoundToZero()
        form.GetJsonStock()
        Dim row As JToken = Posted("stock_sync.php").Single()
        Assert.Equal("L1", CStr(row("lt")))
        ' Only one lot is posted. The others round to zero and are left out.
        Assert.Equal(8.0, CDbl(row("nb")))
    End Sub
End Class
