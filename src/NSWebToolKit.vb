' Turns chart definition files into HTML fragments for web pages, building on the base toolkit's
' chart generation. Both public entry points follow the same path: resolve the image return path,
' take caller options such as the applet type and a no-data message out of the variables table,
' call getChart, then build either drill-down markup through DefaultPageCreator or a plain image
' tag from embedded HTML templates. A chart of type applet is requested as RCDL and wrapped by
' getAppletSource into the Applet.html template. The variables table a caller passes in is
' modified in place.
Imports System.Drawing
Imports System.Data
Imports System.Web
Imports Microsoft.VisualBasic

Public Class NSWebToolKit
    Inherits NSToolKit

    ''' <summary>
    ''' Key in the variables table whose value becomes the applet codebase; when it is absent,
    ''' getChartAsImageTag uses /classes and getChartAsImageAndMap passes ITSANAPPLET with nothing
    ''' after it.
    ''' </summary>
    Public Shared APPLET_CODEBASE_VARIABLE As String = "APPLET_CODEBASE"

    ''' <summary>
    ''' Placeholders in the Applet.html template, replaced in getAppletSource with the codebase and
    ''' the chosen applet class.
    ''' </summary>
    Private Shared CODEBASE_VAR As String = "$codebase"
    Private Shared APPLET_CLASSNAME_VAR As String = "$applet_classname"


    ''' <summary>
    ''' Each constructor only forwards its arguments to the matching NSToolKit constructor.
    ''' </summary>
    Public Sub New()
        MyBase.New()
    End Sub

    Public Sub New(ByVal projectName As String)
        MyBase.New(projectName)
    End Sub

    Public Sub New(ByVal projectName As String, ByVal serverName As String, ByVal serverPort As Short)
        MyBase.New(projectName, serverName, serverPort)
    End Sub

    Public Sub New(ByVal projectName As String, ByVal serverName As String, ByVal serverPort As Short, ByVal userName As String, ByVal userPassword As Integer)
        MyBase.New(projectName, serverName, serverPort, userName, userPassword)
    End Sub


    Public Sub New(ByVal projectName As String, ByVal serverName As String, ByVal serverPort As Short, ByVal userName As String, ByVal userPassword As String, ByVal secureConnection As Boolean)
        MyBase.New(projectName, serverName, serverPort, userName, userPassword, secureConnection)
    End Sub

    ''' <summary>
    ''' The overloads fill in defaults step by step before reaching the five-argument form: an empty
    ''' table, ImageMapCreator.HREF_DEFAULT, a fragment rather than a full page, and an empty return
    ''' path.
    ''' </summary>
    Public Function getChartAsImageAndMap(ByVal chartFile As String) As String
        Return getChartAsImageAndMap(chartFile, New Hashtable)
    End Function

    Public Function getChartAsImageAndMap(ByVal chartFile As String, ByVal variables As Hashtable) As String
        Return getChartAsImageAndMap(chartFile, variables, ImageMapCreator.HREF_DEFAULT)
    End Function

    Public Function getChartAsImageAndMap(ByVal chartFile As String, ByVal variables As Hashtable, ByVal defaultHref As String) As String
        Return getChartAsImageAndMap(chartFile, variables, defaultHref, False)
    End Function

    Public Function getChartAsImageAndMap(ByVal chartFile As String, ByVal variables As Hashtable, ByVal defaultHref As String, ByVal fullPage As Boolean) As String
        Return getChartAsImageAndMap(chartFile, variables, defaultHref, fullPage, "")
    End Function

    ''' <summary>
    ''' Builds drill-down markup for a chart; the caller's table loses nodataMessage and may gain
    ''' defaulthref.
    ''' </summary>
    Public Function getChartAsImageAndMap(ByVal chartFile As String, ByVal variables As Hashtable, ByVal defaultHref As String, ByVal fullPage As Boolean, ByVal imageReturnPath As String) As String
        logMessage("Entering getChartAsImageAndMap...")

        ' An empty return path falls back first to the defaultSRC toolkit setting and then to
        ' DefaultPageCreator.IMAGE_RETURN_PATH_DEFAULT, so a non-empty caller value always wins.
        If imageReturnPath.Length = 0 Then
            imageReturnPath = SharedFunctions.ToolKitRegValue("defaultSRC")
            If imageReturnPath.Length = 0 Then
                imageReturnPath = DefaultPageCreator.IMAGE_RETURN_PATH_DEFAULT
            End If
        End If
        logMessage("Image Return Path: " + imageReturnPath)


        ' A non-default href reaches chart generation as the defaulthref variable unless the
        ' caller already supplied one, which is kept. StrComp compares without case, so a
        ' differently cased default still counts as the default and adds nothing.
        If Not defaultHref Is Nothing And StrComp(defaultHref, ImageMapCreator.HREF_DEFAULT, CompareMethod.Text) <> 0 Then
            If IsNothing(variables) Then
                variables = New Hashtable()
            End If
            If Not variables.Contains("defaulthref") Then
                variables.Add("defaulthref", defaultHref)
            End If
        End If


        ' An applet request goes to getChart with type RCDL. The type is set back to lowercase
        ' applet before the page is built, so a caller's Applet comes back as applet.
        Dim applet As Boolean = False
        If variables.Contains("type") Then
            Dim type As String = variables("type")
            If type.ToLower().Equals("applet") Then
                applet = True
                variables("type") = "RCDL"
            End If
        End If

        ' The no-data message is removed from the table so it is not passed to getChart, and it is
        ' used only if the chart reports ERROR_NO_DATA.
        Dim noDataMessage As String = Nothing
        If variables.Contains("nodataMessage") Then
            noDataMessage = variables("nodataMessage")
            variables.Remove("nodataMessage")
        End If
        ' The third argument is True here and False in getChartAsImageTag; a Nothing result
        ' becomes an NSToolKitException.
        Dim chart As ServerGeneratedImage = getChart(chartFile, variables, True)

        If chart Is Nothing Then
            Throw New NSToolKitException("getChartAsImageAndMap: Unable to generate ServerGeneratedImage.")
        End If

        Dim page As String
        ' With an ErrorType of ERROR_NO_DATA and a caller-supplied message, that message is
        ' returned verbatim in place of any chart HTML.
        If chart.ErrorType = ServerGeneratedImage.ERROR_NO_DATA And Not noDataMessage Is Nothing Then
            page = noDataMessage
        Else
            ' For applets the return path argument becomes ITSANAPPLET followed by any codebase,
            ' so a codebase of /java gives ITSANAPPLET/java, and DefaultPageCreator receives that
            ' string as the image return path.
            If applet Then
                variables("type") = "applet"

                If variables.Contains(APPLET_CODEBASE_VARIABLE) Then
                    imageReturnPath = "ITSANAPPLET" & variables(APPLET_CODEBASE_VARIABLE)
                Else
                    imageReturnPath = "ITSANAPPLET"
                End If
            End If
            Dim pageCreator As New DefaultPageCreator()
            ' fullPage chooses a whole drill-down page over just the image with its map; both
            ' calls get the toolkit's accessibility settings.
            If fullPage Then
                page = pageCreator.getDefaultDrillDownPage(chart, defaultHref, AccessibilityMode, AMActiveLabelTextTemplate, AMChartDescription, imageReturnPath)
            Else
                page = pageCreator.getDefaultDrillDownImage(chart, defaultHref, AccessibilityMode, AMActiveLabelTextTemplate, AMChartDescription, imageReturnPath)
            End If
        End If

        Return page

    End Function

    Public Function getChartAsImageTag(ByVal chartFile As String) As String
        Return getChartAsImageTag(chartFile, New Hashtable)
    End Function

    Public Function getChartAsImageTag(ByVal chartFile As String, ByVal variables As Hashtable) As String
        Return getChartAsImageTag(chartFile, variables, "")
    End Function

    ''' <summary>
    ''' Returns markup for the chart alone: applet markup, a drill-down page for the listed
    ''' non-image MIME types, or an img tag from a template. Like getChartAsImageAndMap it removes
    ''' nodataMessage from the caller's table, and for applets it leaves type set to RCDL.
    ''' </summary>
    Public Function getChartAsImageTag(ByVal chartFile As String, ByVal variables As Hashtable, ByVal imageReturnPath As String) As String
        logMessage("Entering getChartAsImageTag...")

        If (imageReturnPath.Length = 0) Then
            imageReturnPath = SharedFunctions.ToolKitRegValue("defaultSRC")
            If imageReturnPath.Length = 0 Then
                imageReturnPath = DefaultPageCreator.IMAGE_RETURN_PATH_DEFAULT
            End If
        End If
        logMessage("Image Return Path: " + imageReturnPath)

        Dim applet As Boolean = False
        If variables.Contains("type") Then
            Dim type As String = variables("type")
            If type.ToLower().Equals("applet") Then
                applet = True
                variables("type") = "RCDL"
            End If
        End If

        Dim noDataMessage As String = Nothing
        If variables.Contains("nodataMessage") Then
            noDataMessage = variables("nodataMessage")
            variables.Remove("nodataMessage")
        End If
        Dim chart As ServerGeneratedImage = getChart(chartFile, variables, False)

        If chart Is Nothing Then
            Throw New NSToolKitException("getChartAsImageTag: Unable to generate ServerGeneratedImage.")
        End If

        Dim html As String

        If chart.ErrorType = ServerGeneratedImage.ERROR_NO_DATA And Not noDataMessage Is Nothing Then
            html = noDataMessage
        Else
            logMessage("Creating chart image tag.")

            Dim source As String = ""
            ' Applet charts skip the session and template steps, and the codebase defaults to
            ' /classes here.
            If (applet) Then
                If variables.Contains(APPLET_CODEBASE_VARIABLE) Then
                    source = getAppletSource(chart, variables(APPLET_CODEBASE_VARIABLE))
                Else
                    source = getAppletSource(chart, "/classes")
                End If
            Else
                ' The chart is kept in the session under its UniqueID, the same ID placed in the
                ' image URL below. Outside a web request HttpContext.Current is Nothing; the
                ' resulting exception is logged and the tag is still built.
                Try
                    HttpContext.Current.Session(chart.UniqueID) = chart
                Catch ex As Exception
                    logMessage("Not Web Enabled.  Unable to save image to session")
                End Try
                ' These six MIME types, compared without case, are not shown through an img tag
                ' and get the drill-down page instead.
                If StrComp(chart.MIMEType, "application/x-shockwave-flash", CompareMethod.Text) = 0 Or StrComp(chart.MIMEType, "application/pdf", CompareMethod.Text) = 0 Or StrComp(chart.MIMEType, "text/cdl", CompareMethod.Text) = 0 Or StrComp(chart.MIMEType, "text/text", CompareMethod.Text) = 0 Or StrComp(chart.MIMEType, "text/applet", CompareMethod.Text) = 0 Or StrComp(chart.MIMEType, "image/svg+xml", CompareMethod.Text) = 0 Then
                    Dim defaultPageCreator As New DefaultPageCreator()
                    source = defaultPageCreator.getDefaultDrillDownPage(chart, imageReturnPath, AccessibilityMode, AMActiveLabelTextTemplate, AMChartDescription)
                Else
                    ' The chosen template's SRC, ALT, WIDTH and HEIGHT placeholders are filled
                    ' below; for example, return path chart.aspx and UniqueID abc give the src
                    ' chart.aspx?image=abc.
                    If AccessibilityMode Then
                        source = SharedFunctions.LoadResourceString("AccessibleImageSource.html")
                    Else
                        source = SharedFunctions.LoadResourceString("ImageSource.html")
                    End If
                    source = source.Replace(DefaultPageCreator.SRC_VAR, imageReturnPath + "?image=" + chart.UniqueID)
                    ' In accessibility mode the alt text comes from SharedFunctions.getAlt, using
                    ' the chart's own AltText and the configured description; otherwise the
                    ' description alone is used.
                    If AccessibilityMode Then
                        source = source.Replace(DefaultPageCreator.ALT_VAR, SharedFunctions.getAlt(chart.AltText, AMChartDescription))
                    Else
                        source = source.Replace(DefaultPageCreator.ALT_VAR, AMChartDescription)
                    End If
                    source = source.Replace(DefaultPageCreator.WIDTH_VAR, CStr(chart.ImageWidth))
                    source = source.Replace(DefaultPageCreator.HEIGHT_VAR, CStr(chart.ImageHeight))
                End If
            End If

            html = source

            logMessage("Leaving getChartAsImageTag.")

        End If
        Return html
    End Function

    ''' <summary>
    ''' Fills Applet.html with the chart's RCDL text, the codebase, the applet class named by the
    ''' chart keyword and the size from ChartSize, ChartWidth and ChartHeight.
    ''' </summary>
    Friend Shared Function getAppletSource(ByVal chart As ServerGeneratedImage, ByVal codebase As String) As String
        ' The RCDL is inserted first, so the keyword and size searches below look through the
        ' template together with the inserted chart text.
        Dim source As String = SharedFunctions.LoadResourceString("Applet.html")
        ' The chart bytes are read as UTF-16 text, so the RCDL must arrive in that
        ' encoding. Apostrophes become &#39; before insertion.
        Dim encodedImage As String = System.Text.Encoding.Unicode.GetString(chart.Image).Replace("'", "&#39;")
        source = source.Replace(DefaultPageCreator.SRC_VAR, encodedImage)
        source = source.Replace(CODEBASE_VAR, codebase)
        ' The first keyword found in this order picks the class. If none is found, the class
        ' placeholder stays in the markup.
        If (source.IndexOf("BARCHART;") > -1) Then
            source = source.Replace(APPLET_CLASSNAME_VAR, "netcharts.apps.NFBarchartApp")
        ElseIf (source.IndexOf("BOXCHART;") > -1) Then
            source = source.Replace(APPLET_CLASSNAME_VAR, "netcharts.apps.NFBoxchartApp")
        ElseIf (source.IndexOf("BUBBLECHART;") > -1) Then
            source = source.Replace(APPLET_CLASSNAME_VAR, "netcharts.apps.NFBubbleChartApp")
        ElseIf (source.IndexOf("COMBOCHART;") > -1) Then
            source = source.Replace(APPLET_CLASSNAME_VAR, "netcharts.apps.NFComboChartApp")
        ElseIf (source.IndexOf("CONTOURCHART;") > -1) Then
            source = source.Replace(APPLET_CLASSNAME_VAR, "netcharts.apps.NFContourChartApp")
        ElseIf (source.IndexOf("DIAGRAM;") > -1) Then
            source = source.Replace(APPLET_CLASSNAME_VAR, "netcharts.apps.NFDiagramApp")
        ElseIf (source.IndexOf("DIALCHART;") > -1) Then
            source = source.Replace(APPLET_CLASSNAME_VAR, "netcharts.apps.NFDialChartApp")
        ElseIf (source.IndexOf("LINECHART;") > -1) Then
            source = source.Replace(APPLET_CLASSNAME_VAR, "netcharts.apps.NFLineChartApp")
        ElseIf (source.IndexOf("PIECHART;") > -1) Then
            source = source.Replace(APPLET_CLASSNAME_VAR, "netcharts.apps.NFPiechartApp")
        ElseIf (source.IndexOf("POLARCHART;") > -1) Then
            source = source.Replace(APPLET_CLASSNAME_VAR, "netcharts.apps.NFPolarChartApp")
        ElseIf (source.IndexOf("RADARCHART;") > -1) Then
            source = source.Replace(APPLET_CLASSNAME_VAR, "netcharts.apps.NFRadarChartApp")
        ElseIf (source.IndexOf("STOCKCHART;") > -1) Then
            source = source.Replace(APPLET_CLASSNAME_VAR, "netcharts.apps.NFStockChartApp")
        ElseIf (source.IndexOf("STRIPCHART;") > -1) Then
            source = source.Replace(APPLET_CLASSNAME_VAR, "netcharts.apps.NFStripChartApp")
        ElseIf (source.IndexOf("TIMECHART;") > -1) Then
            source = source.Replace(APPLET_CLASSNAME_VAR, "netcharts.apps.NFTimeChartApp")
        ElseIf (source.IndexOf("XYCHART;") > -1) Then
            source = source.Replace(APPLET_CLASSNAME_VAR, "netcharts.apps.NFXYChartApp")
        End If

        Dim start As Integer
        Dim finish As Integer
        ' ChartSize = (400, 300); gives "400" for the width and " 300", with its leading
        ' space, for the height.
        If source.IndexOf("ChartSize") > -1 Then
            start = source.IndexOf("ChartSize") + "ChartSize".Length
            start = source.IndexOf("=", start) + 1
            start = source.IndexOf("(", start) + 1
            finish = source.IndexOf(")", start)
            Dim dims As String = source.Substring(start, finish - start).Trim()
            Dim splitDims As String() = dims.Split(","c)
            ' Replace swaps every occurrence, so a width or height set here leaves no placeholder
            ' for the ChartWidth or ChartHeight steps, and ChartSize wins when both appear. With
            ' ChartSize = (400) only the width is set, and ChartHeight can still supply the
            ' height.
            If splitDims.Length > 0 Then
                source = source.Replace(DefaultPageCreator.WIDTH_VAR, splitDims(0))
            End If
            If splitDims.Length > 1 Then
                source = source.Replace(DefaultPageCreator.HEIGHT_VAR, splitDims(1))
            End If
        End If
        ' The value runs from the first = after the keyword to the next semicolon and is trimmed,
        ' so ChartWidth = 500; gives 500. Only the first occurrence of each keyword in the
        ' combined text is read.
        If source.IndexOf("ChartWidth") > -1 Then
            start = source.IndexOf("ChartWidth") + "ChartWidth".Length
            start = source.IndexOf("=", start) + 1
            finish = source.IndexOf(";", start)
            Dim width As String = source.Substring(start, finish - start).Trim()
            source = source.Replace(DefaultPageCreator.WIDTH_VAR, width)
        End If
        ' Height is read the same way as width, so ChartHeight = 250; gives 250 when no ChartSize
        ' height filled the placeholder first.
        If source.IndexOf("ChartHeight") > -1 Then
            start = source.IndexOf("ChartHeight") + "ChartHeight".Length
            start = source.IndexOf("=", start) + 1
            finish = source.IndexOf(";", start)
            Dim height As String = source.Substring(start, finish - start).Trim()
            source = source.Replace(DefaultPageCreator.HEIGHT_VAR, height)
        End If
        Return source
    End Function
End Class
