' Converts a chart image, its clickable area map, dwell-tooltip styling, highlight settings and
' optional error text to and from one XML document rooted at server.chart. loadImage parses such a
' document into the private fields. It builds the map array from area elements and decodes the
' image bytes according to the image element's encoding attribute. saveImage writes the same
' fields back out through serializeMap, serializeArea and serializeFillBorder. The properties
' expose those fields directly, so a caller can load a document, change values and save again; the
' map array keeps element 0 empty and stores areas from index 1.
Imports System.Xml

<Serializable()> Public Class ServerGeneratedImage
    Inherits Loggable

    ''' <summary>
    ''' Error text carried into or out of the error element; an empty string means saveImage writes
    ''' no error element.
    ''' </summary>
    Private mvarerror As String = ""
    ''' <summary>
    ''' Numeric error code paired with mvarerror; loadImage sets it to ERROR_INTERNAL whenever an
    ''' error element has no usable type attribute.
    ''' </summary>
    Private mvarerrorType As Integer = ERROR_SUCCESS

    ''' <summary>
    ''' Codes stored in the error element's type attribute. Only ERROR_INTERNAL makes loadImage
    ''' throw; any other code, such as ERROR_NO_DATA, lets loading go on.
    ''' </summary>
    Public Const ERROR_SUCCESS As Integer = 0
    Public Const ERROR_NO_DATA As Integer = 1
    Public Const ERROR_INTERNAL As Integer = 2

#Region "Public Functions"

    ''' <summary>
    ''' Leaves every field at its declared default and the map array unset, so Map must be assigned
    ''' before saveImage runs with a non-empty MapName.
    ''' </summary>
    Public Sub New()
    End Sub

    ''' <summary>
    ''' Calls init and then loadImage, so any exception from loadImage, such as a missing image
    ''' element or an internal error, comes out of this constructor.
    ''' </summary>
    Public Sub New(ByVal serializedServerGeneratedImage As String)
        Me.init()
        Me.loadImage(serializedServerGeneratedImage)
    End Sub

    ''' <summary>
    ''' Builds the document by string concatenation: the XML declaration, the server.chart root, the
    ''' map from serializeMap, the image element with its attributes and data, then an error element
    ''' if error text is set. Most string values pass through SharedFunctions.XMLFormat before being
    ''' placed in attributes or content. Any exception is logged and rethrown wrapped in
    ''' NSToolKitException, with the original kept as the inner exception.
    ''' </summary>
    Public Function saveImage() As String
        logMessage("Entering saveImage...")

        Try
            Dim strSave As New System.Text.StringBuilder
            strSave.Append("<?xml version=""1.0"" ?>")
            strSave.Append("<server.chart>")

            ' The map is built first so that its text can decide whether the image element
            ' follows.
            Dim strMap = serializeMap()
            strSave.Append(strMap)
            ' The image element is written only when the map text does not begin with an error
            ' tag.
            If Not strMap.StartsWith("<error>") Then
                ' These attribute names match the names loadImage reads, so a saved document loads
                ' back into the same fields.
                strSave.Append("<image mimetype=""" & SharedFunctions.XMLFormat(mvarmimeType) & """")
                strSave.Append(" chartFile=""" & SharedFunctions.XMLFormat(mvarchartFile) & """")
                strSave.Append(" width=""" & SharedFunctions.XMLFormat(CStr(mvarimageWidth)) & """")
                strSave.Append(" height=""" & SharedFunctions.XMLFormat(CStr(mvarimageHeight)) & """")
                strSave.Append(" dwellrgba=""" & SharedFunctions.XMLFormat(mvardwellColor) & """")
                strSave.Append(" dwellfont=""" & SharedFunctions.XMLFormat(mvardwellFont) & """")
                strSave.Append(" dwellfontrgba=""" & SharedFunctions.XMLFormat(mvardwellFontColor) & """")
                strSave.Append(" dwellalignment=""" & SharedFunctions.XMLFormat(mvardwellAlignment) & """")
                strSave.Append(" dwellfontsize=""" & SharedFunctions.XMLFormat(CStr(mvardwellFontSize)) & """")
                strSave.Append(" dwellbordersize=""" & SharedFunctions.XMLFormat(CStr(mvardwellBorderSize)) & """")
                strSave.Append(" dwellborderrgba=""" & SharedFunctions.XMLFormat(mvardwellbordercolor) & """")
                strSave.Append(" encoding=""" & SharedFunctions.XMLFormat(mvarencodingScheme) & """")

                ' Each call adds that highlight's attributes under its prefix, for example
                ' dwellhighlightfillcolor or legendbordercolor. It adds nothing when the
                ' FillBorder is Nothing.
                strSave.Append(serializeFillBorder(mvarDwellHighlight, "dwellhighlight"))
                strSave.Append(serializeFillBorder(mvarLegendHighlight, "legend"))
                strSave.Append(serializeFillBorder(mvarZoom, "zoom"))

                ' altText is the last attribute because its text closes the start tag; the image
                ' data follows as element content.
                strSave.Append(" altText=""" & SharedFunctions.XMLFormat(mvaraltText) & """>")

                ' The comparison ignores case, so "base64" and "BASE64" also pick Base64. Any
                ' other scheme, "none" included, takes the text path below.
                If StrComp(mvarencodingScheme, "Base64", CompareMethod.Text) = 0 Then
                    logMessage("Adding encoded image data (Base64).")
                    strSave.Append(System.Convert.ToBase64String(mvarimage))
                Else
                    logMessage("Adding unencoded image data.")
                    ' The bytes are read back as UTF-16 text, the inverse of the
                    ' Encoding.Unicode.GetBytes call loadImage uses for the "none" scheme, and the
                    ' text is then escaped for XML.
                    strSave.Append(SharedFunctions.XMLFormat(System.Text.Encoding.Unicode.GetString(mvarimage)))
                End If

                strSave.Append("</image>")
            End If

            ' A Nothing or empty error text writes no error element at all.
            If Not mvarerror Is Nothing AndAlso mvarerror.Length > 0 Then
                strSave.Append("<error")
                ' Type 0 is left out of the output; loadImage treats an error element with no type
                ' attribute as ERROR_INTERNAL and throws on it.
                If mvarerrorType <> ERROR_SUCCESS Then
                    strSave.Append(" type=""" & SharedFunctions.XMLFormat(CStr(mvarerrorType)) & """")
                End If

                strSave.Append(">" & SharedFunctions.XMLFormat(mvarerror) & "</error>")
            End If

            strSave.Append("</server.chart>")

            ' Assigning the function name sets the return value without leaving the function, so
            ' the exit log below still runs on success.
            saveImage = strSave.ToString

        Catch e As Exception
            ' Only the message is logged; the wrapper keeps the full exception as its inner
            ' exception.
            logMessage("saveImage Error: " & e.Message)
            Throw New NSToolKitException("saveImage Error: " & e.Message, e)
        End Try

        logMessage("Leaving saveImage.")
    End Function

#End Region

#Region "Private Functions"
    ''' <summary>
    ''' Builds a hex color string from the red, green and blue bytes. Hex writes each byte without
    ''' padding, so RGB(255, 10, 0) gives "#FFA0".
    ''' </summary>
    Private Function GetHexColor(ByVal colorObj As System.Drawing.Color) As String
        Return "#" & Hex(colorObj.R) & Hex(colorObj.G) & Hex(colorObj.B)
    End Function

    ''' <summary>
    ''' Returns a run of attributes, each with a leading space, ready to place inside the image
    ''' start tag. The fill pair is written only when FillColor is set. Border color, border
    ''' opacity, thickness and style are written only when BorderColor is set. loadFillBorder reads
    ''' the same attribute names.
    ''' </summary>
    Private Function serializeFillBorder(ByRef fb As FillBorder, ByRef prefix As String) As String
        logMessage("Entering serializeFillBorder...")

        Dim s As New System.Text.StringBuilder
        ' A Nothing FillBorder yields an empty string, so the whole attribute group is absent.
        If Not fb Is Nothing Then
            If Not IsNothing(fb.FillColor) Then
                s.Append(" " & prefix & "fillcolor=""" & fb.FillColor & """")
                s.Append(" " & prefix & "fillcoloropacity=""" & fb.FillColorOpacity & """")
            End If
            If Not IsNothing(fb.BorderColor) Then
                s.Append(" " & prefix & "bordercolor=""" & fb.BorderColor & """")
                s.Append(" " & prefix & "bordercoloropacity=""" & fb.BorderColorOpacity & """")
                s.Append(" " & prefix & "thickness=""" & fb.Thickness & """")
                s.Append(" " & prefix & "style=""" & fb.Style & """")
            End If
        End If

        serializeFillBorder = s.ToString
    End Function

    ''' <summary>
    ''' Writes the map element. An empty MapName gives "&lt;map /&gt;"; otherwise it writes a named
    ''' map with one area element for each entry from index 1 to the upper bound. With MapName set,
    ''' the map array must be allocated, since UBound is taken on it.
    ''' </summary>
    Private Function serializeMap() As String
        logMessage("Entering serializeMap...")

        ' Only the name decides the empty form; areas in the array are not written when the name
        ' is empty.
        If mvarmapName.Length = 0 Then
            serializeMap = "<map />"
        Else
            Dim strSave As String
            strSave = "<map name=""" & SharedFunctions.XMLFormat(mvarmapName) & """>"
            Dim count As Integer
            ' Starts at 1 because loadImage leaves index 0 empty. An array holding only element 0
            ' has UBound 0, so the loop does not run and the result is an open and close map tag
            ' with no areas.
            For count = 1 To UBound(mvarmap)
                strSave &= serializeArea(mvarmap(count))
            Next count

            strSave &= "</map>"

            serializeMap = strSave

            logMessage("Leaving serializeMap.")
        End If
    End Function

    ''' <summary>
    ''' Produces one self-closing area element in which every attribute is written, empty or not. A
    ''' Nothing entry produces an empty string, so gaps in the array do not break the output.
    ''' </summary>
    Private Function serializeArea(ByVal area As MapElement) As String
        logMessage("Entering serializeArea...")

        If IsNothing(area) Then
            serializeArea = ""

        Else
            ' The highlightClass and path attributes have spaces around the equals sign, which XML
            ' allows; loadImage reads them back under those same names.
            serializeArea = "<area " & _
                "shape=""" & SharedFunctions.XMLFormat(area.ShapeType) & """ " & _
                "coords=""" & SharedFunctions.XMLFormat(area.ShapeCoords) & """ " & _
                "href=""" & SharedFunctions.XMLFormat(area.URL) & """ " & _
                "target=""" & SharedFunctions.XMLFormat(area.Target) & """ " & _
                "label=""" & SharedFunctions.XMLFormat(area.Label) & """ " & _
                "selectedItemParam=""" & SharedFunctions.XMLFormat(area.SelectedItemParam) & """ " & _
                "selectedItemLabels=""" & SharedFunctions.XMLFormat(area.SelectedItemLabels) & """ " & _
                "selectedItemIndex=""" & SharedFunctions.XMLFormat(area.SelectedItemIndex) & """ " & _
                "highlightClass = """ & SharedFunctions.XMLFormat(area.HighlightClass) & """ " & _
                "path = """ & SharedFunctions.XMLFormat(area.HighlightPath) & """ " & _
                "/>"

            logMessage("Leaving serializeArea.")
        End If
    End Function

    ''' <summary>
    ''' Replaces the object's state from a server.chart document. The steps run in a fixed order:
    ''' parse, error element, map, image element and its encoding, MIME type, optional attributes,
    ''' highlights, and finally a fresh unique ID. Each missing required piece throws
    ''' NSToolKitException. A failure part way through leaves the fields already set in place.
    ''' </summary>
    Public Sub loadImage(ByVal serializedServerGeneratedImage As String)
        logMessage("Entering loadImage...")

        Dim doc As New XmlDocument
        ' With no resolver, the parser does not fetch external DTDs or entities named in the
        ' document.
        doc.XmlResolver = Nothing
        Try
            ' Parse failures are rethrown with the line and position from the XmlException, so
            ' callers can locate the bad markup.
            doc.LoadXml(serializedServerGeneratedImage)
        Catch e As XmlException
            logMessage("loadImage Error: (line: " & e.LineNumber & " pos: " & e.LinePosition & "): " & e.Message)
            Throw New NSToolKitException("loadImage Error: (line: " & e.LineNumber & " pos: " & e.LinePosition & ")", e)
        End Try

        ' All later lookups are relative to the root element; the root's own name is not checked.
        Dim root As XmlElement = doc.DocumentElement

        ' The XPath "error" matches only direct children named error, and only the first of them
        ' is read.
        Dim errorNode As XmlNode = root.SelectSingleNode("error")
        If Not errorNode Is Nothing Then
            ' This is the default when the type attribute is absent or empty. A non-numeric type
            ' makes CInt throw InvalidCastException, which is not wrapped.
            mvarerrorType = ERROR_INTERNAL
            Dim errorAttNodes As XmlNamedNodeMap = errorNode.Attributes
            If Not errorAttNodes Is Nothing Then
                Dim errorTypeNode As XmlNode = errorAttNodes.GetNamedItem("type")
                If Not errorTypeNode Is Nothing AndAlso errorTypeNode.Value.Length > 0 Then
                    mvarerrorType = CInt(errorTypeNode.Value)
                End If
            End If

            mvarerror = errorNode.InnerText
            logMessage("loadImage Error: " & mvarerror)

            ' For example, <error type="1">No data</error> stores type 1 and the text, and loading
            ' continues. <error>Failed</error> becomes type 2 and throws here, before the map and
            ' image are read.
            If mvarerrorType = ERROR_INTERNAL Then
                Throw New NSToolKitException("loadImage Error: " & mvarerror)
            End If
        End If

        ' Index 0 is left as Nothing, and areas are stored from index 1 on. The array is made
        ' for a document without a map element too, so that saveImage can write its empty map.
        ReDim mvarmap(0)
        Dim mapNode As XmlNode = root.SelectSingleNode("map")
        If Not mapNode Is Nothing Then
            'Load the name
            Dim mapAttNodes As XmlNamedNodeMap = mapNode.Attributes
            If Not mapAttNodes Is Nothing Then
                Dim mapNameNode As XmlNode = mapAttNodes.GetNamedItem("name")
                If Not mapNameNode Is Nothing Then
                    ' This name is replaced by the new unique ID at the end of loadImage.
                    mvarmapName = mapNameNode.Value
                End If
            End If

            'Load the Areas
            Dim areaNodes As XmlNodeList = mapNode.SelectNodes("area")
            ' Counts only the areas that load successfully, and also gives the index where the
            ' next one is stored.
            Dim intCount As Short = 0
            For Each areaNode As XmlNode In areaNodes
                ' Each area is parsed inside its own Try, so a bad area is logged and dropped
                ' while the rest still load.
                Try
                    ' Defaults for the optional attributes; an area without selectedItemIndex
                    ' stores "-1".
                    Dim strLabel As String = "", strTarget As String = "", strURL As String = "", strSelectedItemLabels As String = "", strSelectedItemParam As String = "", intSelectedItemIndex As Short = -1
                    ' An area without a highlightClass attribute gets the class dwellHighlight.
                    Dim strHighlightClass As String = "dwellHighlight", strHighlightPath As String = ""

                    Dim areaAttributes = areaNode.Attributes
                    If areaAttributes Is Nothing Then
                        logMessage("loadImage Error: No MapElement Area attributes found")
                        Throw New NSToolKitException("loadImage Error: No MapElement Area attributes found")
                    End If

                    ' shape and coords are required; throwing here jumps to the Catch below and
                    ' skips only this area.
                    Dim shapeNode As XmlNode = areaAttributes.GetNamedItem("shape")
                    If shapeNode Is Nothing Then
                        logMessage("loadImage Error: No MapElement Area Shape attribute found")
                        Throw New NSToolKitException("loadImage Error: No MapElement Area Shape attribute found")
                    End If

                    Dim coordsNode As XmlNode = areaAttributes.GetNamedItem("coords")
                    If coordsNode Is Nothing Then
                        logMessage("loadImage Error: No MapElement Area Coordinates attribute found")
                        Throw New NSToolKitException("loadImage Error: No MapElement Area Coordinates attribute found")
                    End If

                    Dim labelNode As XmlNode = areaAttributes.GetNamedItem("label")
                    If Not labelNode Is Nothing Then
                        strLabel = labelNode.Value
                    End If

                    Dim hrefNode As XmlNode = areaAttributes.GetNamedItem("href")
                    If Not hrefNode Is Nothing Then
                        strURL = hrefNode.Value
                    End If

                    Dim targetNode As XmlNode = areaAttributes.GetNamedItem("target")
                    If Not targetNode Is Nothing Then
                        strTarget = targetNode.Value
                    End If

                    Dim selectedItemParam As XmlNode = areaAttributes.GetNamedItem("selectedItemParam")
                    If Not selectedItemParam Is Nothing Then
                        strSelectedItemParam = selectedItemParam.Value
                    End If

                    Dim selectedItemLabels As XmlNode = areaAttributes.GetNamedItem("selectedItemLabels")
                    If Not selectedItemLabels Is Nothing Then
                        strSelectedItemLabels = selectedItemLabels.Value
                    End If

                    Dim selectedItemIndex As XmlNode = areaAttributes.GetNamedItem("selectedItemIndex")
                    If Not selectedItemIndex Is Nothing Then
                        ' Text that is not a number in the Short range of -32768 to 32767 makes
                        ' CShort throw, which drops this area through the same Catch.
                        intSelectedItemIndex = CShort(selectedItemIndex.Value)
                    End If

                    Dim classNode As XmlNode = areaAttributes.GetNamedItem("highlightClass")
                    If Not classNode Is Nothing Then
                        strHighlightClass = classNode.Value
                    End If

                    Dim pathNode As XmlNode = areaAttributes.GetNamedItem("path")
                    If Not pathNode Is Nothing Then
                        strHighlightPath = pathNode.Value
                    End If

                    Dim m As New MapElement
                    With m
                        .Label = strLabel
                        .Target = strTarget
                        .URL = strURL
                        ' The index is kept as text in the MapElement, so -1 becomes "-1".
                        .SelectedItemIndex = CStr(intSelectedItemIndex)
                        .SelectedItemParam = strSelectedItemParam
                        .SelectedItemLabels = strSelectedItemLabels
                        .ShapeCoords = coordsNode.Value
                        .ShapeType = shapeNode.Value
                        .HighlightClass = strHighlightClass
                        .HighlightPath = strHighlightPath
                    End With
                    ' The count rises only after every attribute has been read, so dropped areas
                    ' leave no gaps. Three areas with the second missing coords end up at indexes
                    ' 1 and 2.
                    intCount += 1
                    ' ReDim Preserve allocates a new array one slot longer on each area and copies
                    ' the earlier entries into it.
                    ReDim Preserve mvarmap(intCount)
                    mvarmap(intCount) = m
                Catch excep As Exception
                    ' Only the message is logged; the area is skipped and the loop moves on to the
                    ' next one.
                    logMessage("Error in loadImage. (Error: " & excep.Message & ")")
                End Try
            Next
        End If

        ' Unlike a bad area, a missing image element is fatal, even when an error element with a
        ' non-internal type was found earlier.
        Dim imageNode As XmlNode = root.SelectSingleNode("image")
        If imageNode Is Nothing Then
            logMessage("loadImage Error: No image found")
            Throw New NSToolKitException("loadImage Error: No image found")
        End If

        Dim imageAtts As XmlNamedNodeMap = imageNode.Attributes
        If imageAtts Is Nothing Then
            logMessage("loadImage Error: No image attributes found")
            Throw New NSToolKitException("loadImage Error: No image attributes found")
        End If

        ' The encoding attribute is required and is checked before the MIME type.
        Dim decodingNode As XmlNode = imageAtts.GetNamedItem("encoding")
        If decodingNode Is Nothing Then
            logMessage("loadImage Error: Unable to determing image encoding")
            Throw New NSToolKitException("loadImage Error: Unable to determing image encoding")

        Else
            ' The scheme is stored as written before it is validated, so an unknown scheme stays
            ' in EncodingScheme even though this call then throws.
            mvarencodingScheme = decodingNode.Value
            ' Base64 ignores case here too. Invalid Base64 text makes FromBase64String throw
            ' FormatException, which is not wrapped.
            If StrComp(decodingNode.Value, "Base64", CompareMethod.Text) = 0 Then
                logMessage("Decoding Base64 encoded image.")
                mvarimage = System.Convert.FromBase64String(imageNode.InnerText)
            Else
                If StrComp(decodingNode.Value, "none", CompareMethod.Text) = 0 Then
                    logMessage("Image data is not encoded.")
                    ' The element text becomes UTF-16 bytes, two per character, so "ab" gives four
                    ' bytes; saveImage turns them back into the same text.
                    mvarimage = System.Text.Encoding.Unicode.GetBytes(imageNode.InnerText)
                Else
                    logMessage("loadImage Error: Unknown decoding scheme")
                    Throw New NSToolKitException("loadImage Error: Unknown decoding scheme")
                End If
            End If
        End If

        ' mimetype is required; chartFile and altText below are optional.
        Dim mimeTypeNode As XmlNode = imageAtts.GetNamedItem("mimetype")
        If mimeTypeNode Is Nothing Then
            logMessage("loadImage Error: Unable to determine image MIME Type")
            Throw New NSToolKitException("loadImage Error: Unable to determine image MIME Type")
        Else
            mvarmimeType = mimeTypeNode.Value
        End If

        ' chartFile and altText are copied even when empty, unlike the attributes below, which
        ' replace a value only when they have text.
        Dim chartFileNode = imageAtts.GetNamedItem("chartFile")
        If Not chartFileNode Is Nothing Then
            mvarchartFile = chartFileNode.Value
        End If

        Dim altTextNode = imageAtts.GetNamedItem("altText")
        If Not altTextNode Is Nothing Then
            mvaraltText = altTextNode.Value
        End If

        ' Numeric attributes go through CInt, so non-numeric text throws InvalidCastException here
        ' without a wrapper.
        Dim imageHeightNode = imageAtts.GetNamedItem("height")
        If Not imageHeightNode Is Nothing AndAlso imageHeightNode.Value.Length > 0 Then
            mvarimageHeight = CInt(imageHeightNode.Value)
        End If

        Dim imageWidthNode = imageAtts.GetNamedItem("width")
        If Not imageWidthNode Is Nothing AndAlso imageWidthNode.Value.Length > 0 Then
            mvarimageWidth = CInt(imageWidthNode.Value)
        End If

        ' A missing or empty value keeps the current field, which for a new object is the declared
        ' default, such as Verdana and font size 8.
        Dim dwellFontNode = imageAtts.GetNamedItem("dwellfont")
        If Not dwellFontNode Is Nothing AndAlso dwellFontNode.Value.Length > 0 Then
            mvardwellFont = dwellFontNode.Value
        End If

        Dim dwellFontColorNode = imageAtts.GetNamedItem("dwellfontrgba")
        If Not dwellFontColorNode Is Nothing AndAlso dwellFontColorNode.Value.Length > 0 Then
            mvardwellFontColor = dwellFontColorNode.Value
        End If

        Dim dwellAlignmentNode = imageAtts.GetNamedItem("dwellalignment")
        If Not dwellAlignmentNode Is Nothing AndAlso dwellAlignmentNode.Value.Length > 0 Then
            mvardwellAlignment = dwellAlignmentNode.Value
        End If

        Dim dwellColorNode = imageAtts.GetNamedItem("dwellrgba")
        If Not dwellColorNode Is Nothing AndAlso dwellColorNode.Value.Length > 0 Then
            mvardwellColor = dwellColorNode.Value
        End If

        Dim dwellBorderSizeNode = imageAtts.GetNamedItem("dwellbordersize")
        If Not dwellBorderSizeNode Is Nothing AndAlso dwellBorderSizeNode.Value.Length > 0 Then
            mvardwellBorderSize = CInt(dwellBorderSizeNode.Value)
        End If

        Dim dwellBorderColorNode = imageAtts.GetNamedItem("dwellborderrgba")
        If Not dwellBorderColorNode Is Nothing AndAlso dwellBorderColorNode.Value.Length > 0 Then
            mvardwellbordercolor = dwellBorderColorNode.Value
        End If

        Dim dwellFontSizeNode = imageAtts.GetNamedItem("dwellfontsize")
        If Not dwellFontSizeNode Is Nothing AndAlso dwellFontSizeNode.Value.Length > 0 Then
            mvardwellFontSize = CInt(dwellFontSizeNode.Value)
        End If

        ' Each highlight replaces its field only when its attributes are present. Otherwise the
        ' previous value stays, which is Nothing for a new object.
        Dim fb As FillBorder
        fb = loadFillBorder(imageAtts, "dwellhighlight")
        If Not IsNothing(fb) Then mvarDwellHighlight = fb
        fb = loadFillBorder(imageAtts, "legend")
        If Not IsNothing(fb) Then mvarLegendHighlight = fb
        fb = loadFillBorder(imageAtts, "zoom")
        If Not IsNothing(fb) Then mvarZoom = fb


        ' Runs last, so only a document that loads without throwing receives a new ID. The map
        ' name read earlier is replaced by this ID, so saveImage writes the map under the new
        ' name.
        mvaruniqueID = SharedFunctions.generateGUID()
        mvarmapName = mvaruniqueID

        logMessage("Leaving loadImage.")
    End Sub

    ''' <summary>
    ''' Reads one highlight group by prefix, mirroring serializeFillBorder, and returns Nothing when
    ''' neither the fillcolor nor the bordercolor attribute exists. Once a color is present, its
    ''' companion attributes must be present too. A missing opacity, style or thickness makes the
    ''' Value access fail on Nothing, and loadImage does not catch that.
    ''' </summary>
    Private Function loadFillBorder(ByRef imageAtts As XmlNamedNodeMap, ByRef prefix As String) As FillBorder
        Dim fillNode As XmlNode = imageAtts.GetNamedItem(prefix & "fillcolor")
        Dim borderNode As XmlNode = imageAtts.GetNamedItem(prefix & "bordercolor")

        Dim fb As FillBorder = Nothing
        ' For the prefix "zoom" this looks for zoomfillcolor and zoombordercolor. Either one alone
        ' creates a FillBorder with only that half filled in.
        If Not IsNothing(fillNode) Or Not IsNothing(borderNode) Then
            fb = New FillBorder
            If Not IsNothing(fillNode) Then
                fb.FillColor = fillNode.Value
                fillNode = imageAtts.GetNamedItem(prefix & "fillcoloropacity")
                fb.FillColorOpacity = fillNode.Value
            End If
            If Not IsNothing(borderNode) Then
                fb.BorderColor = borderNode.Value
                borderNode = imageAtts.GetNamedItem(prefix & "bordercoloropacity")
                fb.BorderColorOpacity = borderNode.Value
                ' style and thickness are converted with CInt, so they must be numeric text.
                fb.Style = CInt(imageAtts.GetNamedItem(prefix & "style").Value)
                fb.Thickness = CInt(imageAtts.GetNamedItem(prefix & "thickness").Value)
            End If
        End If
        Return fb

    End Function
#End Region

#Region "Properties"

    ''' <summary>
    ''' Written as the image element's height attribute; loadImage sets it only from a non-empty
    ''' value.
    ''' </summary>
    Public Property ImageHeight() As Integer
        Get
            ImageHeight = mvarimageHeight
        End Get
        Set(ByVal Value As Integer)
            mvarimageHeight = Value
        End Set
    End Property

    Public Property ImageWidth() As Integer
        Get
            ImageWidth = mvarimageWidth
        End Get
        Set(ByVal Value As Integer)
            mvarimageWidth = Value
        End Set
    End Property

    Public Property DwellFontSize() As Integer
        Get
            DwellFontSize = mvardwellFontSize
        End Get
        Set(ByVal Value As Integer)
            mvardwellFontSize = Value
        End Set
    End Property

    Public Property DwellFontColor() As String
        Get
            DwellFontColor = mvardwellFontColor
        End Get
        Set(ByVal Value As String)
            mvardwellFontColor = Value
        End Set
    End Property


    Public Property DwellAlignment() As String
        Get
            DwellAlignment = mvardwellAlignment
        End Get
        Set(ByVal Value As String)
            mvardwellAlignment = Value
        End Set
    End Property

    Public Property DwellFont() As String
        Get
            DwellFont = mvardwellFont
        End Get
        Set(ByVal Value As String)
            mvardwellFont = Value
        End Set
    End Property


    Public Property DwellColor() As String
        Get
            DwellColor = mvardwellColor
        End Get

        Set(ByVal Value As String)
            mvardwellColor = Value
        End Set
    End Property

    Public Property DwellBorderSize() As Integer
        Get
            DwellBorderSize = mvardwellBorderSize
        End Get

        Set(ByVal Value As Integer)
            mvardwellBorderSize = Value
        End Set
    End Property

    ''' <summary>
    ''' An empty name makes saveImage write an empty map element and ignore the Map array. After
    ''' loadImage it equals UniqueID.
    ''' </summary>
    Public Property MapName() As String
        Get
            MapName = mvarmapName
        End Get
        Set(ByVal Value As String)
            mvarmapName = Value
        End Set
    End Property

    ''' <summary>
    ''' Gets and replaces the array reference itself. An array built for saveImage should leave
    ''' index 0 unused and start its areas at 1.
    ''' </summary>
    Public Property Map() As MapElement()
        Get
            Map = mvarmap
        End Get
        Set(ByVal Value As MapElement())
            mvarmap = Value
        End Set
    End Property


    ''' <summary>
    ''' loadImage sets a new value from SharedFunctions.generateGUID on every load that completes.
    ''' </summary>
    Public Property UniqueID() As String
        Get
            UniqueID = mvaruniqueID
        End Get
        Set(ByVal Value As String)
            mvaruniqueID = Value
        End Set
    End Property


    Public Property MIMEType() As String
        Get
            MIMEType = mvarmimeType
        End Get
        Set(ByVal Value As String)
            mvarmimeType = Value
        End Set
    End Property


    ''' <summary>
    ''' The raw image bytes; saveImage writes them as Base64 or as UTF-16 text depending on
    ''' EncodingScheme.
    ''' </summary>
    Public Property Image() As Byte()
        Get
            Image = mvarimage
        End Get
        Set(ByVal Value As Byte())
            mvarimage = Value
        End Set
    End Property


    Public Property ChartFile() As String
        Get
            ChartFile = mvarchartFile
        End Get
        Set(ByVal Value As String)
            mvarchartFile = Value
        End Set
    End Property

    Public Property AltText() As String
        Get
            AltText = mvaraltText
        End Get
        Set(ByVal Value As String)
            mvaraltText = Value
        End Set
    End Property

    ''' <summary>
    ''' Only a case-insensitive "Base64" selects Base64 output, and loadImage accepts only Base64 or
    ''' none.
    ''' </summary>
    Public Property EncodingScheme() As String
        Get
            EncodingScheme = mvarencodingScheme
        End Get
        Set(ByVal Value As String)
            mvarencodingScheme = Value
        End Set
    End Property

    ''' <summary>
    ''' Non-empty text makes saveImage append an error element after the image.
    ''' </summary>
    Public Property ErrorText() As String
        Get
            Return mvarerror
        End Get
        Set(ByVal value As String)
            mvarerror = value
        End Set
    End Property

    ''' <summary>
    ''' Any value other than ERROR_SUCCESS is written as the type attribute, and ERROR_INTERNAL
    ''' makes loadImage throw.
    ''' </summary>
    Public Property ErrorType() As Integer
        Get
            Return mvarerrorType
        End Get
        Set(ByVal value As Integer)
            mvarerrorType = value
        End Set
    End Property

    ''' <summary>
    ''' When this is Nothing, the dwellhighlight attributes are left out of the saved image element.
    ''' </summary>
    Public Property DwellHighlight() As FillBorder
        Get
            DwellHighlight = mvarDwellHighlight
        End Get
        Set(ByVal Value As FillBorder)
            mvarDwellHighlight = Value
        End Set
    End Property

    Public Property LegendHighlight() As FillBorder
        Get
            LegendHighlight = mvarLegendHighlight
        End Get
        Set(ByVal Value As FillBorder)
            mvarLegendHighlight = Value
        End Set
    End Property

    Public Property Zoom() As FillBorder
        Get
            Zoom = mvarZoom
        End Get
        Set(ByVal Value As FillBorder)
            mvarZoom = Value
        End Set
    End Property

    Public Property DwellBorderColor() As String
        Get
            DwellBorderColor = mvardwellbordercolor
        End Get
        Set(ByVal Value As String)
            mvardwellbordercolor = Value
        End Set
    End Property

    'local variable(s) to hold property value(s)
    Private mvaraltText As String = ""
    Private mvarchartFile As String = ""
    ''' <summary>
    ''' Unset until loaded or assigned; saveImage reads it on both encoding paths, so it must be set
    ''' before saving.
    ''' </summary>
    Private mvarimage() As Byte
    Private mvarmimeType As String = ""
    Private mvaruniqueID As String = ""
    ''' <summary>
    ''' Allocated by loadImage with element 0 empty; it stays unset after the parameterless
    ''' constructor.
    ''' </summary>
    Private mvarmap() As MapElement
    Private mvarmapName As String = ""
    'local variable(s) to hold property value(s)
    Private mvardwellBorderSize As Integer = 1
    Private mvardwellColor As String = ""
    Private mvardwellFont As String = "Verdana"
    ''' <summary>
    ''' Default dwell font color, used when the document has no dwellfontrgba value; it is kept as
    ''' text.
    ''' </summary>
    Private mvardwellFontColor As String = "0, 0, 0, 1"
    Private mvardwellAlignment As String = "center"
    Private mvardwellFontSize As Integer = 8
    Private mvarimageWidth As Integer = 0
    Private mvarimageHeight As Integer = 0
    ''' <summary>
    ''' Empty by default, which makes saveImage take the text path rather than Base64.
    ''' </summary>
    Private mvarencodingScheme As String = ""
    Private mvarDwellHighlight As FillBorder
    Private mvarLegendHighlight As FillBorder
    Private mvarZoom As FillBorder
    Private mvardwellbordercolor As String = ""
#End Region

End Class
