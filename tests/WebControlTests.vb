Imports System.IO
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports Xunit

Public Class WebControlTests
    Private Shared Function Rendered(ByVal control As WebControl) As String
        Dim text As New StringWriter()
        ' The control renders through an HtmlTextWriter into a StringWriter, so its exact markup
        ' can be compared.
        control.RenderControl(New HtmlTextWriter(text))
        Return text.ToString()
    End Function

    Private Shared Function Chart() As NSWebChart
        ' Each call builds a fresh control aimed at the StandIn port. The template is named
        ' without an extension, and Width, Height and ToolTip become the img attributes.
        Return New NSWebChart() With {.Server = "localhost", .Port = StandIn.Port, .Project = "examples", .ChartFile = "bar", .ImageReturnPath = "/getncsimage.aspx", .Width = Unit.Pixel(400), .Height = Unit.Pixel(300), .ToolTip = "Sales by quarter"}
    End Function

    <Fact>
    Public Sub ChartControlShowsTheChartWithLabels()
        Dim control As NSWebChart = Chart()
        Dim html As String = Rendered(control)
        Assert.StartsWith("<script type=""text/javascript"">", html)
        ' The backreference \1 makes the usemap name equal the image id in the src, so the image
        ' and its map come from the same server reply.
        Assert.Matches("<img src=""/getncsimage.aspx\?image=(Server-[-0-9a-f]+)"" usemap=""#\1"" width=""400"" height=""300"" alt=""Sales by quarter""", html)
        Assert.Contains(".showLabel(this,'Q3: 150');", html)
        ' Rendering turns "bar" into "bar.cdx" and leaves that value in the ChartFile property.
        Assert.Equal("bar.cdx", control.ChartFile)
        ' A second render, as on a postback, shows the chart again.
        Assert.Contains(".showLabel(this,'Q3: 150');", Rendered(control))

        ' Without active labels only the image tag is written.
        control = Chart()
        ' With labels off, no script is written. The img tag then starts the output, puts alt
        ' before width and height, and adds border="0".
        control.GenerateActiveLabels = False
        control.ImageType = NSWebChart.ImageTypeChoice.JPG
        control.Width = Unit.Pixel(200)
        html = Rendered(control)
        Assert.Matches("^<img src=""/getncsimage.aspx\?image=Server-[-0-9a-f]+"" alt=""Sales by quarter"" width=""200"" height=""300"" border=""0"" />", html)
        ' The JPG choice is stored in Variables under "type" as the upper-case name.
        Assert.Equal("JPG", control.Variables("type"))
    End Sub

    <Fact>
    Public Sub ChartControlBranches()
        Dim control As NSWebChart = Chart()
        control.Server = "  "
        ' A server of only blanks counts as none. No Style is set, so no wrapper div surrounds the
        ' message.
        Assert.Equal("<p>Unable to generate chart.  No server specified.</p>", Rendered(control).Trim())
        ' The wrapper div is closed on every branch.
        control = Chart()
        control.ChartFile = ""
        control.Style("POSITION") = "absolute"
        ' An empty ChartFile is reported without a server reply, and the POSITION style yields a
        ' div that still closes around the message.
        Assert.Matches("^<div style=""POSITION: absolute"">\s*<p>Unable to generate chart.  No chart template specified.</p>\s*</div>$", Rendered(control).Trim())
        ' A .cdl template keeps its name; a missing one is reported in the page.
        control = Chart()
        ' A .cdl name is not rewritten to .cdx. The server's 404 is written into the page as an
        ' error paragraph, not thrown.
        control.ChartFile = "missing.cdl"
        Dim html As String = Rendered(control)
        Assert.StartsWith("<p>NetCharts Server .NET Toolkit Error: ", html)
        Assert.Contains("(404) Not Found", html)
        Assert.Equal("missing.cdl", control.ChartFile)

        control = Chart()
        control.Style("POSITION") = "absolute"
        control.Style("LEFT") = "10px"
        control.Style("TOP") = "20px"
        html = Rendered(control)
        ' The style entries appear in the order they were set, joined by "; ".
        Assert.StartsWith("<div style=""POSITION: absolute; LEFT: 10px; TOP: 20px"">", html)
        Assert.EndsWith("</div>", html.Trim())
    End Sub

    <Fact>
    Public Sub ControlsTakeServerAndPortFromTheSettings()
        ' Controls without Server or Port read both from the registry key, where the port is
        ' stored as text.
        Using New ToolKitSettings("server", "localhost", "port", CStr(StandIn.Port))
            Dim control As New NSWebChart() With {.Project = "examples", .ChartFile = "bar.cdx", .ImageReturnPath = "/img.aspx"}
            Assert.Contains("<img src=""/img.aspx?image=Server-", Rendered(control))
            Assert.Contains("<td style=""padding: 2px 6px"">North</td>", Rendered(New NSWebTable() With {.Project = "examples", .TableFile = "sales"}))
        End Using
        ' Once the key is deleted, a new table falls back to localhost and port 8001.
        Dim unset As New NSWebTable()
        Assert.Equal("localhost", unset.Server)
        Assert.Equal(8001, unset.Port)
    End Sub

    <Fact>
    Public Sub TableControlShowsTheTableWithItsStyle()
        Dim control As New NSWebTable() With {.ID = "SalesTable", .Server = "localhost", .Port = StandIn.Port, .Project = "examples", .TableFile = "sales", .Width = Unit.Pixel(200), .BorderStyle = BorderStyle.Solid, .BorderWidth = Unit.Pixel(1), .BackColor = Drawing.Color.FromArgb(238, 244, 250)}
        control.Font.Bold = True
        control.Font.Underline = True
        Dim html As String = Rendered(control)
        ' Each border side gets its own style and width declaration, in bottom, top, right, left
        ' order. Width comes last, after the font declarations.
        Assert.StartsWith("<table id=""SalesTable"" name=""SalesTable"" style=""border-bottom-style: solid; border-top-style: solid; border-right-style: solid; border-left-style: solid; border-bottom-width: 1px; border-top-width: 1px; border-right-width: 1px; border-left-width: 1px; background-color: rgb(238, 244, 250); font-weight: bold; text-decoration: underline; width: 200px"">", html)
        Assert.Contains("<tr><td style=""padding: 2px 6px"">North</td><td style=""padding: 2px 6px"">120</td></tr>", html)
        ' "sales" becomes "sales.tbl" after rendering.
        Assert.Equal("sales.tbl", control.TableFile)
        ' A second render, as on a postback, shows the same table.
        Assert.Equal(html, Rendered(control))
    End Sub

    <Fact>
    Public Sub TableControlBranches()
        Dim control As New NSWebTable() With {.Server = "localhost", .Port = StandIn.Port, .Project = "examples", .TableFile = "sales.tbl", .ResolveStyles = False}
        control.Style("POSITION") = "Absolute"
        control.Style("Z-INDEX") = "3"
        Dim html As String = Rendered(control)
        ' "Absolute" is written in lower case, while Z-INDEX passes through as given.
        Assert.StartsWith("<div style=""POSITION: absolute; Z-INDEX: 3"">", html)
        ' With ResolveStyles off, cells carry the ncsCell class instead of inline padding, and no
        ' tableResolveStyles variable is added.
        Assert.Contains("<td class=""ncsCell"">North</td>", html)
        Assert.False(control.Variables.Contains("tableResolveStyles"))
        Assert.Equal("sales.tbl", control.TableFile)

        ' With no Style set, the message stands alone without a div.
        Assert.Equal("<p>Unable to generate table.  No server specified.</p>", Rendered(New NSWebTable() With {.Server = "", .TableFile = "sales"}).Trim())
        Dim empty As New NSWebTable()
        empty.Style("POSITION") = "absolute"
        Assert.Matches("^<div style=""POSITION: absolute"">\s*<p>Unable to generate table.  No table template specified.</p>\s*</div>$", Rendered(empty).Trim())
        ' Server is left at its default, localhost, with the StandIn port. The missing table is
        ' reported in the page.
        Assert.StartsWith("<p>NetCharts Server .NET Toolkit Error: ", Rendered(New NSWebTable() With {.Port = StandIn.Port, .Project = "examples", .TableFile = "missing"}))
    End Sub
End Class
