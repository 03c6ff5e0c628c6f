Imports System.Text
Imports Xunit

''' <summary>
''' Each test loads a server.chart XML document into ServerGeneratedImage or ServerGeneratedPage and
''' reads its properties. It then saves the object and loads the saved text into a new object, to
''' check that nothing is lost on the way.
''' </summary>
Public Class ChartDocumentTests
    ''' <summary>
    ''' MAP holds one area with every attribute loadImage reads, plus a rect area with no coords, so
    ''' one load checks both the attribute mapping and the dropping of areas without coordinates.
    ''' </summary>
    Private Const MAP As String = "<map name=""server""><area shape=""rect"" coords=""1,2,3,4"" href=""/q1"" target=""_top"" label=""Q1"" selectedItemParam=""p"" selectedItemLabels=""Q1,120"" selectedItemIndex=""3"" highlightClass=""hot"" path=""M0 0"" /><area shape=""rect"" /></map>"

    <Fact>
    Public Sub SavedChartLoadsBackWithImageMapAndDwellSettings()
        ' Construction followed by loadImage covers loading into an existing object; the copy
        ' below uses the constructor that takes the XML directly.
        Dim chart As New ServerGeneratedImage()
        ' Besides width and height, only dwellfontsize and zoomthickness are read back as numbers;
        ' the colours and opacities stay strings, spaces included.
        chart.loadImage("<server.chart>" & MAP & "<image mimetype=""image/png"" width=""400"" height=""300"" chartFile=""bar.cdx"" altText=""Sales"" encoding=""Base64"" dwellrgba=""255, 255, 225, 1"" dwellfontsize=""10"" dwellhighlightfillcolor=""255,0,0"" dwellhighlightfillcoloropacity=""0.5"" zoombordercolor=""0,0,0"" zoombordercoloropacity=""1"" zoomstyle=""2"" zoomthickness=""3"">AQID</image></server.chart>")
        ' The area without coords is skipped.
        Assert.Equal(1, UBound(chart.Map))

        ' saveImage output goes straight into the XML constructor, and every assertion below reads
        ' from the copy, so each one checks that the value is both written and read back.
        Dim copy As New ServerGeneratedImage(chart.saveImage())
        ' The Base64 body must come back as exactly these bytes, which covers encoding on save and
        ' decoding on load.
        Assert.Equal(New Byte() {1, 2, 3}, copy.Image)
        Assert.Equal("image/png", copy.MIMEType)
        Assert.Equal(400, copy.ImageWidth)
        Assert.Equal(300, copy.ImageHeight)
        Assert.Equal("bar.cdx", copy.ChartFile)
        Assert.Equal("Sales", copy.AltText)
        Assert.Equal("255, 255, 225, 1", copy.DwellColor)
        Assert.Equal(10, copy.DwellFontSize)
        ' The source XML sets no dwell font, so this is the value the object holds when the
        ' attribute is absent, carried through the save.
        Assert.Equal("Verdana", copy.DwellFont)
        Assert.Equal("255,0,0", copy.DwellHighlight.FillColor)
        Assert.Equal("0.5", copy.DwellHighlight.FillColorOpacity)
        Assert.Equal(3, copy.Zoom.Thickness)
        ' No legend highlight attributes were given, so LegendHighlight stays Nothing rather than
        ' becoming an empty object.
        Assert.Null(copy.LegendHighlight)
        ' Map(1) is the area with coords, because loading leaves slot 0 of Map empty.
        Dim area As MapElement = copy.Map(1)
        ' Joining the nine fields with "|" checks in one assertion that each attribute lands in
        ' its own property, for example path in HighlightPath and highlightClass in
        ' HighlightClass.
        Assert.Equal("1,2,3,4|/q1|_top|Q1|p|Q1,120|3|hot|M0 0", String.Join("|", area.ShapeCoords, area.URL, area.Target, area.Label, area.SelectedItemParam, area.SelectedItemLabels, area.SelectedItemIndex, area.HighlightClass, area.HighlightPath))
        ' Every load gets a fresh ID, which also names the map.
        Assert.StartsWith("Server-", copy.UniqueID)
        Assert.NotEqual(chart.UniqueID, copy.UniqueID)
        ' MAP named its map "server", yet MapName equals the new UniqueID, so the name read from
        ' the XML is not kept.
        Assert.Equal(copy.UniqueID, copy.MapName)
    End Sub

    <Fact>
    Public Sub ErrorTypesAndEncodings()
        ' No data keeps loading with the error text; an internal error throws.
        Dim noData As New ServerGeneratedImage("<server.chart><error type=""1"">No data</error><map /><image mimetype=""text/cdl"" encoding=""none"">ChartType = BARCHART;</image></server.chart>")
        ' Error type 1 maps to ERROR_NO_DATA, and such a document still loads its map and image.
        Assert.Equal(ServerGeneratedImage.ERROR_NO_DATA, noData.ErrorType)
        Assert.Equal("No data", noData.ErrorText)
        ' With encoding "none" the element text is stored as UTF-16 bytes, so Encoding.Unicode
        ' turns it back into the same string.
        Assert.Equal("ChartType = BARCHART;", Encoding.Unicode.GetString(noData.Image))
        Dim saved As String = noData.saveImage()
        ' saveImage writes the error element back with both its type and its text.
        Assert.Contains("<error type=""1"">No data</error>", saved)
        Assert.Equal(noData.Image, New ServerGeneratedImage(saved).Image)

        ' An error element without a type attribute is an internal error: the constructor throws,
        ' and the message is the element text after "loadImage Error: ".
        Dim internalError = Assert.Throws(Of NSToolKitException)(Function() New ServerGeneratedImage("<server.chart><error>broken</error><image encoding=""none"" mimetype=""x"" /></server.chart>"))
        Assert.Equal("loadImage Error: broken", internalError.Message)
        ' A document with no image element is refused.
        Assert.Throws(Of NSToolKitException)(Function() New ServerGeneratedImage("<server.chart><map /></server.chart>"))
        ' "hex" is not a scheme the loader accepts, so the load throws even though the body is
        ' valid hex.
        Assert.Throws(Of NSToolKitException)(Function() New ServerGeneratedImage("<server.chart><image mimetype=""image/png"" encoding=""hex"">00</image></server.chart>"))
        ' An image without a mimetype is refused, even with an accepted encoding.
        Assert.Throws(Of NSToolKitException)(Function() New ServerGeneratedImage("<server.chart><image encoding=""none"">x</image></server.chart>"))
        ' Malformed XML, here an unclosed root, reports the parser's line position inside the
        ' toolkit's error text.
        Dim parseError = Assert.Throws(Of NSToolKitException)(Function() New ServerGeneratedImage("<server.chart>"))
        Assert.StartsWith("NetCharts Server .NET Toolkit Error: loadImage Error: (line: 1", parseError.Message)
        ' Without a scheme that loadImage reads, the saved image does not load back.
        Dim unsaved As New ServerGeneratedImage() With {.Image = New Byte() {65, 0}, .MIMEType = "image/png"}
        ' saveImage runs inside the lambda, so this holds whether saving or the load that follows
        ' throws; EncodingScheme was never set on unsaved.
        Assert.Throws(Of NSToolKitException)(Function() New ServerGeneratedImage(unsaved.saveImage()))
    End Sub

    <Fact>
    Public Sub ServerPageKeepsItsHtmlAndImage()
        ' The page HTML sits in a CDATA section, so its markup is not parsed as part of the
        ' server.chart document.
        Dim page As New ServerGeneratedPage("<server.chart><html><![CDATA[<html><body><img src=""c1.png"" usemap=""#m""/><a href=""c1.png"">x</a></body></html>]]></html><image mimetype=""image/png"" chartFile=""bar.cdx"" altText=""Sales"" encoding=""Base64"">AQID</image></server.chart>")
        ' getHTMLFragment returns only what lies between the body tags, without the html and body
        ' wrappers.
        Assert.Equal("<img src=""c1.png"" usemap=""#m""/><a href=""c1.png"">x</a>", page.getHTMLFragment())
        ' setImageSourceTag returns True when it found an image source to replace.
        Assert.True(page.setImageSourceTag("/img/1.png"))
        ' Every use of the old source is replaced.
        Assert.Equal("<img src=""/img/1.png"" usemap=""#m""/><a href=""/img/1.png"">x</a>", page.getHTMLFragment())

        Dim copy As New ServerGeneratedPage(page.savePage())
        ' HTML still holds the whole document, while getHTMLFragment trims it to the body.
        Assert.Equal(page.HTML, copy.HTML)
        Assert.Equal(New Byte() {1, 2, 3}, copy.Image)
        Assert.Equal("image/png|bar.cdx|Sales", String.Join("|", copy.MIMEType, copy.ChartFile, copy.AltText))
    End Sub

    <Fact>
    Public Sub ServerPageRules()
        Dim page As New ServerGeneratedPage()
        ' With no HTML there is no source to replace, so the call returns False.
        Assert.False(page.setImageSourceTag("x.png"))
        Assert.Equal("", page.getHTMLFragment())
        ' Upper-case BODY tags and a single-quoted src give an empty fragment and no replacement,
        ' unlike the lower-case, double-quoted page in the test above.
        page.HTML = "<BODY><img src='a.png'></BODY>"
        Assert.Equal("", page.getHTMLFragment())
        Assert.False(page.setImageSourceTag("x.png"))
        ' Only Base64 and none load; savePage fails without an image.
        Assert.Throws(Of NSToolKitException)(Function() page.savePage())
        ' Each of these four loads breaks one rule: an unknown encoding, no image element, no
        ' mimetype, and XML that does not parse.
        Assert.Throws(Of NSToolKitException)(Sub() page.loadPage("<server.chart><image mimetype=""a"" encoding=""uu"">x</image></server.chart>"))
        Assert.Throws(Of NSToolKitException)(Sub() page.loadPage("<server.chart><html>x</html></server.chart>"))
        Assert.Throws(Of NSToolKitException)(Sub() page.loadPage("<server.chart><image encoding=""none"">x</image></server.chart>"))
        Assert.Throws(Of NSToolKitException)(Sub() page.loadPage("<server.chart"))
        ' Setting EncodingScheme to "none" lets the saved page load back, with Image holding
        ' UTF-16 text.
        page.EncodingScheme = "none"
        page.Image = Encoding.Unicode.GetBytes("RCDL")
        page.MIMEType = "text/cdl"
        Dim copy As New ServerGeneratedPage(page.savePage())
        Assert.Equal("RCDL", Encoding.Unicode.GetString(copy.Image))
    End Sub
End Class
