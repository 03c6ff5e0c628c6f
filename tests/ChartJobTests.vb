Imports System.Drawing
Imports System.Drawing.Imaging
Imports System.IO
Imports System.Text
Imports Xunit

''' <summary>
''' NSToolKit is run against the chart server that StandIn gives, and the tests check the images,
''' pages, PDF bytes and cache changes it produces; files go under a temp folder for each test.
''' </summary>
Public Class ChartJobTests
    ''' <summary>
    ''' xUnit makes a new instance for each test, so the GUID gives every test its own folder, which
    ''' the test deletes when done.
    ''' </summary>
    Private ReadOnly folder As String = Path.Combine(Path.GetTempPath(), "ncs-" & Guid.NewGuid().ToString())

    ''' <summary>
    ''' Image.FromStream detects the format from the bytes themselves, so RawFormat shows what was
    ''' actually written, whatever the file extension.
    ''' </summary>
    Private Shared Function Picture(ByVal bytes As Byte()) As Image
        Return Image.FromStream(New MemoryStream(bytes))
    End Function

    <Fact>
    Public Sub SaveChartWritesAnImageOfTheAskedTypeAndSize()
        Dim kit As NSToolKit = StandIn.ToolKit(Of NSToolKit)()
        ' The test never creates the folder, so saveChart must create it; the "deep" path below
        ' checks a nested level as well.
        Dim png As String = Path.Combine(folder, "bar.png")
        ' With no options the chart is saved as PNG at 400 by 300, the same size getChart reports
        ' for bar.cdx.
        Assert.True(kit.saveChart("bar.cdx", png))
        Using saved As Image = Picture(File.ReadAllBytes(png))
            Assert.Equal(ImageFormat.Png, saved.RawFormat)
            Assert.Equal(New Size(400, 300), saved.Size)
        End Using
        Dim jpg As String = Path.Combine(folder, "deep", "bar.jpg")
        ' The type, width and height entries, all given as strings, override the format and size.
        kit.saveChart("bar.cdx", jpg, New Hashtable From {{"type", "JPEG"}, {"width", "200"}, {"height", "100"}})
        Using saved As Image = Picture(File.ReadAllBytes(jpg))
            Assert.Equal(ImageFormat.Jpeg, saved.RawFormat)
            Assert.Equal(New Size(200, 100), saved.Size)
        End Using
        ' The recursive delete removes both images and the nested directory.
        Directory.Delete(folder, True)
    End Sub

    <Fact>
    Public Sub GetChartGivesTheImageWithItsMap()
        ' The year variable reaches the server, and its value shows up in AltText below.
        Dim chart As ServerGeneratedImage = StandIn.ToolKit(Of NSToolKit)().getChart("bar.cdx", New Hashtable From {{"year", "2026"}})
        Using drawn As Image = Picture(chart.Image)
            Assert.Equal(New Size(400, 300), drawn.Size)
        End Using
        Assert.Equal("image/png|400|300|Quarterly sales 2026|bar.cdx", String.Join("|", chart.MIMEType, chart.ImageWidth, chart.ImageHeight, chart.AltText, chart.ChartFile))
        ' Slot 0 is empty, so UBound 4 means four areas, with Map(n) holding quarter n, as the
        ' labels show.
        Assert.Equal(4, UBound(chart.Map))
        Assert.Equal("Q1: 120|http://localhost/sales?quarter=1|Q1|0", String.Join("|", chart.Map(1).Label, chart.Map(1).URL, chart.Map(1).SelectedItemParam, chart.Map(1).SelectedItemIndex))
        Assert.Equal("Q3: 150", chart.Map(3).Label)
        Assert.Equal("255,200,0", chart.DwellHighlight.FillColor)
        ' The highest bar reaches the top of the plot.
        Assert.Equal("30", chart.Map(3).ShapeCoords.Split(","c)(1))

        ' The third argument, False, asks for the chart without an image map.
        Dim unmapped As ServerGeneratedImage = StandIn.ToolKit(Of NSToolKit)().getChart("bar.cdx", New Hashtable(), False)
        ' Without its image map the chart still saves, and loads back with its image.
        Assert.Equal(unmapped.Image, New ServerGeneratedImage(unmapped.saveImage()).Image)
    End Sub

    <Fact>
    Public Sub DrillDownChartIsSavedWithItsPage()
        Dim kit As NSToolKit = StandIn.ToolKit(Of NSToolKit)()
        Dim png As String = Path.Combine(folder, "bar.png")
        ' This overload writes the image to png and returns HTML whose img src is the third
        ' argument, not the file path.
        Dim page As String = kit.getChart("bar.cdx", png, "charts/bar.png")
        Using saved As Image = Picture(File.ReadAllBytes(png))
            Assert.Equal(New Size(400, 300), saved.Size)
        End Using
        Directory.Delete(folder, True)

        Assert.StartsWith("<script type=""text/javascript"">", page)
        Assert.Matches("<img src=""charts/bar.png"" usemap=""#(Server-[-0-9a-f]+)"" width=""400"" height=""300"" alt="""" border=""0"" />", page)
        ' Every call makes a fresh Server- ID for the map, so the test captures it from usemap and
        ' uses it in the checks that follow.
        Dim mapName As String = RegularExpressions.Regex.Match(page, "usemap=""#(Server-[^""]+)""").Groups(1).Value
        ' The dwell font and sizes are the defaults (Verdana, 8), while the highlight fill colour
        ' comes from the chart.
        Assert.Contains("RasterConfigs['" & mapName & "'] = new RasterConfig({DwellColor: '', DwellFont: 'Verdana', DwellFontColor: '0, 0, 0, 1', DwellFontSize: 8, DwellAlignment: 'center', DwellBorderSize: 1, DwellBorderColor: '', DwellHighlight: {FillColor: '255,200,0', FillColorOpacity: '0.5'", page)
        ' Each handler looks up RasterConfigs by the same name that the map and usemap carry,
        ' first highlighting and then showing the area's label.
        Assert.Contains("<map name=""" & mapName & """><area shape=""rect"" coords=""58,78,110,270"" href=""http://localhost/sales?quarter=1"" onMouseOver=""RasterConfigs['" & mapName & "'].highlight(this,'dwellHighlight');RasterConfigs['" & mapName & "'].showLabel(this,'Q1: 120');"" onMouseOut=""RasterConfigs['" & mapName & "'].removeHighlight(this,'dwellHighlight');RasterConfigs['" & mapName & "'].hideLabel(this);""", page)
        Assert.Equal(4, RegularExpressions.Regex.Matches(page, "<area ").Count)

        ' In accessibility mode the areas carry the template as alt, and the image the chart's alt text.
        kit.AccessibilityMode = True
        ' @param@ is replaced for each area with that area's SelectedItemParam, which is Q2 for
        ' the second bar.
        kit.AMActiveLabelTextTemplate = "Sales of @param@"
        page = kit.getChart("bar.cdx", png, "bar.png", New Hashtable From {{"year", "2026"}})
        ' In accessibility mode the img alt is the chart's alt text rather than empty.
        Assert.Contains("alt=""Quarterly sales 2026""", page)
        Assert.Contains(" alt=""Sales of Q2"" title=""Sales of Q2""", page)
        Directory.Delete(folder, True)

        ' An empty image path and an empty src are both refused.
        Assert.Throws(Of NSToolKitException)(Function() kit.getChart("bar.cdx", "", "bar.png"))
        Assert.Throws(Of NSToolKitException)(Function() kit.getChart("bar.cdx", png, ""))
    End Sub

    <Fact>
    Public Sub ChartPageHoldsHtmlAndImage()
        Dim kit As NSToolKit = StandIn.ToolKit(Of NSToolKit)()
        Dim page As ServerGeneratedPage = kit.getChartPage("bar.cdx")
        ' Without an image URL the src is a 32-hex-digit name ending in .png, and the map is named
        ' "chart", not a Server- ID.
        Assert.Matches("^<img src=""[0-9a-f]{32}\.png"" usemap=""#chart"" width=""400"" height=""300"" border=""0"" /><map name=""chart""><area shape=""rect"" coords=""58,78,110,270""", page.getHTMLFragment())
        Using drawn As Image = Picture(page.Image)
            Assert.Equal(ImageFormat.Png, drawn.RawFormat)
        End Using
        ' Type JPG gives the MIME type image/jpeg, and the third argument becomes the src.
        page = kit.getChartPage("bar.cdx", New Hashtable From {{"type", "JPG"}}, "/images/bar.jpg")
        Assert.StartsWith("<img src=""/images/bar.jpg"" usemap=""#chart""", page.getHTMLFragment())
        Assert.Equal("image/jpeg", page.MIMEType)
    End Sub

    <Fact>
    Public Sub PdfReportIsMadeFromTheReportFile()
        Dim kit As NSToolKit = StandIn.ToolKit(Of NSToolKit)()
        ' The bytes are read as ASCII because PDF syntax is ASCII; "(...) Tj" is the text-showing
        ' operator, with the year substituted into the title.
        Dim report As String = Encoding.ASCII.GetString(kit.getPDFReport("report.pgl", New Hashtable From {{"year", "2026"}}))
        Assert.StartsWith("%PDF-", report)
        Assert.Contains("(Sales report 2026) Tj", report)
        Assert.EndsWith("%%EOF" & vbLf, report)
        Dim pdf As String = Path.Combine(folder, "report.pdf")
        ' Without variables the report still holds data lines such as "North: 120".
        Assert.True(kit.savePDFReport("report.pgl", pdf))
        Assert.Contains("(North: 120) Tj", File.ReadAllText(pdf))
        Directory.Delete(folder, True)
    End Sub

    <Fact>
    Public Sub ImageCacheOfAProjectIsPurged()
        Dim kit As NSToolKit = StandIn.ToolKit(Of NSToolKit)()
        kit.getChart("bar.cdx")
        ' Drawing a chart leaves cached images under the toolkit's project name.
        Assert.NotEqual(0, StandIn.Server.CachedImages("examples"))
        kit.purgeImageCache("examples")
        Assert.Equal(0, StandIn.Server.CachedImages("examples"))
        ' An empty name is refused outright rather than taken as the toolkit's own project.
        Assert.Equal("purgeImageCache: Invalid Project Name.", Assert.Throws(Of NSToolKitException)(Sub() kit.purgeImageCache("")).Message)

        ' Without a name, the images of the toolkit's own project go, and no other project's.
        Dim rootKit As NSToolKit = StandIn.ToolKit(Of NSToolKit)("")
        rootKit.saveChart("examples/bar.cdx", Path.Combine(folder, "bar.png"))
        kit.saveChart("bar.cdx", Path.Combine(folder, "bar.png"))
        Assert.NotEqual(0, StandIn.Server.CachedImages("examples"))
        kit.purgeImageCache()
        Assert.Equal(0, StandIn.Server.CachedImages("examples"))
        Assert.NotEqual(0, StandIn.Server.CachedImages(""))
        Directory.Delete(folder, True)
    End Sub

    <Fact>
    Public Sub ChartRequestErrors()
        Dim kit As NSToolKit = StandIn.ToolKit(Of NSToolKit)()
        Dim missing = Assert.Throws(Of NSToolKitException)(Function() kit.getChart("missing.cdx"))
        Assert.IsType(Of Net.WebException)(missing.InnerException)
        Assert.Throws(Of NSToolKitException)(Function() kit.getServerReply(""))
        ' A toolkit built with only a project name fails its request, and the failure is wrapped
        ' in NSToolKitException.
        Assert.Throws(Of NSToolKitException)(Function() New NSToolKit("examples").getChart("bar.cdx"))
        ' A type the server cannot draw is refused.
        Assert.Throws(Of NSToolKitException)(Function() kit.getChart("bar.cdx", New Hashtable From {{"type", "WBMP"}}))
    End Sub
End Class
