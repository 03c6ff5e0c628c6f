Imports System.Data
Imports System.IO
Imports System.Text
Imports Xunit

''' <summary>
''' These tests cover the toolkit's data-side calls: HTML tables, the data cache, NDS data in each
''' form, raw server replies, and the building of connection URLs.
''' </summary>
Public Class DataJobTests
    ''' <summary>
    ''' The XML declaration uses double quotes, unlike DataConversion's single-quoted one, so
    ''' equality with this text shows the server's text is passed through unchanged.
    ''' </summary>
    Private Const SALES_NCXML As String = "<?xml version=""1.0""?><nds><data><r><c v=""Region"" /><c v=""Sales"" /></r><r><c v=""North"" /><c v=""120"" /></r><r><c v=""South"" /><c v=""80"" /></r></data></nds>"

    <Fact>
    Public Sub TablesComeFromTheTemplateOrTheDataTable()
        Dim kit As NSToolKit = StandIn.ToolKit(Of NSToolKit)()
        ' The tableID, tableName and tableStyle variables become the table's id, name and style
        ' attributes.
        Dim html As String = kit.getTable("sales.tbl", New Hashtable From {{"tableID", "t1"}, {"tableName", "sales"}, {"tableStyle", "width: 150px"}})
        Assert.StartsWith("<table id=""t1"" name=""sales"" style=""width: 150px"">", html)
        ' Without resolved styles, header cells get the class ncsHeader and data cells ncsCell.
        Assert.Contains("<tr><th class=""ncsHeader"">Region</th><th class=""ncsHeader"">Sales</th></tr>", html)
        Assert.Contains("<tr><td class=""ncsCell"">North</td><td class=""ncsCell"">120</td></tr>", html)

        Dim data As New DataTable()
        data.Columns.Add("City")
        data.Rows.Add("Köln")
        ' tableResolveStyles set to "true" writes the style rules inline instead of class names.
        Dim variables As New Hashtable From {{"tableResolveStyles", "true"}}
        ' Passing a DataTable replaces the template's data, so the server's rows, such as North,
        ' are absent.
        html = kit.getTable("sales.tbl", data, variables)
        Assert.Contains("<th style=""font-weight: bold; background-color: rgb(221, 221, 221)"">City</th>", html)
        Assert.Contains("<td style=""padding: 2px 6px"">Köln</td>", html)
        Assert.DoesNotContain("North", html)
        ' getTable writes into the caller's Hashtable, setting tableDataSource to the data cache
        ' page.
        Assert.Equal("/DATACACHE.nds", variables("tableDataSource"))
        ' The same variables serve a second table with other data.
        data.Rows(0)(0) = "Bonn"
        ' variables still holds tableDataSource from the first call, yet the new row shows, so the
        ' old entry does not win.
        Assert.Contains(">Bonn</td>", kit.getTable("sales.tbl", data, variables))
    End Sub

    <Fact>
    Public Sub DataCacheGivesBackWhatWasPutInEachForm()
        Dim kit As NSToolKit = StandIn.ToolKit(Of NSToolKit)()
        kit.putDataCacheEntry("array", New Object(,) {{"Region", "Sales"}, {"North", "120"}, {"South", "80"}}, 5)
        ' An array entry comes back as NCXML with the single-quoted declaration that
        ' DataConversion writes.
        Assert.Equal("<?xml version='1.0'?><nds><data><r><c v=""Region"" /><c v=""Sales"" /></r><r><c v=""North"" /><c v=""120"" /></r><r><c v=""South"" /><c v=""80"" /></r></data></nds>", kit.getDataCacheEntryAsNCXML("array"))

        ' The CSV overload takes its delimiter before the lifespan, and the same delimiter is
        ' passed again to read the entry back.
        kit.putDataCacheEntry("csv", "Region;Sales" & vbCrLf & "North;120", ";", 5)
        Assert.Equal("Region;Sales" & vbNewLine & "North;120", kit.getDataCacheEntryAsCSV("csv", ";"))
        Assert.Equal(New Object(,) {{"Region", "Sales"}, {"North", "120"}}, kit.getDataCacheEntryAsArray("csv"))

        ' True makes row 0 the column names, and "Sales" names the table.
        Dim table As DataTable = kit.getDataCacheEntry("array", True, "Sales")
        ' A DataTable stored with headers puts its column names back as the first row, as the CSV
        ' shows.
        kit.putDataCacheEntry("table", table, 5)
        Assert.Equal("Region,Sales" & vbNewLine & "North,120" & vbNewLine & "South,80", kit.getDataCacheEntryAsCSV("table"))
        ' With False the column names are not stored, so on reading back the columns get generated
        ' names and the first row is North.
        kit.putDataCacheEntry("rows", table, 5, False)
        Assert.Equal("North", kit.getDataCacheEntry("rows").Rows(0)("C1"))

        kit.putDataCacheEntry("ncxml", SALES_NCXML, 5)
        ' NCXML is stored as given, keeping its double-quoted declaration.
        Assert.Equal(SALES_NCXML, kit.getDataCacheEntryAsNCXML("ncxml"))
    End Sub

    <Fact>
    Public Sub DataCacheChecksKeyLifespanAndInput()
        Dim kit As NSToolKit = StandIn.ToolKit(Of NSToolKit)()
        ' Each message starts with the method name, followed by what was invalid.
        Assert.Equal("putDataCacheEntry: Invalid cacheKey.", Assert.Throws(Of NSToolKitException)(Sub() kit.putDataCacheEntry("", SALES_NCXML, 5)).Message)
        ' A negative lifespan is refused; zero is accepted further down.
        Assert.Equal("putDataCacheEntry: Invalid lifeSpan.", Assert.Throws(Of NSToolKitException)(Sub() kit.putDataCacheEntry("k", SALES_NCXML, -1)).Message)
        ' Empty NCXML is refused, and the CSV overload that follows refuses empty text too.
        Assert.Equal("putDataCacheEntry: Invalid NCXML.", Assert.Throws(Of NSToolKitException)(Sub() kit.putDataCacheEntry("k", "", 5)).Message)
        Assert.Throws(Of NSToolKitException)(Sub() kit.putDataCacheEntry("k", "", ",", 5))
        ' CType picks the overload that receives Nothing; a bare Nothing would match several.
        Assert.Throws(Of NSToolKitException)(Sub() kit.putDataCacheEntry("k", CType(Nothing, Object(,)), 5))
        Assert.Throws(Of NSToolKitException)(Sub() kit.putDataCacheEntry("k", CType(Nothing, DataTable), 5))
        Assert.Equal("getDataCacheEntryAsNCXML: Invalid cacheKey.", Assert.Throws(Of NSToolKitException)(Function() kit.getDataCacheEntryAsNCXML("")).Message)
        ' A key never put, and one whose lifespan has run out, are not found.
        Assert.Throws(Of NSToolKitException)(Function() kit.getDataCacheEntry("never-put"))
        ' A lifespan of 0 is accepted, but the entry has already run out by the next read.
        kit.putDataCacheEntry("gone", SALES_NCXML, 0)
        Assert.Throws(Of NSToolKitException)(Function() kit.getDataCacheEntryAsCSV("gone"))
    End Sub

    <Fact>
    Public Sub ServerDataComesBackInEachForm()
        Dim kit As NSToolKit = StandIn.ToolKit(Of NSToolKit)()
        Assert.Equal(SALES_NCXML, kit.getNDSDataAsNCXML("sales.ndx"))
        ' Nothing stands for no variables, and the third argument is the delimiter of the CSV.
        Assert.Equal("Region|Sales" & vbNewLine & "North|120" & vbNewLine & "South|80", kit.getNDSDataAsCSV("sales.ndx", Nothing, "|"))
        Assert.Equal(New Object(,) {{"Region", "Sales"}, {"North", "120"}, {"South", "80"}}, kit.getNDSDataAsArray("sales.ndx"))
        Dim table As DataTable = kit.getNDSData("sales.ndx", New Hashtable(), "Sales", True)
        Assert.Equal("Sales", table.TableName)
        Assert.Equal("80", table.Rows(1)("Sales"))
        ' By default there is no header, so "Region" is data in column C1.
        Assert.Equal("Region", kit.getNDSData("sales.ndx").Rows(0)("C1"))
        ' "output" is the toolkit's own key, so a table that holds it, as one reused for a second request does, still gives NCXML.
        Assert.Equal(SALES_NCXML, kit.getNDSDataAsNCXML("sales.ndx", New Hashtable From {{"output", "local"}}))
    End Sub

    <Fact>
    Public Sub RawReplyIsTheServerFile()
        Dim kit As NSToolKit = StandIn.ToolKit(Of NSToolKit)()
        ' The expected text is read straight from the projects folder, so Content must be the
        ' file's UTF-8 bytes with no conversion.
        Dim expected As String = File.ReadAllText(Path.Combine(ChartServer.ChartServer.DefaultProjectsFolder, "examples", "sales.ndx"))
        Dim reply As ServerReply = kit.getServerReply("sales.ndx")
        Assert.Equal(200, reply.StatusCode)
        Assert.Equal("text/csv; charset=utf-8", reply.ContentType)
        Assert.Equal(Encoding.UTF8.GetBytes(expected), reply.Content)
        Assert.Equal(expected, kit.getServerReplyAsString("sales.ndx"))

        Dim requester As New HttpRequester()
        ' PerformRequest takes the host, port, project, file and a query string, and returns the
        ' body bytes.
        Assert.Equal(Encoding.UTF8.GetBytes(expected), requester.PerformRequest("localhost", StandIn.Port, "examples", "sales.ndx", ""))
        Assert.Equal("text/csv; charset=utf-8", requester.ContentType)
        ' ContentLength is compared with the string's length, which equals the UTF-8 byte count
        ' when every character is one byte.
        Assert.Equal(CLng(expected.Length), requester.ContentLength)
        Assert.Equal("", requester.ErrorText)
        Assert.Equal(Encoding.UTF8.GetBytes(expected), requester.PerformRequest("localhost", StandIn.Port, "examples", "sales.ndx", "", "user", "secret"))

        ' A reply without a Content-Length is read to its end.
        Dim plain As Net.Sockets.TcpListener = StandIn.LoopbackListener()
        ' The task accepts one client, reads request lines up to the blank line, sends an HTTP/1.0
        ' reply without Content-Length, and closes, which ends the body.
        Threading.Tasks.Task.Run(Sub()
                                     Using client As Net.Sockets.TcpClient = plain.AcceptTcpClient(), stream As Net.Sockets.NetworkStream = client.GetStream()
                                         Dim request As New StreamReader(stream)
                                         ' ReadLine gives Nothing at the end of the stream, and in
                                         ' VB Nothing <> "" is False, so the loop also stops if
                                         ' the client closes early.
                                         While request.ReadLine() <> ""
                                         End While
                                         ' The reply is built with ASCII, so the expected body
                                         ' below is compared as ASCII bytes.
                                         Dim answer As Byte() = Encoding.ASCII.GetBytes("HTTP/1.0 200 OK" & vbCrLf & "Content-Type: text/plain" & vbCrLf & vbCrLf & expected)
                                         stream.Write(answer, 0, answer.Length)
                                     End Using
                                 End Sub)
        ' The port is read from the listener's LocalEndpoint, not fixed in the test.
        Assert.Equal(Encoding.ASCII.GetBytes(expected), requester.PerformRequest("localhost", CType(plain.LocalEndpoint, Net.IPEndPoint).Port, "examples", "sales.ndx", ""))
        ' -1 marks a reply that had no Content-Length header.
        Assert.Equal(-1L, requester.ContentLength)
        plain.Stop()
    End Sub

    <Fact>
    Public Sub ConnectionUrlIsBuiltFromItsParts()
        ' Spaces in the project and the file become "+", and port 80 with http is left out of the
        ' URL.
        Assert.Equal("http://ncs/projects/my+project/sub/a+b.cdx", HttpRequester.GenerateConnectionURL("ncs", 80, "my project", "sub/a b.cdx", False))
        ' Leading slashes on the project and the file are dropped, and https keeps its non-default
        ' port 8001.
        Assert.Equal("https://ncs:8001/projects/p/bar.cdx", HttpRequester.GenerateConnectionURL("ncs", 8001, "/p", "/bar.cdx", True))
        ' The data cache page and an empty project take no project path.
        Assert.Equal("http://ncs:8001/DATACACHE", HttpRequester.GenerateConnectionURL("ncs", 8001, "p", "/DATACACHE", False))
        Assert.Equal("http://ncs:8001/bar.cdx", HttpRequester.GenerateConnectionURL("ncs", 8001, "", "bar.cdx", False))
    End Sub
End Class
