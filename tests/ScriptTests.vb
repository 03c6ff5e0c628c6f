Imports Xunit

Public Class ScriptTests
    <Fact>
    Public Sub PageScriptsAreTheTagsTheDrillDownPagesNeed()
        Dim kit As New NSToolKit()
        ' Called with no folder, the rollover script comes back inline. Called with a folder, it
        ' becomes one external tag that loads Rollover.js from that folder.
        Dim inline As String = kit.getRolloverJavaScript()
        Assert.StartsWith("<script type=""text/javascript"">", inline)
        Assert.Contains("function createArray", inline)
        Assert.Contains("RasterConfig.prototype.highlight", inline)
        Assert.Equal("<script type=""text/javascript"" src=""/scripts/Rollover.js""></script>", kit.getRolloverJavaScript("/scripts").Trim())
        ' With True then False, only svg.js is written, and the folder is copied unchanged into
        ' data-path.
        Assert.Equal("<script type=""text/javascript"" src=""/svg/svg.js"" data-path=""/svg""></script>", kit.getSVGJavaScript("/svg", True, False).Trim())
    End Sub

    <Fact>
    Public Sub SvgScriptFlagsPickTheScripts()
        Dim kit As New NSToolKit()
        ' Given only the folder, the result is empty, so the default flags select no script at
        ' all.
        Assert.Equal("", kit.getSVGJavaScript("/svg/"))
        Dim forced As String = kit.getSVGJavaScript("/svg/", False, True, False, True)
        ' The force-flash meta tag comes ahead of the script tags. The folder keeps its trailing
        ' slash in data-path, yet src gets a single separator: "/svg/" gives "/svg/svg.js".
        Assert.StartsWith("<meta name=""svg.render.forceflash"" content=""true"" />", forced)
        Assert.Contains("src=""/svg/svg.js"" data-path=""/svg/""", forced)
        Assert.Contains("src=""/svg/smil.user.js""", forced)
        ' This flag set writes the SMIL script without svg.js, and the slash-less folder "/svg"
        ' still gains exactly one separator.
        Dim smilOnly As String = kit.getSVGJavaScript("/svg", False, False, True, False)
        Assert.DoesNotContain("svg.js", smilOnly)
        Assert.Contains("/svg/smil.user.js", smilOnly)
    End Sub
End Class
