Imports System.Diagnostics
Imports System.Net
Imports System.Net.Sockets
Imports System.Text.RegularExpressions
Imports Xunit

Public Class WebToolKitTests
    ''' <summary>
    ''' This is the default image tag: a relative getncsimage.aspx src, an empty alt, and the 400 by
    ''' 300 size of bar.cdx.
    ''' </summary>
    Private Const IMAGE_TAG As String = "^<img src=""getncsimage.aspx\?image=Server-[-0-9a-f]+"" alt="""" width=""400"" height=""300"" border=""0"" />"

    <Fact>
    Public Sub ImageAndMapForAPage()
        Dim kit As NSWebToolKit = StandIn.ToolKit(Of NSWebToolKit)()
        Dim html As String = kit.getChartAsImageAndMap("bar.cdx")
        Assert.Matches("^<img src=""getncsimage.aspx\?image=(Server-[-0-9a-f]+)"" usemap=""#\1"" width=""400"" height=""300""", html)
        Assert.Equal(4, Regex.Matches(html, "<area shape=""rect""").Count)
        Assert.Contains("href=""javascript://""", html)

        ' A full page adds the scripts, and a default href other than javascript:// goes to the server and the areas.
        html = kit.getChartAsImageAndMap("bar.cdx", New Hashtable(), "/detail.aspx", True, "/app/image.aspx")
        Assert.StartsWith("<script type=""text/javascript"">", html)
        Assert.Contains("<img src=""/app/image.aspx?image=Server-", html)
        ' The area spanning 145,142 to 197,270 now links to /detail.aspx.
        Assert.Contains("coords=""145,142,197,270"" href=""/detail.aspx""", html)
    End Sub

    <Fact>
    Public Sub ImageAndMapForms()
        Dim kit As NSWebToolKit = StandIn.ToolKit(Of NSWebToolKit)()
        ' An applet type with a codebase variable gives an applet tag for the bar chart class, and
        ' the chart definition is passed in the rcdl param.
        Dim applet As String = kit.getChartAsImageAndMap("bar.cdx", New Hashtable From {{"type", "applet"}, {NSWebToolKit.APPLET_CODEBASE_VARIABLE, "/java"}})
        Assert.StartsWith("<applet code=""netcharts.apps.NFBarchartApp"" codebase=""/java"" width=""400"" height="" 300"">", applet)
        Assert.Contains("<param name='rcdl' value='ChartType = BARCHART;", applet)
        ' Type matching ignores case, and without a codebase variable the codebase is /classes.
        Assert.Contains("codebase=""/classes""", kit.getChartAsImageAndMap("bar.cdx", New Hashtable From {{"type", "Applet"}}))

        Dim variables As New Hashtable From {{"nodataMessage", "<p>No sales yet.</p>"}}
        ' When the chart has no data, the message replaces the chart markup. The call also removes
        ' nodataMessage from the caller's Hashtable.
        Assert.Equal("<p>No sales yet.</p>", kit.getChartAsImageAndMap("empty.cdx", variables))
        Assert.False(variables.Contains("nodataMessage"))
        ' Without a message, a chart with no data is still shown.
        Assert.Contains("width=""300"" height=""200""", kit.getChartAsImageAndMap("empty.cdx"))

        ' SVG yields a lone embed tag of type image/svg+xml, with nothing after it because of the
        ' $ anchor.
        Assert.Matches("^<embed src=""getncsimage.aspx\?image=Server-[-0-9a-f]+"" type=""image/svg\+xml"" width=""400"" height=""300"" />$", kit.getChartAsImageAndMap("bar.cdx", New Hashtable From {{"type", "SVG"}}))
    End Sub

    <Fact>
    Public Sub ImageTagForAPage()
        Dim kit As NSWebToolKit = StandIn.ToolKit(Of NSWebToolKit)()
        Assert.Matches(IMAGE_TAG & "$", kit.getChartAsImageTag("bar.cdx").Trim())
        kit.AccessibilityMode = True
        ' In accessibility mode, the chart's description fills both alt and title, and the year
        ' variable is substituted into that description.
        Assert.Matches(" alt=""Quarterly sales 2026"" title=""Quarterly sales 2026"" ", kit.getChartAsImageTag("bar.cdx", New Hashtable From {{"year", "2026"}}))
        kit.AMChartDescription = "Sales by quarter"
        ' AMChartDescription, once set, takes the place of the description from the chart.
        Assert.Contains(" alt=""Sales by quarter"" title=""Sales by quarter"" ", kit.getChartAsImageTag("bar.cdx"))
    End Sub

    <Fact>
    Public Sub ImageTagForms()
        Dim kit As NSWebToolKit = StandIn.ToolKit(Of NSWebToolKit)()
        ' The third argument replaces the image path, and PDF gives an embed of type
        ' application/pdf.
        Assert.Matches("^<embed src=""/img\?image=Server-[-0-9a-f]+"" type=""application/pdf"" width=""400"" height=""300"" />$", kit.getChartAsImageTag("bar.cdx", New Hashtable From {{"type", "PDF"}}, "/img"))
        Assert.Contains("type=""image/svg+xml""", kit.getChartAsImageTag("bar.cdx", New Hashtable From {{"type", "SVG"}}))
        Dim applet As String = kit.getChartAsImageTag("bar.cdx", New Hashtable From {{"type", "applet"}})
        Assert.StartsWith("<applet code=""netcharts.apps.NFBarchartApp"" codebase=""/classes"" width=""400"" height="" 300"">", applet)
        ' Without a year variable, the title keeps the trailing space where the year would go.
        Assert.Contains("Title = ""Quarterly sales "";", applet)
        ' nodataMessage works for image tags too, and comes back as the whole result, verbatim.
        Assert.Equal("none", kit.getChartAsImageTag("empty.cdx", New Hashtable From {{"nodataMessage", "none"}}))
    End Sub

    <Fact>
    Public Sub DefaultSrcAndTimeoutSettings()
        ' defaultSRC changes the image path for both the tag call and the map call.
        Using New ToolKitSettings("defaultSRC", "/charts/image.ashx")
            Dim kit As NSWebToolKit = StandIn.ToolKit(Of NSWebToolKit)()
            Assert.StartsWith("<img src=""/charts/image.ashx?image=Server-", kit.getChartAsImageTag("bar.cdx"))
            Assert.StartsWith("<img src=""/charts/image.ashx?image=Server-", kit.getChartAsImageAndMap("bar.cdx"))
        End Using

        ' A server that takes the request and never answers is given up after the timeout.
        Dim silent As TcpListener = StandIn.LoopbackListener()
        Dim port As Short = CShort(CType(silent.LocalEndpoint, IPEndPoint).Port)
        Try
            ' The 4 to 20 second range below shows that "5" is taken as seconds.
            Using New ToolKitSettings("timeout", "5")
                Dim watch As Stopwatch = Stopwatch.StartNew()
                Dim kit As New NSToolKit("examples", "localhost", port)
                Dim failure = Assert.Throws(Of NSToolKitException)(Function() kit.getServerReply("bar.cdx"))
                ' The NSToolKitException wraps a WebException whose status is Timeout.
                Assert.Equal(WebExceptionStatus.Timeout, CType(failure.InnerException, WebException).Status)
                ' The lower bound shows the wait really happened, and the upper bound leaves slack
                ' for a slow machine.
                Assert.InRange(watch.Elapsed.TotalSeconds, 4, 20)
            End Using
        Finally
            ' Stopping in Finally releases the port even when an assertion fails.
            silent.Stop()
        End Try
    End Sub
End Class
