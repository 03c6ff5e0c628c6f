Imports System
Imports System.Drawing.Drawing2D
Imports System.Drawing.Imaging
Imports System.IO
Imports System.Web.HttpUtility

Public Class ImageMapCreator

    ''' <summary>
    ''' Placeholders that getControl replaces with each area's escaped values in the event-handler
    ''' and alt templates.
    ''' </summary>
    Public Shared LABEL_REPLACE As String = "@label@"
    Public Shared HREF_REPLACE As String = "@href@"
    Public Shared TARGET_REPLACE As String = "@target@"
    Public Shared INDEX_REPLACE As String = "@index@"
    Public Shared PARAM_REPLACE As String = "@param@"
    Public Shared LABELS_REPLACE As String = "@labels@"
    ''' <summary>
    ''' Href used when an area has neither its own URL nor a default href; an area URL equal to
    ''' this, ignoring case, counts as no URL.
    ''' </summary>
    Public Shared HREF_DEFAULT As String = "javascript://"

    Public Sub New()
        MyBase.New()
    End Sub

    Public Function createImageMap(ByVal mapElements As MapElement(), ByVal mapName As String, ByVal onMouseOver As String, ByVal onMouseOut As String, ByVal defaultHref As String) As String
        ' Uses no alt or title template and no highlight handlers.
        createImageMap = createImageMapWithAlt(mapElements, mapName, onMouseOver, onMouseOut, "", defaultHref, False)
    End Function


    Public Function createImageMap(ByVal mapElements As MapElement(), ByVal mapName As String, ByVal onMouseOver As String, ByVal onMouseOut As String, ByVal defaultHref As String, ByVal hasHighlight As Boolean) As String
        createImageMap = createImageMapWithAlt(mapElements, mapName, onMouseOver, onMouseOut, "", defaultHref, hasHighlight)
    End Function


    Public Function createImageMapWithAlt(ByVal mapElements As MapElement(), ByVal mapName As String, ByVal onMouseOver As String, ByVal onMouseOut As String, ByVal alt As String, ByVal defaultHref As String) As String
        createImageMapWithAlt = createImageMapWithAlt(mapElements, mapName, onMouseOver, onMouseOut, alt, defaultHref, False)
    End Function
    ''' <summary>
    ''' Wraps the concatenated area tags in a map element named by mapName. With hasHighlight, each
    ''' area also gets highlight calls on the RasterConfigs entry for that map name and a path
    ''' attribute.
    ''' </summary>
    Public Function createImageMapWithAlt(ByVal mapElements As MapElement(), ByVal mapName As String, ByVal onMouseOver As String, ByVal onMouseOut As String, ByVal alt As String, ByVal defaultHref As String, ByRef hasHighlight As Boolean) As String

        If (IsDBNull(mapElements)) Then Return ""

        Dim str As String = ("<map name=""" + mapName + """>")
        Dim i As Integer
        For i = 1 To UBound(mapElements)
            str = str + addArea(mapElements(i), onMouseOver, onMouseOut, alt, defaultHref, mapName, hasHighlight)
        Next
        str = str + "</map>"
        createImageMapWithAlt = str
    End Function

    Private Function addArea(ByVal area As MapElement, ByVal onMouseOver As String, ByVal onMouseOut As String, ByVal alt As String, ByVal defaultHref As String, ByVal mapName As String, ByVal hasHighlight As Boolean) As String

        Dim pathStr As String
        Dim areaStr As String
        Dim hrefStr As String
        Dim targetStr As String
        Dim onMouseOverStr As String
        Dim onMouseOutStr As String
        Dim altStr As String
        Dim titleStr As String

        If (IsDBNull(area)) Then Return ""

        ' Attributes are emitted in a fixed order: shape, coords, href, target, onMouseOver,
        ' onMouseOut, alt, title, path. Shape, coords, target and path are attribute-encoded here,
        ' while the event and alt values are escaped in getControl.
        areaStr = String.Concat("<area shape=""", HtmlAttributeEncode(area.ShapeType), """ coords=""", HtmlAttributeEncode(area.ShapeCoords), """")

        'do href
        hrefStr = getHref(area, defaultHref)

        targetStr = ""
        pathStr = ""

        If (area.Target.Length > 0) Then
            targetStr = " target=""" & HtmlAttributeEncode(area.Target) & """"
        End If

        ' The highlight calls are placed before the caller's handler text. Because the parameters
        ' are ByVal, this changes only this area's copy, and each area starts again from the
        ' caller's templates.
        If (hasHighlight) Then
            Dim highlightClassStr As String = escapeQuotes(area.HighlightClass, True)
            onMouseOver = "RasterConfigs['" & mapName & "'].highlight(this,'" & highlightClassStr & "');" & onMouseOver
            onMouseOut = "RasterConfigs['" & mapName & "'].removeHighlight(this,'" & highlightClassStr & "');" & onMouseOut
            pathStr = " path=""" & HtmlAttributeEncode(area.HighlightPath) & """ "
        End If
        'end do href


        'do onMouseOver
        onMouseOverStr = getControl(area, onMouseOver, "onMouseOver")
        'end do onMouseOver

        'do onMouseOut
        onMouseOutStr = getControl(area, onMouseOut, "onMouseOut")
        'end do onMouseOut

        'do alt
        altStr = getControl(area, alt, "alt")
        ' The alt template also feeds the title attribute, so both carry the same text.
        titleStr = getControl(area, alt, "title")
        'end alt

        'construct and return
        Return areaStr + hrefStr + targetStr + onMouseOverStr + onMouseOutStr + altStr + titleStr + pathStr + "/>"
    End Function

    Private Function getHref(ByVal area As MapElement, ByVal defaultHref As String) As String
        Dim hrefStr As String

        'put in parameters
        Dim href As String = addParameters(area, defaultHref)
        If ((area.URL.Length = 0) Or (StrComp(area.URL, HREF_DEFAULT, CompareMethod.Text) = 0)) Then
            'no href
            If (defaultHref.Length > 0) Then
                hrefStr = " href=""" & href & """"
            Else
                hrefStr = " href=""" & HREF_DEFAULT & """"
            End If
        Else
            Dim ind As Integer = area.URL.IndexOf("://")
            Dim host As String
            Dim path As String
            If (ind > 0) Then
                host = area.URL.Substring(0, ind + 3)
                path = area.URL.Substring(ind + 3)
            Else
                host = ""
                path = area.URL
            End If

            hrefStr = " href=""" & HtmlAttributeEncode(host + path) & """"
        End If
        Return hrefStr
    End Function

    Private Function addParameters(ByVal area As MapElement, ByVal href As String) As String

        'parameters do not accept for custom actions
        If Not (href.IndexOf("javascript:") = -1) And Not (href.Equals(HREF_DEFAULT)) Then

            'get the first parameter
            Dim firstParen As Int16 = href.IndexOf("(")
            Dim secondParen As Int16 = href.IndexOf(")", firstParen + 1)

            addParameters = href.Substring(0, firstParen + 1) + "'" + escapeQuotes(area.SelectedItemIndex, True) + "','" + escapeQuotes(area.SelectedItemParam, True) + "','" + escapeQuotes(area.Label, True) + "',createArray('" & UrlEncode(area.SelectedItemLabels) & "')"

            If (secondParen > (firstParen + 1)) Then
                addParameters = addParameters + ","
            End If
            addParameters = addParameters + href.Substring(firstParen + 1)

        Else
            addParameters = href
        End If
    End Function

    ''' <summary>
    ''' Returns the attribute text name="template" with every placeholder replaced, or an empty
    ''' string when the template is empty, so unused handlers add nothing to the tag. Label, target,
    ''' param, labels and index go through escapeQuotes, the URL goes through HTMLFormat, and an
    ''' empty area value replaces its placeholder with nothing.
    ''' </summary>
    Private Function getControl(ByVal area As MapElement, ByVal eventHandle As String, ByVal controlName As String) As String
        Dim str As String = ""
        If (eventHandle.Length > 0) Then

            Dim eventHandleTemp As String = ""
            Dim hrefTemp As String = ""
            Dim labelTemp As String = ""
            Dim labelsTemp As String = ""

            Dim targetTemp As String = ""
            Dim paramTemp As String = ""
            Dim indexTemp As String = ""

            'first escape out the quotes in the label
            If (area.Label.Length > 0) Then labelTemp = escapeQuotes(area.Label, True)

            'if they have a URL then pop it into the hrefTemp
            If area.URL.Length > 0 Then hrefTemp = HTMLFormat(area.URL)
            If area.Target.Length > 0 Then targetTemp = escapeQuotes(area.Target, True)
            If area.SelectedItemParam.Length > 0 Then paramTemp = escapeQuotes(area.SelectedItemParam, True)
            If area.SelectedItemLabels.Length > 0 Then labelsTemp = escapeQuotes(area.SelectedItemLabels, True)

            If area.SelectedItemIndex.Length > 0 Then indexTemp = escapeQuotes(area.SelectedItemIndex, True)

            eventHandleTemp = eventHandle.Replace(LABEL_REPLACE, labelTemp)
            eventHandleTemp = eventHandleTemp.Replace(HREF_REPLACE, hrefTemp)
            eventHandleTemp = eventHandleTemp.Replace(TARGET_REPLACE, targetTemp)
            eventHandleTemp = eventHandleTemp.Replace(PARAM_REPLACE, paramTemp)
            eventHandleTemp = eventHandleTemp.Replace(LABELS_REPLACE, labelsTemp)
            eventHandleTemp = eventHandleTemp.Replace(INDEX_REPLACE, indexTemp)

            str = " " + controlName + "=" + """" + eventHandleTemp + """"

        End If

        Return str
    End Function

    ''' <summary>
    ''' Turns double quotes into &amp;quot; so the value does not close the double-quoted attribute,
    ''' and optionally single quotes into \' for the JavaScript string literals the templates build.
    ''' Example: He said "it's" becomes He said &amp;quot;it\'s&amp;quot;.
    ''' </summary>
    Private Function escapeQuotes(ByVal original As String, ByVal escapeSingleQuotes As Boolean) As String
        Dim afterDouble As String = original.Replace("""", "&quot;")
        If (escapeSingleQuotes) Then
            Return afterDouble.Replace("'", "\'")
        Else
            Return afterDouble
        End If
    End Function

End Class
