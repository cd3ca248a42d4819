' Stand-in for the company's sync web server, which is another program and can't be had here.
' It takes MandiSynch's uploads on HttpListener and keeps each company's data as JSON files:
' <folder>/<companyid>/<script name>.json. Run: mono SyncServer.exe [prefix] [folder]
Imports System.IO
Imports System.Net
Imports System.Text
Imports Newtonsoft.Json.Linq

Module SyncServer
    ' Scripts whose posted array replaces the company's rows.
    Private ReadOnly Replacing As String() = {"account_sync", "crate_sync", "cratetype_sync", "items_sync", "daysummary_sync", "stock_sync"}

    Sub Main(ByVal args As String())
        Dim prefix As String = If(args.Length > 0, args(0), "http://127.0.0.1:8080/mandi/upload13/")
        Dim folder As String = If(args.Length > 1, args(1), "syncdata")
        Dim listener As New HttpListener()
        listener.Prefixes.Add(prefix)
        listener.Start()
        Console.WriteLine("Sync server stand-in on " & prefix & ", data in " & Path.GetFullPath(folder))
        Do
            Dim context As HttpListenerContext = listener.GetContext()
            Dim status As Integer = 200
            Dim body As String = Store(context.Request, folder, status)
            Dim bytes As Byte() = Encoding.UTF8.GetBytes(body)
            context.Response.StatusCode = status
            context.Response.ContentType = "application/json"
            context.Response.OutputStream.Write(bytes, 0, bytes.Length)
            context.Response.Close()
        Loop
    End Sub

    ''' <summary>Does one script's work and gives the answer's body; status is set for an error.</summary>
    Private Function Store(ByVal request As HttpListenerRequest, ByVal folder As String, ByRef status As Integer) As String
        Dim script As String = Path.GetFileName(request.Url.AbsolutePath)
        Dim name As String = Path.GetFileNameWithoutExtension(script)
        Dim companyid As String = request.QueryString("companyid")
        Console.Write(script & " companyid=" & companyid & ": ")
        Dim text As String
        Using reader As New StreamReader(request.InputStream, Encoding.UTF8)
            text = reader.ReadToEnd()
        End Using

        Dim reason As String = Nothing
        Dim id As Long
        Dim posted As JToken = Nothing
        If Not script.EndsWith(".php") OrElse Not (Array.IndexOf(Replacing, name) >= 0 OrElse name = "ledger_sync" OrElse name = "ledgerdelete_sync" OrElse name = "last_synch") Then
            status = 404
            reason = "No such script: " & script
        ElseIf Not Long.TryParse(companyid, id) Then
            reason = "companyid is missing or not a number"
        Else
            Try
                posted = JToken.Parse(text)
            Catch ex As Newtonsoft.Json.JsonReaderException
                reason = "Body is not JSON: " & ex.Message
            End Try
            If reason Is Nothing AndAlso (Array.IndexOf(Replacing, name) >= 0 OrElse name = "ledger_sync") AndAlso Not TypeOf posted Is JArray Then reason = "Body is not a JSON array"
        End If
        If reason IsNot Nothing Then
            If status = 200 Then status = 400
            Console.WriteLine(status & " " & reason)
            Return reason
        End If

        Dim dir As String = Path.Combine(folder, id.ToString())
        Directory.CreateDirectory(dir)
        Dim stored As JToken = posted
        If name = "last_synch" Then
            stored = New JObject(New JProperty("lastsynch", DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss")))
        ElseIf name = "ledgerdelete_sync" Then
            name = "ledger_sync"
            stored = New JArray()
        ElseIf name = "ledger_sync" Then
            Dim file As String = Path.Combine(dir, "ledger_sync.json")
            stored = If(IO.File.Exists(file), JArray.Parse(IO.File.ReadAllText(file)), New JArray())
            For Each row As JToken In posted
                CType(stored, JArray).Add(row)
            Next
        End If
        IO.File.WriteAllText(Path.Combine(dir, name & ".json"), stored.ToString())
        Dim rows As Integer = If(TypeOf posted Is JArray, CType(posted, JArray).Count, 0)
        Console.WriteLine(rows & " rows")
        Return "{""status"":""ok"",""rows"":" & rows & "}"
    End Function
End Module
