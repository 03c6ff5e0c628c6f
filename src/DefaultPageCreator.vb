Imports System.Text
Imports System.Web

''' <summary>
''' Builds the HTML that shows a ServerGeneratedImage in a page: the drill-down image with its
''' map, the embedding of non-raster charts, the applet markup and the script tags they need.
''' </summary>
Public Class DefaultPageCreator
    Inherits Loggable

    ''' <summary>
    ''' The page that returns an image kept in the session, the same path NSWebChart defaults to.
    ''' </summary>
    Public Shared IMAGE_RETURN_PATH_DEFAULT As String = "getncsimage.aspx"

    ''' <summary>
    ''' Placeholders filled in the HTML resources.
    ''' </summary>
    Public Shared SRC_VAR As String = "$src"
    Public Shared WIDTH_VAR As String = "$width"
    Public Shared HEIGHT_VAR As String = "$height"
    Public Shared ALT_VAR As String = "$alt"

    ''' <summary>
    ''' The marker getChartAsImageAndMap puts before the codebase when an applet is wanted.
    ''' </summary>
    Private Shared APPLET_MARKER As String = "ITSANAPPLET"

    Public Sub New()
        MyBase.New()
    End Sub

    ''' <summary>
    ''' An inline script tag holding Rollover.js.
    ''' </summary>
    Public Function getRolloverJavaScript() As String
        Return "<script type=""text/javascript"">" & vbNewLine & SharedFunctions.LoadResourceString("Rollover.js") & vbNewLine & "</script>" & vbNewLine
    End Function

    ''' <summary>
    ''' A script tag that loads Rollover.js from the folder URL path.
    ''' </summary>
    Public Function getRolloverJavaScript(ByVal path As String) As String
        Return scriptTag(folderURL(path) & "Rollover.js", "")
    End Function

    Public Function getSVGJavaScript(ByVal path As String, ByVal includeSVGWeb As Boolean, ByVal forceFlash As Boolean) As String
        Return getSVGJavaScript(path, includeSVGWeb, forceFlash, False, False)
    End Function

    ''' <summary>
    ''' Script tags that load SVG Web (svg.js) and FakeSmile (smil.user.js) from the folder URL
    ''' path. Forcing Flash also loads SVG Web, after the meta tag that tells it to use Flash.
    ''' </summary>
    Public Function getSVGJavaScript(ByVal path As String, ByVal includeSVGWeb As Boolean, ByVal forceFlash As Boolean, ByVal includeFakeSmil As Boolean, ByVal forceFakeSmil As Boolean) As String
        Dim sb As New StringBuilder
        If forceFlash Then
            sb.Append("<meta name=""svg.render.forceflash"" content=""true"" />" & vbNewLine)
        End If
        If includeSVGWeb Or forceFlash Then
            sb.Append(scriptTag(folderURL(path) & "svg.js", " data-path=""" & HttpUtility.HtmlAttributeEncode(path) & """"))
        End If
        If includeFakeSmil Or forceFakeSmil Then
            sb.Append(scriptTag(folderURL(path) & "smil.user.js", ""))
        End If
        Return sb.ToString
    End Function

    ''' <summary>
    ''' The rollover script, then the drill-down image of imageSource with its map.
    ''' </summary>
    Public Function getDrillDownPage(ByVal chart As ServerGeneratedImage, ByVal imageSource As String, ByVal defaultHref As String, ByVal accessibilityMode As Boolean, ByVal amActiveLabelTextTemplate As String, ByVal amChartDescription As String) As String
        Return getRolloverJavaScript() & drillDownImage(chart, imageSource, defaultHref, accessibilityMode, amActiveLabelTextTemplate, amChartDescription)
    End Function

    Public Function getDefaultDrillDownPage(ByVal chart As ServerGeneratedImage, ByVal defaultHref As String, ByVal accessibilityMode As Boolean, ByVal template As String, ByVal description As String, ByVal imageReturnPath As String) As String
        Return getRolloverJavaScript() & getDefaultDrillDownImage(chart, defaultHref, accessibilityMode, template, description, imageReturnPath)
    End Function

    ''' <summary>
    ''' The drill-down image served back from the session through imageReturnPath. An applet
    ''' return path gives the applet markup, and a chart that is not a raster image is embedded.
    ''' </summary>
    Public Function getDefaultDrillDownImage(ByVal chart As ServerGeneratedImage, ByVal defaultHref As String, ByVal accessibilityMode As Boolean, ByVal template As String, ByVal description As String, ByVal imageReturnPath As String) As String
        If imageReturnPath.StartsWith(APPLET_MARKER) Then
            Dim codebase As String = imageReturnPath.Substring(APPLET_MARKER.Length)
            If codebase.Length = 0 Then
                codebase = "/classes"
            End If
            Return NSWebToolKit.getAppletSource(chart, codebase)
        End If

        Try
            HttpContext.Current.Session(chart.UniqueID) = chart
        Catch ex As Exception
            logMessage("Not Web Enabled.  Unable to save image to session")
        End Try

        Dim mimeType As String = chart.MIMEType.ToLower()
        If Not mimeType.StartsWith("image/") Or mimeType.Equals("image/svg+xml") Then
            Return getDefaultDrillDownPage(chart, imageReturnPath, accessibilityMode, template, description)
        End If
        Return drillDownImage(chart, imageReturnPath & "?image=" & chart.UniqueID, defaultHref, accessibilityMode, template, description)
    End Function

    ''' <summary>
    ''' Embeds the chart kept in the session, for types a browser shows through a plug-in or
    ''' its own viewer (PDF, Flash, SVG, text).
    ''' </summary>
    Public Function getDefaultDrillDownPage(ByVal chart As ServerGeneratedImage, ByVal imageReturnPath As String, ByVal accessibilityMode As Boolean, ByVal template As String, ByVal description As String) As String
        Return "<embed src=""" & HttpUtility.HtmlAttributeEncode(imageReturnPath & "?image=" & chart.UniqueID) & """ type=""" & HttpUtility.HtmlAttributeEncode(chart.MIMEType) & """ width=""" & chart.ImageWidth & """ height=""" & chart.ImageHeight & """ />"
    End Function

    Private Function drillDownImage(ByVal chart As ServerGeneratedImage, ByVal imageSource As String, ByVal defaultHref As String, ByVal accessibilityMode As Boolean, ByVal template As String, ByVal description As String) As String
        Dim alt As String = description
        If accessibilityMode Then
            alt = SharedFunctions.getAlt(chart.AltText, description)
        End If

        Dim sb As New StringBuilder
        sb.Append("<img src=""" & HttpUtility.HtmlAttributeEncode(imageSource) & """ usemap=""#" & chart.MapName & """ width=""" & chart.ImageWidth & """ height=""" & chart.ImageHeight & """ alt=""" & HttpUtility.HtmlAttributeEncode(alt) & """ border=""0"" />" & vbNewLine)
        sb.Append("<script type=""text/javascript"">" & rasterConfig(chart) & "</script>" & vbNewLine)

        Dim config As String = "RasterConfigs['" & chart.MapName & "']"
        Dim onMouseOver As String = config & ".showLabel(this,'" & ImageMapCreator.LABEL_REPLACE & "');"
        Dim onMouseOut As String = config & ".hideLabel(this);"
        Dim hasHighlight As Boolean = Not chart.DwellHighlight Is Nothing
        Dim creator As New ImageMapCreator()
        If accessibilityMode Then
            If template.Length = 0 Then
                template = ImageMapCreator.LABEL_REPLACE
            End If
            sb.Append(creator.createImageMapWithAlt(chart.Map, chart.MapName, onMouseOver, onMouseOut, template, defaultHref, hasHighlight))
        Else
            sb.Append(creator.createImageMap(chart.Map, chart.MapName, onMouseOver, onMouseOut, defaultHref, hasHighlight))
        End If
        Return sb.ToString
    End Function

    ''' <summary>
    ''' The script line that registers the chart's dwell settings under its map name.
    ''' </summary>
    Private Function rasterConfig(ByVal chart As ServerGeneratedImage) As String
        Dim sb As New StringBuilder
        sb.Append("RasterConfigs['" & chart.MapName & "'] = new RasterConfig({")
        sb.Append("DwellColor: " & jsString(chart.DwellColor))
        sb.Append(", DwellFont: " & jsString(chart.DwellFont))
        sb.Append(", DwellFontColor: " & jsString(chart.DwellFontColor))
        sb.Append(", DwellFontSize: " & chart.DwellFontSize)
        sb.Append(", DwellAlignment: " & jsString(chart.DwellAlignment))
        sb.Append(", DwellBorderSize: " & chart.DwellBorderSize)
        sb.Append(", DwellBorderColor: " & jsString(chart.DwellBorderColor))
        Dim highlight As FillBorder = chart.DwellHighlight
        If Not highlight Is Nothing Then
            sb.Append(", DwellHighlight: {FillColor: " & jsString(highlight.FillColor) & ", FillColorOpacity: " & jsString(highlight.FillColorOpacity))
            sb.Append(", BorderColor: " & jsString(highlight.BorderColor) & ", BorderColorOpacity: " & jsString(highlight.BorderColorOpacity) & ", Thickness: " & highlight.Thickness & "}")
        End If
        sb.Append("});")
        Return sb.ToString
    End Function

    Private Function jsString(ByVal value As String) As String
        If value Is Nothing Then
            Return "''"
        End If
        Return "'" & value.Replace("\", "\\").Replace("'", "\'") & "'"
    End Function

    Private Function scriptTag(ByVal source As String, ByVal attributes As String) As String
        Return "<script type=""text/javascript"" src=""" & HttpUtility.HtmlAttributeEncode(source) & """" & attributes & "></script>" & vbNewLine
    End Function

    Private Function folderURL(ByVal path As String) As String
        If path.EndsWith("/") Then
            Return path
        End If
        Return path & "/"
    End Function

End Class
