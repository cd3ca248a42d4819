' Runs a one-shot upload of company data to a web service as soon as the form loads. On load it
' checks that no other copy is running, opens Printing.mdb and reads company settings from the
' first Printing3 row, then opens the company Access database. Each sync method then reads rows
' through DAO recordsets, builds a list of dictionaries, serializes it with Newtonsoft.Json and
' sends it through PostJson. The fields set in OpenComapines (company id, financial start date,
' club flag) must be loaded before any sync method runs. UploadFailed, set only in PostJson,
' decides whether the final success message appears.
Imports DAO
Imports System.Diagnostics
Imports VB = Microsoft.VisualBasic
Imports System.IO
Imports System.Net
Imports System.Text
Imports Newtonsoft.Json

Public Class Form1
    ''' <summary>
    ''' Every endpoint URL is this value with a script name appended directly, so the configured
    ''' value has to end with the path separator itself.
    ''' </summary>
    Dim mandi_api_urlname As String = System.Configuration.ConfigurationManager.AppSettings("mandi_api_urlname")

    Dim GetDataBasePath As String
    Dim GetSoftwareName As String
    Dim GetDomainName As String
    Dim GetScriptFolder As String
    Dim GetFinFromDate As String
    Dim GetClubEntry As String
    ''' <summary>
    ''' Text from the T21 column. It is appended unchanged to every query string, and the payloads
    ''' send it as text in some places and as a Val number in others.
    ''' </summary>
    Dim GetSeverCompanyID As String
    ''' <summary>
    ''' Starts False and is only ever set to True, so one failed request anywhere in the run
    ''' suppresses the success message.
    ''' </summary>
    Dim UploadFailed As Boolean

    ''' <summary>
    ''' Reads only the first Printing3 row. If the table is empty, no field is set and no company
    ''' database is opened. Any exception shows its message and End stops the process, so no sync
    ''' step runs.
    ''' </summary>
    Public Function OpenComapines()
        Try
            Dim Rs As Recordset
            Rs = cnDAOPrinting.OpenRecordset("Select * From [Printing3]")
            If Rs.EOF = False Then

                ' M3 is used as a folder, and the database file name inside it is fixed.
                GetDataBasePath = Rs!M3 & "\mb23.mdb"
                GetSeverCompanyID = Rs!T21 & ""
                GetFinFromDate = Rs!T22 & ""
                ' The result is stored in a String field, so a Null N2 becomes "0". Load later
                ' compares Val of it with 1, so an N2 of 1 selects the club ledger.
                GetClubEntry = IIf(Rs!N2 Is DBNull.Value, 0, Rs!N2)

                cnDAO = de.OpenDatabase(GetDataBasePath, False, False, "MS Access;PWD=" + "YOUR_DB_PASSWORD")
            End If
            Rs.Close()
        Catch ex As Exception
            MsgBox(ex.Message)
            End
            Application.Exit()
        End Try
    End Function

    ''' <summary>
    ''' Recomputes Amount1 for every account in groups 16 or 17 or any group under them, as OpBal1
    ''' plus the sum of that account's Ledger.Amount1. For example, OpBal1 100 and ledger amounts
    ''' summing to -30 write 70. SyncAccount calls this first so that the Amount1 it sends is
    ''' current.
    ''' </summary>
    Public Function GetTempAccBal()
        Dim AccBal As Double = 0
        Dim rsBal As Recordset
        Dim rs As Recordset
        rs = cnDAO.OpenRecordset("Select * from Account Where AccountsGroupID IN (Select AccountsGroupID From AccountsGroup Where AccountsGroupID In (16,17) or UnderGroupID IN(16,17))  Order By AccountID")
        While rs.EOF = False
            AccBal = 0
            ' An aggregate query returns one row even when the account has no ledger rows, and the
            ' sum is then Null, which the next step treats as 0, so AccBal becomes just OpBal1.
            rsBal = cnDAO.OpenRecordset("Select  Sum(Amount1) as a From Ledger Where  AccountID=" & rs!AccountID & "")
            If rsBal.EOF = False Then
                AccBal = IIf(rs!OpBal1 Is DBNull.Value, 0, rs!OpBal1) + IIf(rsBal!A Is DBNull.Value, 0, rsBal!A)
            End If
            rsBal.Close()
            cnDAO.Execute("Update Account Set Amount1=" & AccBal & " Where AccountID=" & IIf(rs!AccountID Is DBNull.Value, 0, rs!AccountID) & "")
            rs.MoveNext()
        End While
        rs.Close()
    End Function

    ''' <summary>
    ''' GetProcessesByName takes names without ".exe", hence the stripping. The count includes this
    ''' process when its name matches, which is why callers test for more than one.
    ''' </summary>
    Function isRunning(ByVal exeName As String) As Integer
        Dim f As String = Path.GetFileNameWithoutExtension(exeName)
        Return Process.GetProcessesByName(f).Length
    End Function

    Private Sub Form1_Layout(sender As Object, e As LayoutEventArgs) Handles Me.Layout

    End Sub

    ''' <summary>
    ''' The whole job runs inside Load. Both the normal path and the duplicate-instance path end
    ''' with End, so the process stops when the run finishes.
    ''' </summary>
    Private Sub Form1_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        Try
            ' Set process-wide before any request is made, so every HttpWebRequest in the run
            ' negotiates TLS 1.2.
            System.Net.ServicePointManager.SecurityProtocol = SecurityProtocolType.Tls12

            ' Both spellings of the executable name are checked, with and without the space. A
            ' count above one means another copy exists alongside this one.
            If isRunning("Mandi Synch.exe") > 1 Then
                MessageBox.Show("File already syncing in background.", "Info", MessageBoxButtons.OK, MessageBoxIcon.Information)
                End
            End If

            If isRunning("MandiSynch.exe") > 1 Then
                MessageBox.Show("File already syncing in background.", "Info", MessageBoxButtons.OK, MessageBoxIcon.Information)
                End
            End If

            ' Must be opened before OpenComapines, which reads its settings from this database.
            cnDAOPrinting = de.OpenDatabase(Application.StartupPath & "\Printing.mdb", False, False, "MS Access;PWD=" + "YOUR_DB_PASSWORD")
            OpenComapines()

            GetLastSynch()

            ' Account sync recalculates Amount1 before building its payload.
            SyncAccount()
            SyncCrateEntry()

            ' Sent before both ledger_sync uploads. Opening-balance rows are posted first, then
            ' the movement rows.
            GetJsonLedgerDeleteAll()

            GetJsonLedgerOnlyOpBal()

            ' Only a value that Val reads as 1 picks the grouped ledger. "0", an empty string or
            ' any other number sends one row per ledger entry.
            If Val(GetClubEntry) = 1 Then
                GetJsonClubLedger()
            Else
                GetJsonLedger()
            End If

            GetJsonCrateType()
            GetJsonItems()
            GetJsonDaySummary()
            GetJsonStock()

            ' Reached only if no step throws. Errors from HTTP calls are caught and shown inside
            ' PostJson, and the remaining uploads still run, but success is then not shown. Any
            ' other exception skips every upload after the failing step.
            If Not UploadFailed Then MsgBox("Data Upload Sucessfully", MsgBoxStyle.Information, "")
            End
        Catch ex As Exception
            ' Reached for any non-WebException error. Steps after the failing one are skipped.
            MsgBox(ex.Message)
            Application.Exit()
        End Try
    End Sub

    ''' <summary>
    ''' POSTs the JSON as UTF-8 and returns the response body as text. On a WebException it sets
    ''' UploadFailed, shows a message box and still returns a string, so the caller continues.
    ''' </summary>
    Function PostJson(ByVal url As String, ByVal json As String) As String
        Try

            System.Net.ServicePointManager.SecurityProtocol = SecurityProtocolType.Tls12

            Dim request As HttpWebRequest = WebRequest.Create(url)
            Dim postBytes As Byte()

            request.Method = "POST"
            request.ContentType = "application/json"
            request.Accept = "application/json"

            postBytes = Encoding.UTF8.GetBytes(json)
            ' Uses the byte count rather than the character count, because a non-ASCII character
            ' such as "é" takes two UTF-8 bytes. It must be set before the request stream is
            ' written.
            request.ContentLength = postBytes.Length

            Using requestStream As Stream = request.GetRequestStream()
                requestStream.Write(postBytes, 0, postBytes.Length)
            End Using

            ' HttpWebRequest raises WebException for error statuses here, so the catch block below
            ' handles both HTTP errors and connection failures.
            Dim response As WebResponse = request.GetResponse()

            Using stream As StreamReader = New StreamReader(response.GetResponseStream())
                Return stream.ReadToEnd()
            End Using

        Catch ex As WebException
            ' With a response, such as an HTTP error status, the server's body is shown and
            ' returned. Without one, such as a connection failure, only the exception message is
            ' returned. Either way the run no longer reports success. Exceptions other than
            ' WebException reach the caller.
            UploadFailed = True
            Dim response As WebResponse = ex.Response
            If Not response Is Nothing Then
                Using respStream As StreamReader = New StreamReader(response.GetResponseStream())
                    Dim strError = respStream.ReadToEnd()
                    MsgBox("SERVER ERROR: " + strError)
                    Return strError
                End Using
            Else
                MsgBox("ERROR: " + ex.Message)
                Return ex.Message
            End If
        End Try
    End Function

    ''' <summary>
    ''' Sends one object per account in groups 16 or 17 or any group under them. For each account it
    ''' runs three extra queries: the last sale date, the total Qty1 across crate rows, and the last
    ''' quick receipt date.
    ''' </summary>
    Public Function SyncAccount()

        GetTempAccBal()

        Dim Rs As Recordset
        Dim Amt1 As Double

        Dim TotalAmt As Double = 0
        Dim rs1 As Recordset

        Dim jsonData As String
        Dim person As New List(Of Dictionary(Of String, Object))

        Dim PostDataUrl As String
        Dim response As String
        TotalAmt = 0

        Rs = cnDAO.OpenRecordset("SELECT * FROM Account WHERE AccountsGroupID IN (SELECT AccountsGroupID FROM AccountsGroup WHERE AccountsGroupID IN (16,17) OR UnderGroupID IN(16,17)) ORDER BY AccountID")

        Do While Rs.EOF = False

            Dim product = New Dictionary(Of String, Object)()

            ' Sent as a number here, whereas the ledger, day summary, item and stock payloads send
            ' the same id as text.
            product("companyid") = Val(GetSeverCompanyID)
            product("accountid") = Rs!AccountID
            product("accountname") = CleanLicString(Rs!AccountName)
            product("addr1") = CleanLicString(Rs!Address & "") & ""
            product("addr2") = CleanLicString(Rs!Address2 & "") & ""
            product("city") = CleanLicString(Rs!City & "") & ""
            product("area") = CleanLicString(Rs!OT1 & "") & ""
            product("phone") = CleanLicString(Rs!phone & "") & ""
            product("mobile") = CleanLicString(Rs!OT4 & "") & ""
            product("groupname") = CleanLicString(Rs!AccountsGroupName & "") & ""
            product("opbal") = If(IsDBNull(Rs!OpBal), 0, Rs!OpBal)
            product("dc") = CleanLicString("" & Rs!DC)
            product("opbal1") = If(IsDBNull(Rs!opbal1), 0, Rs!opbal1)
            product("amount1") = If(IsDBNull(Rs!Amount1), 0, Rs!Amount1)

            Amt1 = If(IsDBNull(Rs!Amount1), 0, Rs!Amount1)

            ' The signed balance becomes an unsigned amount with a side. For example, -250.5 gives
            ' "250.50 Cr.", and 0 also falls to the Cr. branch as "0.00 Cr.".
            If Amt1 > 0 Then
                product("amount2") = Format(Amt1, "0.00") + " Dr."
            Else
                product("amount2") = Format(-Amt1, "0.00") + " Cr."
            End If

            ' Takes the newest of the three sale types, formatted as day and month only, so 5
            ' March shows "Last Sale : 05-03".
            rs1 = cnDAO.OpenRecordset("SELECT TOP 1 EntryDate FROM [Transaction] WHERE TransactionType IN ('DailySale','Quick Sale','Sale') AND AccountID=" & Rs!AccountID & " ORDER BY EntryDate DESC")
            If rs1.EOF = False Then
                product("lastsale") = "Last Sale : " + Format(rs1!EntryDate, "dd-MM")
            Else
                product("lastsale") = ""
            End If
            rs1.Close()


            ' SUM over no crate rows returns Null, which becomes 0. TotalAmt is reused here only
            ' as the crate total.
            rs1 = cnDAO.OpenRecordset("SELECT SUM(Qty1) AS a FROM Crate WHERE AccountID=" & Rs!AccountID)
            TotalAmt = If(IsDBNull(rs1!A), 0, rs1!A)
            product("crate") = TotalAmt
            rs1.Close()

            ' Quick Receipt vouchers are matched through SellerID against this account's
            ' AccountID.
            rs1 = cnDAO.OpenRecordset("SELECT TOP 1 EntryDate FROM Voucher WHERE TransactionType='Quick Receipt' AND SellerID=" & Rs!AccountID & " ORDER BY EntryDate DESC")
            If rs1.EOF = False Then
                product("lastreceipt") = "Last Rect : " + Format(rs1!EntryDate, "dd-MM")
            Else
                product("lastreceipt") = ""
            End If
            rs1.Close()


            person.Add(product)
            Rs.MoveNext()
        Loop
        Rs.Close()

        jsonData = Newtonsoft.Json.JsonConvert.SerializeObject(person)
        PostDataUrl = mandi_api_urlname & "account_sync.php?companyid=" + GetSeverCompanyID
        response = PostJson(PostDataUrl, jsonData)

    End Function


    ''' <summary>
    ''' Sends every crate row of each account that has any, with accounts ordered by name and rows
    ''' in CrateID order. Each row carries a running crate balance that restarts at zero for every
    ''' account.
    ''' </summary>
    Public Function SyncCrateEntry()

        Dim Rs As Recordset
        Dim rsBal As Recordset
        Dim Balance As Double

        Dim jsonData As String
        Dim person As New List(Of Dictionary(Of String, Object))

        Dim PostDataUrl As String
        Dim response As String

        Rs = cnDAO.OpenRecordset("SELECT * FROM Account WHERE AccountID IN (SELECT AccountID FROM Crate) ORDER BY AccountName")

        Do While Rs.EOF = False
            Balance = 0
            rsBal = cnDAO.OpenRecordset("SELECT * FROM Crate WHERE AccountID=" & Rs!AccountID & " ORDER BY CrateID")

            Do While rsBal.EOF = False
                Dim product = New Dictionary(Of String, Object)()

                product("companyid") = Val(GetSeverCompanyID)
                product("crid") = rsBal!CrateID
                product("dt") = Format(rsBal!EntryDate, "yyyy-MM-dd")
                product("vch") = rsBal!VchNo
                ' Only the exact text "Crates Issue" counts as an issue. Any other transaction
                ' type is labelled and counted as a receipt.
                If rsBal!TransactionType = "Crates Issue" Then
                    product("tt") = "C.Iss."
                Else
                    product("tt") = "C.Rec."
                End If
                product("ai") = rsBal!AccountID
                product("an") = CleanLicString(rsBal!AccountName) & ""
                product("ctyid") = rsBal!CrateTypeID
                product("ctyn") = CleanLicString(rsBal!CrateTypeName) & ""
                product("qty") = If(IsDBNull(rsBal!Qty), 0, rsBal!Qty)
                product("qty1") = If(IsDBNull(rsBal!Qty1), 0, rsBal!Qty1)
                product("rem") = CleanLicString(rsBal!OM1 & "")

                If rsBal!TransactionType = "Crates Issue" Then
                    product("is") = product("qty")
                    product("re") = 0
                    ' Issues add to the balance and receipts subtract. For example, issuing 10
                    ' then receiving 4 gives 6, shown as "6 Rec.". A further receipt of 8 gives
                    ' -2, shown as bal 2 with "2 Iss.". A zero balance shows "0 Iss.".
                    Balance = Balance + product("qty")
                Else
                    product("is") = 0
                    product("re") = product("qty")
                    Balance = Balance - product("qty")
                End If

                If Balance > 0 Then
                    product("bal") = Balance
                    product("bal1") = Balance & " Rec."
                Else
                    product("bal") = -Balance
                    product("bal1") = -Balance & " Iss."
                End If

                person.Add(product)
                rsBal.MoveNext()
            Loop
            rsBal.Close()
            Rs.MoveNext()
        Loop
        Rs.Close()

        jsonData = Newtonsoft.Json.JsonConvert.SerializeObject(person)
        ' CStr(Val()) turns the stored id into plain digits, so " 12" becomes "12".
        PostDataUrl = mandi_api_urlname & "crate_sync.php?companyid=" + CStr(Val(GetSeverCompanyID))
        response = PostJson(PostDataUrl, jsonData)

    End Function

    ''' <summary>
    ''' Sends one row per account, date, transaction type and side, with amounts summed and the
    ''' narrations of the grouped ledger rows collected. vi and vid are 0 because a grouped row has
    ''' no single voucher. The running balance per account starts from the signed opening balance.
    ''' </summary>
    Public Function GetJsonClubLedger()
        Dim jsonData As String
        Dim person As New List(Of Dictionary(Of String, Object))

        Dim PostDataUrl As String
        Dim response As String
        Dim rs As Recordset
        Dim rs1 As Recordset
        Dim rs2 As Recordset
        Dim Balance As Double = 0

        rs = cnDAO.OpenRecordset("Select * from Account Where AccountsGroupID IN (Select AccountsGroupID From AccountsGroup Where AccountsGroupID In (16,17) or UnderGroupID IN(16,17))  Order By AccountName")
        While rs.EOF = False
            Balance = 0

            ' Any DC other than "D" makes the opening balance negative. For example, OpBal 500
            ' with DC "C" starts the balance at -500.
            If rs!DC = "D" Then
                Balance = IIf(rs!OpBal Is DBNull.Value, 0, rs!OpBal)
            Else
                Balance = -Val(IIf(rs!OpBal Is DBNull.Value, 0, rs!OpBal))
            End If

            ' Sorting DC descending puts a date's "D" group before its "C" group, so debits are
            ' applied to the running balance first within a day.
            rs1 = cnDAO.OpenRecordset("Select EntryDate,TranType,Sum(Amount)as a,DC From Ledger Where AccountID=" & rs!AccountID & "  Group By EntryDate,TranType,DC Order By EntryDate,DC Desc")
            Do While rs1.EOF = False

                Dim product = New Dictionary(Of String, Object)()

                product("vi") = 0
                product("vid") = 0
                product("companyid") = GetSeverCompanyID
                product("tt") = rs1!TranType
                product("ai") = IIf(rs!AccountID Is DBNull.Value, 0, rs!AccountID)
                product("an") = CleanLicString(rs!AccountName) & ""
                product("amt") = IIf(rs1!A Is DBNull.Value, 0, rs1!A)
                product("dc") = rs1!DC & ""
                product("ot5") = ""

                Dim strNarrations As String = ""

                ' Re-reads the individual ledger rows behind this group, with single quotes
                ' doubled for the SQL literals. Each narration is placed in front of the text
                ' gathered so far, so rows read as A then B give "B" CRLF "A" CRLF.
                rs2 = cnDAO.OpenRecordset("Select * From [Ledger] Where TranType ='" & Replace(rs1!TranType & "", "'", "''") & "' And EntryDate=#" & Format(rs1!EntryDate, "dd-MMM-yy") & "# And AccountID=" & rs!AccountID & " And DC='" & Replace(rs1!DC & "", "'", "''") & "'")
                Do While rs2.EOF = False
                    strNarrations = CleanLicString(rs2!ShortNarration & "") & vbCrLf & strNarrations
                    rs2.MoveNext()
                Loop
                rs2.Close()

                product("om6") = strNarrations

                product("gi") = IIf(IsDBNull(rs!AccountsGroupID), 0, rs!AccountsGroupID)
                product("gn") = CleanLicString(rs!AccountsGroupName)
                product("dt") = Format(rs1!EntryDate, "dd-MM-yyyy")

                ' amt1 is derived here as the signed group total. For example, with a balance of
                ' -500 a debit group of 700 gives 200, which is sent as "200.00 Dr.".
                If rs1!DC = "D" Then

                    Balance = Balance + IIf(IsDBNull(rs1!A), 0, rs1!A)
                    product("dr") = (IIf(IsDBNull(rs1!A), 0, rs1!A))
                    product("cr") = 0
                    product("amt1") = (IIf(IsDBNull(rs1!A), 0, rs1!A))

                Else
                    product("cr") = (IIf(IsDBNull(rs1!A), 0, rs1!A))
                    product("dr") = 0
                    Balance = Balance - IIf(IsDBNull(rs1!A), 0, rs1!A)
                    product("amt1") = -(Val(IIf(IsDBNull(rs1!A), 0, rs1!A)))
                End If

                ' A zero balance falls to the else branch and shows "0.00 Cr.".
                If Balance > 0 Then
                    product("bal") = Balance
                    product("bal1") = Format(Balance, "0.00") + " Dr."
                Else
                    product("bal") = -Balance
                    product("bal1") = Format(-Balance, "0.00") + " Cr."
                End If

                person.Add(product)

                rs1.MoveNext()
            Loop
            rs1.Close()
            rs.MoveNext()
        End While
        rs.Close()

        jsonData = Newtonsoft.Json.JsonConvert.SerializeObject(person)
        PostDataUrl = mandi_api_urlname & "ledger_sync.php?companyid=" + GetSeverCompanyID
        response = PostJson(PostDataUrl, jsonData)

    End Function

    ''' <summary>
    ''' Sends one row per ledger entry for each account, ordered by date and then VoucherID, with
    ''' the same opening-balance-based running balance as the grouped version. Here amt1 is the
    ''' stored Amount1 rather than a derived value.
    ''' </summary>
    Public Function GetJsonLedger()
        Dim jsonData As String
        Dim person As New List(Of Dictionary(Of String, Object))

        Dim PostDataUrl As String
        Dim response As String
        Dim rs As Recordset
        Dim rs1 As Recordset
        Dim Balance As Double = 0

        rs = cnDAO.OpenRecordset("Select * from Account Where AccountsGroupID IN (Select AccountsGroupID From AccountsGroup Where AccountsGroupID In (16,17) or UnderGroupID IN(16,17))  Order By AccountName")
        While rs.EOF = False
            Balance = 0

            If rs!DC = "D" Then
                Balance = IIf(rs!OpBal Is DBNull.Value, 0, rs!OpBal)
            Else
                Balance = -Val(IIf(rs!OpBal Is DBNull.Value, 0, rs!OpBal))
            End If

            rs1 = cnDAO.OpenRecordset("Select * from Ledger Where AccountID=" & rs!AccountID & " Order By EntryDate,Voucherid")
            Do While rs1.EOF = False

                Dim product = New Dictionary(Of String, Object)()

                product("vi") = IIf(IsDBNull(rs1!VoucherID), 0, rs1!VoucherID)
                product("vid") = IIf(IsDBNull(rs1!vid), 0, rs1!vid)
                product("companyid") = GetSeverCompanyID
                product("tt") = rs1!TranType & ""
                product("ai") = IIf(rs!AccountID Is DBNull.Value, 0, rs!AccountID)
                product("an") = CleanLicString(rs!AccountName & "") & ""
                product("amt") = IIf(rs1!Amount Is DBNull.Value, 0, rs1!Amount)
                product("dc") = rs1!DC & ""
                product("ot5") = CleanLicString(rs!OT5 & "") & ""
                product("om6") = CleanLicString(rs1!ShortNarration) & ""
                product("gi") = IIf(IsDBNull(rs!AccountsGroupID), 0, rs!AccountsGroupID)
                product("gn") = CleanLicString(rs!AccountsGroupName)
                product("dt") = Format(rs1!EntryDate, "dd-MM-yyyy")
                product("amt1") = IIf(IsDBNull(rs1!Amount1), 0, rs1!Amount1)
                If rs1!DC = "D" Then

                    Balance = Balance + IIf(IsDBNull(rs1!Amount), 0, rs1!Amount)
                    product("dr") = (IIf(IsDBNull(rs1!Amount), 0, rs1!Amount))
                    product("cr") = 0
                Else
                    product("cr") = (IIf(IsDBNull(rs1!Amount), 0, rs1!Amount))
                    product("dr") = 0
                    Balance = Balance - IIf(IsDBNull(rs1!Amount), 0, rs1!Amount)
                End If

                If Balance > 0 Then
                    product("bal") = Balance
                    product("bal1") = Format(Balance, "0.00") + " Dr."
                Else
                    product("bal") = -Balance
                    product("bal1") = Format(-Balance, "0.00") + " Cr."
                End If

                person.Add(product)

                rs1.MoveNext()
            Loop
            rs1.Close()
            rs.MoveNext()
        End While
        rs.Close()

        jsonData = Newtonsoft.Json.JsonConvert.SerializeObject(person)
        PostDataUrl = mandi_api_urlname & "ledger_sync.php?companyid=" + GetSeverCompanyID
        response = PostJson(PostDataUrl, jsonData)

    End Function

    ''' <summary>
    ''' Sends one opening-balance row for each account whose OpBal is non-zero and not Null. Each
    ''' row is dated with GetFinFromDate as stored and posted to the same ledger endpoint as the
    ''' movement rows.
    ''' </summary>
    Public Function GetJsonLedgerOnlyOpBal()

        Dim jsonData As String
        Dim person As New List(Of Dictionary(Of String, Object))

        Dim PostDataUrl As String
        Dim response As String
        Dim rs As Recordset

        rs = cnDAO.OpenRecordset("Select * from Account Where AccountsGroupID IN (Select AccountsGroupID From AccountsGroup Where AccountsGroupID In (16,17) or UnderGroupID IN(16,17))  Order By AccountName")
        While rs.EOF = False
            If IIf(rs!OpBal Is DBNull.Value, 0, rs!OpBal) <> 0 Then
                Dim product = New Dictionary(Of String, Object)()

                product("vi") = 0
                product("vid") = 0
                product("companyid") = GetSeverCompanyID
                product("tt") = ""
                product("ai") = IIf(rs!AccountID Is DBNull.Value, 0, rs!AccountID)
                product("an") = CleanLicString(rs!AccountName) & ""
                ' For a credit, every amount field is positive except amt1, which is negated. bal1
                ' joins the raw number without two-decimal formatting, so 500 shows "500 Cr.".
                If rs!DC = "D" Then
                    product("amt") = IIf(IsDBNull(rs!OpBal), 0, rs!OpBal)
                    product("amt1") = IIf(IsDBNull(rs!OpBal), 0, rs!OpBal)
                    product("dr") = IIf(IsDBNull(rs!OpBal), 0, rs!OpBal)
                    product("cr") = 0
                    product("bal") = IIf(IsDBNull(rs!OpBal), 0, rs!OpBal)
                    product("bal1") = IIf(IsDBNull(rs!OpBal), 0, rs!OpBal) & " Dr."
                Else
                    product("amt") = IIf(IsDBNull(rs!OpBal), 0, rs!OpBal)
                    product("amt1") = -IIf(IsDBNull(rs!OpBal), 0, rs!OpBal)
                    product("cr") = IIf(IsDBNull(rs!OpBal), 0, rs!OpBal)
                    product("dr") = 0
                    product("bal") = IIf(IsDBNull(rs!OpBal), 0, rs!OpBal)
                    product("bal1") = IIf(IsDBNull(rs!OpBal), 0, rs!OpBal) & " Cr."
                End If
                product("dc") = rs!DC & ""
                product("ot5") = ""
                product("om6") = "Opening Balance"
                product("gi") = IIf(IsDBNull(rs!AccountsGroupID), 0, rs!AccountsGroupID)
                product("gn") = CleanLicString(rs!AccountsGroupName)
                product("dt") = GetFinFromDate
                person.Add(product)
            End If
            rs.MoveNext()
        End While
        rs.Close()

        jsonData = Newtonsoft.Json.JsonConvert.SerializeObject(person)
        PostDataUrl = mandi_api_urlname & "ledger_sync.php?companyid=" + GetSeverCompanyID
        response = PostJson(PostDataUrl, jsonData)

    End Function

    ''' <summary>
    ''' The body is an empty JSON object, so the URL and its company id are the only data this
    ''' request carries.
    ''' </summary>
    Public Function GetJsonLedgerDeleteAll()
        Dim jsonData As String
        Dim PostDataUrl As String
        Dim response As String
        jsonData = "{}"

        PostDataUrl = mandi_api_urlname & "ledgerdelete_sync.php?companyid=" + GetSeverCompanyID
        response = PostJson(PostDataUrl, jsonData)
    End Function

    ''' <summary>
    ''' Sends every crate type ordered by name, with the company id as a number.
    ''' </summary>
    Public Function GetJsonCrateType()

        Dim Rs As Recordset
        Dim jsonData As String
        Dim person As New List(Of Dictionary(Of String, Object))
        Dim PostDataUrl As String
        Dim response As String

        Rs = cnDAO.OpenRecordset("Select * from CrateType  Order By CrateTypeName")

        While Rs.EOF = False

            Dim product = New Dictionary(Of String, Object)()
            product("companyid") = Val(GetSeverCompanyID)
            product("cid") = IIf(Rs!CrateTypeID Is DBNull.Value, 0, Rs!CrateTypeID)
            product("cn") = CleanLicString(Rs!CrateTypeName) & ""
            person.Add(product)
            Rs.MoveNext()
        End While
        Rs.Close()

        jsonData = Newtonsoft.Json.JsonConvert.SerializeObject(person)
        PostDataUrl = mandi_api_urlname & "cratetype_sync.php?companyid=" + GetSeverCompanyID
        response = PostJson(PostDataUrl, jsonData)
    End Function

    ''' <summary>
    ''' Posts an empty JSON object to last_synch.php. Load calls this before any data upload.
    ''' </summary>
    Public Function GetLastSynch()
        Dim PostDataUrl As String
        Dim response As String
        Dim jsonData As String
        PostDataUrl = mandi_api_urlname & "last_synch.php?companyid=" + GetSeverCompanyID
        jsonData = "{}"
        response = PostJson(PostDataUrl, jsonData)
    End Function

    ''' <summary>
    ''' Finds the most recent sale date, then sends one summary row per account for that date only.
    ''' With no sales at all, dt falls back to Now, no rows match, and an empty JSON array is
    ''' posted.
    ''' </summary>
    Public Function GetJsonDaySummary()

        Dim Rs As Recordset
        Dim dt As Date
        Dim jsonData As String
        Dim person As New List(Of Dictionary(Of String, Object))
        Dim PostDataUrl As String
        Dim response As String

        Rs = cnDAO.OpenRecordset("SELECT Top 1 EntryDate from [Transaction] Where [TransactionType] IN('Sale','DailySale','Quick Sale')  Order By EntryDate Desc")
        If Rs.EOF = False Then
            dt = Rs!EntryDate
        Else
            dt = Now
        End If
        Rs.Close()


        ' The date literal uses dd-MMM-yy format, so only the calendar day of dt matters.
        Rs = cnDAO.OpenRecordset("SELECT AccountID,AccountName, Sum(Nug) as Nug1,Sum(Weight) as Weight1, Sum(BasicAmount) as Basic, Sum(Commission) as a, Sum(Market) as b, Sum(RDF) as c, Sum(CSC) as d, Sum(Labour) as e, Sum(ON2) as f, Sum(ON10) as g, Sum(Subtotal) as Subtotal1,Sum(CrateAmount)as SubTotal2 from [Transaction] Where EntryDate = #" + Format(dt, "dd-MMM-yy") + "# AND [TransactionType] IN('Sale','DailySale','Quick Sale')  Group By AccountID,AccountName")
        Do While Rs.EOF = False
            Dim product = New Dictionary(Of String, Object)()
            product("companyid") = GetSeverCompanyID
            product("dt") = Format(dt, "dd-MM-yyyy")
            product("ai") = IIf(Rs!AccountID Is DBNull.Value, 0, Rs!AccountID)
            product("an") = CleanLicString(Rs!AccountName) & ""
            product("ng") = IIf(Rs!Nug1 Is DBNull.Value, 0, Rs!Nug1)
            product("wt") = IIf(Rs!Weight1 Is DBNull.Value, 0, Rs!Weight1)
            product("ba") = IIf(Rs!Basic Is DBNull.Value, 0, Rs!Basic)
            ' Adds the commission, market, RDF, CSC and labour sums (aliases a to e). For example,
            ' 10, 5, 2, 1 and 3 give 21.
            product("ea") = IIf(Rs!a Is DBNull.Value, 0, Rs!a) + IIf(Rs!b Is DBNull.Value, 0, Rs!b) + IIf(Rs!c Is DBNull.Value, 0, Rs!c) + IIf(Rs!d Is DBNull.Value, 0, Rs!d) + IIf(Rs!e Is DBNull.Value, 0, Rs!e)
            product("na") = IIf(Rs!Subtotal1 Is DBNull.Value, 0, Rs!Subtotal1)
            person.Add(product)
            Rs.MoveNext()
        Loop
        Rs.Close()

        jsonData = Newtonsoft.Json.JsonConvert.SerializeObject(person)
        PostDataUrl = mandi_api_urlname & "daysummary_sync.php?companyid=" + GetSeverCompanyID
        response = PostJson(PostDataUrl, jsonData)
    End Function

    ''' <summary>
    ''' Sends every item ordered by name as its id and name, with the company id as text.
    ''' </summary>
    Public Function GetJsonItems()

        Dim Rs As Recordset
        Dim jsonData As String
        Dim person As New List(Of Dictionary(Of String, Object))
        Dim PostDataUrl As String
        Dim response As String

        Rs = cnDAO.OpenRecordset("Select * From Items Order By ItemName")

        While Rs.EOF = False
            Dim product = New Dictionary(Of String, Object)()
            product("companyid") = GetSeverCompanyID
            product("id") = IIf(Rs!ItemID Is DBNull.Value, 0, Rs!ItemID)
            product("in") = CleanLicString(Rs!ItemName) & ""
            person.Add(product)
            Rs.MoveNext()
        End While

        Rs.Close()

        jsonData = Newtonsoft.Json.JsonConvert.SerializeObject(person)
        PostDataUrl = mandi_api_urlname & "items_sync.php?companyid=" + GetSeverCompanyID
        response = PostJson(PostDataUrl, jsonData)
    End Function

    ''' <summary>
    ''' Groups LotStock by holder, store, item, lot, date and bill, and sums NugBalance for each
    ''' group. Groups whose sum shows "0.00" at two decimals are skipped, so 0.004 is dropped and
    ''' 12.5 is sent.
    ''' </summary>
    Public Function GetJsonStock()
        Dim Rs As Recordset
        Dim jsonData As String
        Dim person As New List(Of Dictionary(Of String, Object))
        Dim PostDataUrl As String
        Dim response As String

        Rs = cnDAO.OpenRecordset("SELECT StockHolderName,StoreName,ItemName,LotNo,EntryDate,PurchaseBillNo,Sum(NugBalance) as Nug1 From [LotStock] Group By StockHolderName,StoreName,ItemName,LotNo,EntryDate,PurchaseBillNo Order By StockHolderName,ItemName,LotNo,EntryDate")

        While Rs.EOF = False
            If Format(IIf(Rs!Nug1 Is DBNull.Value, 0, Rs!Nug1), "0.00") <> "0.00" Then
                Dim product = New Dictionary(Of String, Object)()
                product("companyid") = GetSeverCompanyID
                product("dt") = Format(Rs!EntryDate, "dd-MM-yyyy")
                product("vn") = Rs!PurchaseBillNo & ""
                product("an") = CleanLicString(Rs!StockHolderName) & ""
                product("sn") = CleanLicString(Rs!StoreName) & ""
                product("in") = CleanLicString(Rs!ItemName) & ""
                product("lt") = CleanLicString(Rs!LotNo) & ""
                product("nb") = IIf(Rs!Nug1 Is DBNull.Value, 0, Rs!Nug1)
                person.Add(product)
            End If
            Rs.MoveNext()
        End While

        Rs.Close()

        jsonData = Newtonsoft.Json.JsonConvert.SerializeObject(person)
        PostDataUrl = mandi_api_urlname & "stock_sync.php?companyid=" + GetSeverCompanyID
        response = PostJson(PostDataUrl, jsonData)
    End Function

End Class
