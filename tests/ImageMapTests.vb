Imports Xunit

''' <summary>
''' The tests check how ImageMapCreator turns an array of MapElement into an HTML map: hrefs,
''' targets, handlers, alt and title text, and highlight attributes.
''' </summary>
Public Class ImageMapTests
    Private Shared Function Areas() As MapElement()
        ' linked has a URL with &, a target, and a label with an apostrophe and double quotes, so
        ' each kind of escaping shows up.
        Dim linked As New MapElement With {.ShapeType = "rect", .ShapeCoords = "10,20,30,40", .URL = "http://example.test/q1?a=1&b=2", .Target = "_blank", .Label = "Q1's ""total""", .SelectedItemIndex = "0", .SelectedItemParam = "Q1", .SelectedItemLabels = "Q1,120"}
        ' plain has no URL and carries a HighlightPath, which feeds the default-href and path
        ' checks.
        Dim plain As New MapElement With {.ShapeType = "poly", .ShapeCoords = "1,2,3,4,5,6", .Label = "Q2", .SelectedItemIndex = "1", .SelectedItemParam = "Q2", .SelectedItemLabels = "Q2 x,80", .HighlightPath = "M1 2"}
        ' Slot 0 stays empty, as loadImage leaves it.
        Return New MapElement() {Nothing, linked, plain}
    End Function

    <Fact>
    Public Sub MapAreasCarryHrefTargetHandlersAndAlt()
        ' The placeholders @label@, @index@, @param@ and @labels@ are filled in for each area.
        Dim html As String = New ImageMapCreator().createImageMapWithAlt(Areas(), "m1", "show('@label@','@index@')", "hide('@param@')", "@label@ (@labels@)", "")
        Assert.StartsWith("<map name=""m1""><area shape=""rect"" coords=""10,20,30,40"" href=""http://example.test/q1?a=1&amp;b=2"" target=""_blank""", html)
        ' Within the label, the apostrophe becomes \' for the JavaScript string and the double
        ' quotes become &quot; for the attribute; alt and title get the same text.
        Assert.Contains(" onMouseOver=""show('Q1\'s &quot;total&quot;','0')"" onMouseOut=""hide('Q1')"" alt=""Q1\'s &quot;total&quot; (Q1,120)"" title=""Q1\'s &quot;total&quot; (Q1,120)""/>", html)
        Assert.Contains("<area shape=""poly"" coords=""1,2,3,4,5,6"" href=""javascript://"" onMouseOver=""show('Q2','1')""", html)
        Assert.EndsWith("</map>", html)
    End Sub

    <Fact>
    Public Sub HrefAndHighlightRules()
        Dim creator As New ImageMapCreator()
        ' A javascript default href gets the area's index, parameter, label and labels in front of its own arguments.
        Dim html As String = creator.createImageMap(Areas(), "m1", "", "", "javascript:drill(7)", True)
        ' drill(7) gets index 1, parameter Q2 and label Q2 in front, then the labels URL-encoded
        ' in createArray, with the space as + and the comma as %2c.
        Assert.Contains("href=""javascript:drill('1','Q2','Q2',createArray('Q2+x%2c80'),7)""", html)
        Assert.Contains("href=""javascript:drill('1','Q2','Q2',createArray('Q2+x%2c80'),7)"" onMouseOver=""RasterConfigs['m1'].highlight(this,'dwellHighlight');"" onMouseOut=""RasterConfigs['m1'].removeHighlight(this,'dwellHighlight');"" path=""M1 2"" />", html)
        ' A plain default href is used as it stands, and no alt is written without a template.
        html = creator.createImageMap(Areas(), "m1", "", "", "/detail.aspx")
        ' Without the highlight flag, the tag closes right after href.
        Assert.Contains("coords=""1,2,3,4,5,6"" href=""/detail.aspx""/>", html)
        Assert.DoesNotContain("alt=", html)
    End Sub
End Class
