Imports System
Imports System.Collections
Imports System.ComponentModel
Imports System.Data
Imports System.Drawing
Imports System.Xml
Imports System.Web
Imports System.IO




''' <summary>
''' Provides the main access to NetCharts Server
''' </summary>
Public Class NSToolKit
    Inherits Loggable

    ' Value Constants
    Public Shared TABLE_NAME_DEFAULT As String = "NetChartsServerData"

    ''' <summary>
    ''' Formats a String so it's contents can be used in an XML block, in Ncxml for example...
    ''' </summary>
    ''' <param name="str">String to format</param>
    ''' <returns>A XML String ready to be put in a XML block</returns>
    Public Shared Function formatForXML(str As String) As String
        ' Shared, so NCXML can be built by hand without creating a toolkit instance or
        ' contacting the server.
        Return SharedFunctions.XMLFormat(str)
    End Function
    ''' <summary>
    ''' Nothing is set here, so the server name stays empty and every request throws
    ''' NSToolKitException (empty server name) until setServerInfo or Server is set.
    ''' </summary>
    Public Sub New()

    End Sub


    ''' <summary>
    ''' These fields are read on every request, so changing a property affects only later calls.
    ''' One instance carries one server, project and set of credentials at a time.
    ''' </summary>
    Private mvarserver As String = ""             'local copy
    ''' <summary>
    ''' The port starts at the server default and is stored as a Short. Values below 1 are
    ''' replaced by the default at request time in getReply.
    ''' </summary>
    Private mvarport As Short = HttpRequester.NETCHARTS_SERVER_DEFAULT_PORT      'local copy
    Private mvarproject As String = ""            'local copy
    Private mvarsecure As Boolean = False       'local copy
    Private mvaruser As String = ""               'local copy
    Private mvaruserpassword As String = ""       'local copy
    Private mvaraccessibilitymode As Boolean = False 'local copy

    'local copy
    Private mvaramactivelabeltexttemplate As String = ""
    'local copy
    Private mvaramchartdescription As String = ""

    ''' <summary>
    ''' Initialize the project to use to get server reply
    ''' </summary>
    ''' <param name="projectName">Name of the project to use</param>
    Public Sub New(projectName As String)
        ' No value is checked here. An empty project or server is accepted now and only fails
        ' when a request is made.
        setProject(projectName)
    End Sub

    ''' <summary>
    ''' Initialize the project name and the NetCharts Server location
    ''' </summary>
    ''' <param name="projectName">name of the project to use</param>
    ''' <param name="serverName">Name of the server</param>
    ''' <param name="serverPort">Port for NetCharts Server request</param>
    Public Sub New(projectName As String, serverName As String, serverPort As Short)
        setProject(projectName)
        setServerInfo(serverName, serverPort)
    End Sub

    ''' <summary>
    ''' Initialize the project name and the NetCharts Server Location, and the userName and password needed
    ''' for the project
    ''' </summary>
    ''' <param name="projectName">Name of the project to use</param>
    ''' <param name="serverName">Address of the NetCharts Server</param>
    ''' <param name="serverPort">Port to communicate to NetCharts Server</param>
    ''' <param name="userName">UserName to use with this project</param>
    ''' <param name="userPassword">User Password to use with this project</param>
    Public Sub New(projectName As String, serverName As String, serverPort As Short, userName As String, userPassword As Integer)
        setProject(projectName)
        setServerInfo(serverName, serverPort)
        ' The numeric password is sent as its decimal text, so 1234 becomes "1234". Leading
        ' zeros cannot be expressed this way; use the String overload for such passwords.
        setUserInfo(userName, CStr(userPassword))
    End Sub

    ''' <summary>
    ''' Initialize project, server location and user information
    ''' </summary>
    ''' <param name="projectName">Name of the project to use</param>
    ''' <param name="serverName">Address of NetCharts Server</param>
    ''' <param name="serverPort">Port to communicate with NetCharts Server</param>
    ''' <param name="user">User name to be used with this project</param>
    ''' <param name="password">User password to be used with this project</param>
    ''' <param name="secureConnection">Indicates a secure connection (use SSL == https</param>
    Public Sub New(projectName As String, serverName As String, serverPort As Short, user As String, password As String,
        secureConnection As Boolean)
        setProject(projectName)
        setServerInfo(serverName, serverPort)
        ' Credentials are kept as given. Only the UserName getter trims; requests use the
        ' stored value.
        setUserInfo(user, password)
        setSecure(secureConnection)
    End Sub

    Public Function getRolloverJavaScript(path As String) As String
        Dim dpc As New DefaultPageCreator()
        Return dpc.getRolloverJavaScript(path)
    End Function

    Public Function getSVGJavaScript(path As String, includeSVGWeb As Boolean, forceFlash As Boolean, includeFakeSmil As Boolean, forceFakeSmil As Boolean) As String
        Dim dpc As New DefaultPageCreator()
        Return dpc.getSVGJavaScript(path, includeSVGWeb, forceFlash, includeFakeSmil, forceFakeSmil)
    End Function

    Public Function getSVGJavaScript(path As String, includeSVGWeb As Boolean, forceFlash As Boolean) As String
        Dim dpc As New DefaultPageCreator()
        Return dpc.getSVGJavaScript(path, includeSVGWeb, forceFlash)
    End Function

    Public Function getSVGJavaScript(path As String) As String
        Dim dpc As New DefaultPageCreator()
        ' Both flags are passed as false, so this call matches the three-argument overload
        ' with includeSVGWeb and forceFlash off.
        Return dpc.getSVGJavaScript(path, false, false)
    End Function

    Public Function getRolloverJavaScript() As String
        Dim dpc As New DefaultPageCreator()
        ' A new DefaultPageCreator is made on each call, so no state carries over between
        ' these script helpers.
        Return dpc.getRolloverJavaScript()
    End Function
    ''' <summary>
    ''' Sets the indicator of a secure connection for the .NET Http Requester
    ''' Default = false
    ''' </summary>
    ''' <returns>current indicator </returns>
    Public Property Secure() As Boolean
        Get
            Secure = mvarsecure
        End Get
        Set(value As Boolean)
            mvarsecure = value
        End Set
    End Property
    ''' <summary>
    ''' Indicator of a secure connection for the .NET Http Requester
    ''' </summary>
    ''' <param name="secureConnection">boolean value indicating IF a secure connection should be used</param>
    Public Sub setSecure(secureConnection As Boolean)
        ' Only takes effect on the next request, because getReply reads mvarsecure on each
        ' call.
        Secure = secureConnection
    End Sub
    ''' <summary>
    ''' Name of the project being used
    ''' </summary>
    ''' <returns>current project</returns>
    Public Property Project() As String
        Get
            Project = mvarproject
        End Get
        Set(value As String)
            mvarproject = value
        End Set
    End Property
    ''' <summary>
    ''' Location of the NetCharts Server
    ''' </summary>
    ''' <returns>Returns the current server name</returns>
    Public Property Server() As String
        Get
            ' Trimmed on read only; the field keeps whatever the setter stored. getServerReply
            ' passes the raw field, not this value, so assigning Server directly with spaces
            ' sends them. setServerInfo trims before storing.
            Server = mvarserver.Trim()
        End Get
        Set(value As String)
            mvarserver = value
        End Set
    End Property
    ''' <summary>
    ''' Port of the NetCharts Server location
    ''' </summary>
    ''' <returns>Returns the current port</returns>
    Public Property Port() As Integer
        Get
            Port = mvarport
        End Get
        Set(value As Integer)
            ' CShort throws OverflowException for values above 32767 or below -32768. For
            ' example, 40000 fails here rather than at request time. 0 and negatives are
            ' stored and replaced by the default port when a request is made.
            mvarport = CShort(value)
        End Set
    End Property

    ''' <summary>
    ''' Allows the user to set the project
    ''' </summary>
    ''' <param name="projectName">Name of the project to use</param>
    Public Sub setProject(projectName As String)
        Project = projectName
    End Sub

    ''' <summary>
    ''' Set the location of the Server and the port used 
    ''' </summary>
    ''' <param name="serverName">Server location</param>
    ''' <param name="serverPort">port address</param>
    Public Sub setServerInfo(serverName As String, serverPort As Integer)
        ' A Nothing serverName throws NullReferenceException on Trim before anything is
        ' stored.
        Server = serverName.Trim()
        Port = serverPort
    End Sub

    ''' <summary>
    ''' Gets or sets the UserName used in the Project
    ''' </summary>
    ''' <returns>Current User Name</returns>
    Public Property UserName() As String
        Get
            ' The trim applies to this getter only. getReply sends mvaruser as stored, so
            ' spaces set through the setter reach the server.
            UserName = mvaruser.Trim()
        End Get
        Set(value As String)
            mvaruser = value
        End Set
    End Property
    ''' <summary>
    ''' Gets or sets the Password for the User name needed for project
    ''' </summary>
    ''' <returns>Password to use</returns>
    Public Property UserPassword() As String
        Get
            UserPassword = mvaruserpassword
        End Get
        Set(value As String)
            mvaruserpassword = value
        End Set
    End Property
    ''' <summary>
    ''' Allows the setting of user and password for a project 
    ''' </summary>
    ''' <param name="user">user name</param>
    ''' <param name="password">password for user</param>
    Public Sub setUserInfo(user As String, password As String)
        UserName = user
        UserPassword = password
    End Sub
    ''' <summary>
    ''' Allows the setting of accessibility mode for Chart accessibility for the
    ''' toolkit
    ''' </summary>
    ''' <returns>accessibility mode setting</returns>
    Public Property AccessibilityMode() As Boolean
        Get
            AccessibilityMode = mvaraccessibilitymode
        End Get
        Set(value As Boolean)
            mvaraccessibilitymode = value
        End Set
    End Property

    ''' <summary>
    ''' Allows the setting and getting of the active chart label Text template
    ''' to use if an Active chart label has no Text property when using
    ''' chart accessibility
    ''' </summary>
    ''' <returns>Current Active Chart Text Template</returns>
    Public Property AMActiveLabelTextTemplate() As String
        Get
            AMActiveLabelTextTemplate = mvaramactivelabeltexttemplate
        End Get
        Set(value As String)
            mvaramactivelabeltexttemplate = value
        End Set
    End Property

    ''' <summary>
    ''' Allows the setting and getting of the chart description
    ''' makes it more accessible to visually impaired users.  
    ''' </summary>
    ''' <returns>The chart Description</returns>
    Public Property AMChartDescription() As String
        Get
            AMChartDescription = mvaramchartdescription
        End Get
        Set(value As String)
            mvaramchartdescription = value
        End Set
    End Property

    ''' <summary>
    ''' Method used to get a reply from a server
    ''' </summary>
    ''' <param name="server">String object containing server address</param>
    ''' <param name="port">Integer value of the port to use</param>
    ''' <param name="serverFile">String object containing the file name of the server file to return</param>
    ''' <param name="variables">Hashtable object containing the variables to pass to the server file</param>
    ''' <returns>Server Reply</returns>
    Private Function getReply(server As String, port As Short,
    serverFile As String, variables As Hashtable) As ServerReply
        logMessage("Entering getReply...")
        ' Make sure that server is not empty
        If server.Length = 0 Then
            logMessage("getReply: Invalid server (empty server name)")
            Throw New NSToolKitException("getReply: Invalid server (empty server name)")
        End If
        ' Make sure Server file is not empty
        If serverFile.Length = 0 Then
            logMessage("getReply: Invalid server file name (empty server file name)")
            Throw New NSToolKitException("getReply: Invalid server file name (empty server file name)")
        End If
        ' A port of 0 or any negative value falls back to the default port rather than
        ' failing, so an unset port still reaches the server.
        If port<1 Then port = HttpRequester.NETCHARTS_SERVER_DEFAULT_PORT
        Dim reply As ServerReply
        ' Create POST data
        Dim data As String = SharedFunctions.createPostData(variables)
        ' Only the length is logged. The post data can hold a whole NCXML payload from
        ' putDataCacheEntry.
        logMessage("Query data Length: " & data.Length)

        Try
            Dim requester As HttpRequester = New HttpRequester()
            ' The secure flag and credentials are read here at call time, not when the toolkit
            ' was built. The project always comes from Me.Project, whatever variables say.
            reply = requester.PerformRequest(server, port,
                    Me.Project, serverFile, data, mvaruser, mvaruserpassword, mvarsecure)
        Catch e As Exception
            logMessage("getReply Error: " & e.Message)
            ' Every failure from the requester is wrapped. The original exception is kept as
            ' InnerException and its message is added to the prefix.
            Throw New NSToolKitException(e)
        End Try

        logMessage("Leaving getReply.")
        Return reply
    End Function


#Region "ChartPages"


    ''' <summary>
''' gets the server reply as a string
''' </summary>
    ''' <param name="serverFile">name of the project file to use</param>
''' <returns>String object containing the server data</returns>
    Public Function getServerReplyAsString(serverFile As String) As String
        Return getServerReplyAsString(serverFile, New Hashtable())
    End Function

    ''' <summary>
''' gets the server reply as a string
''' </summary>
    ''' <param name="serverFile">name of the project file to use</param>
''' <param name="variables">Hashtable object containing variables to pass to server file</param>
''' <returns>String object containing the server data</returns>
    Public Function getServerReplyAsString(serverFile As String, variables As Hashtable) As String
        logMessage("Entering getServerReplyAsString...")
        Dim buf As String
        Dim reply As ServerReply = getServerReply(serverFile, variables)
        ' Decoded with the encoding the reply reports, not a fixed one, so non-ASCII chart and
        ' table text comes back intact.
        buf = reply.ContentCharacterEncoding.GetString(reply.Content)
        logMessage("Leaving getServerReplyAsString.")
        Return buf
    End Function

    ''' <summary>
''' Get the server reply as A ServerReply Object
''' </summary>
    ''' <param name="serverFile">name of the project file to use</param>
''' <returns>ServerReply object</returns>
    Public Function getServerReply(serverFile As String) As ServerReply
        Return getServerReply(serverFile, New Hashtable())
    End Function

    ''' <summary>
    ''' get the server reply as A ServerReply Object
    ''' </summary>
    ''' <param name="serverFile">name of the project file to use</param>
    ''' <param name="variables">Hashtable object containing variables to pass to server file</param>
    ''' <returns>ServerReply object</returns>
    Public Function getServerReply(serverFile As String, variables As Hashtable) As ServerReply
        logMessage("Entering getServerReply...")
        Dim retVal As ServerReply
        retVal = getReply(mvarserver, mvarport, serverFile, variables)
        logMessage("Leaving getServerReply.")
        Return retVal
    End Function

    ''' <summary>
    ''' Save a PDF report File to disk
    ''' </summary>
    ''' <param name="pglFile">Name of PGL File to use</param>
    ''' <param name="fileName">Name of the file to save to</param>
    ''' <returns>boolean indicating successful save</returns>
    Public Function savePDFReport(pglFile As String, fileName As String) As Boolean
        Return savePDFReport(pglFile, fileName, New Hashtable())
    End Function

    ''' <summary>
    ''' Save a PDF report as a file to disk 
    ''' </summary>
    ''' <param name="pglFile">Name of PGL File to use</param>
    ''' <param name="fileName">Name of the file to save to</param>
    ''' <param name="variables">Hashtable containing any variables for the PGL File</param>
    ''' <returns>boolean indicating successful save</returns>
    Public Function savePDFReport(pglFile As String, fileName As String,
                                    variables As Hashtable) As Boolean
        logMessage("Entering savePDFReport...")
        Dim retVal As Boolean = true
        logMessage("File: " & fileName)

        if IsNothing(variables) Then
            variables = New Hashtable()
        End If
        ' The cleanup runs before the toolkit adds its own keys below. Whatever it strips, the
        ' keys added afterwards are still sent.
        SharedFunctions.removeUndesiredParameters(variables)
        If Not variables.Contains("type") Then
            ' A caller's own "type" wins; "PDF" is only a default.
            variables.Add("type", "PDF")
        End If
        ' The result is always True once this line returns. A failed request or write surfaces
        ' as an exception, not a False return.
        saveFile(getServerReply(pglFile, variables).Content(), fileName)

        logMessage("Leaving savePDFReport.")
        Return retVal

    End Function

    ''' <summary>
    ''' Get PDF report as a Byte Array
    ''' </summary>
    ''' <param name="pglFile">Name of the PGL File to use</param>
    ''' <returns>byte array containing the PDF file</returns>
    Public Function getPDFReport(pglFile As String) As Byte()
        Return getPDFReport(pglFile, New Hashtable())
    End Function

    ''' <summary>
    ''' Return a PDF Report in the form of a Byte Array
    ''' </summary>
    ''' <param name="pglFile">Name of the project file to use</param>
    ''' <param name="variables">Hashtable containing any variables to use with the pgl</param>
    ''' <returns>byte array containing the PDF file</returns>
    Public Function getPDFReport(pglFile As String,
                                    variables As Hashtable) As Byte()
        logMessage("Entering getPDFReport...")
        if IsNothing(variables) Then
            variables = New Hashtable()
        End If
        SharedFunctions.removeUndesiredParameters(variables)
        ' ContainsKey and Contains are the same test on a Hashtable.
        If Not variables.ContainsKey("type") Then
            variables.Add("type", "PDF")
        End If
        ' The bytes are returned as the server sent them. Nothing here checks that they form a
        ' PDF when the caller overrides "type".
        Dim report() As Byte = getServerReply(pglFile, variables).Content()
        logMessage("Leaving getPDFReport.")
        Return report

    End Function

    ''' <summary>
    ''' Saves the chart as a file on disk
    ''' </summary>
    ''' <param name="chartFile">Name of the chart file to use</param>
    ''' <param name="fileName">Name of the file to create</param>
    ''' <returns>A boolean which indicates success of the save</returns>
    Public Function saveChart(chartFile As String, fileName As String) As Boolean
        Return saveChart(chartFile, fileName, New Hashtable())
    End Function


    ''' <summary>
    ''' Saves the chart as a file on disk
    ''' </summary>
    ''' <param name="chartFile">name of the chart file to get the chart from</param>
    ''' <param name="fileName">name of the file to save the chart to</param>
    ''' <param name="variables">Hashtable containing variables to pass to the server Chart file</param>
    ''' <returns>Boolean defining th eresult of the save operation</returns>
    Public Function saveChart(chartFile As String, fileName As String, variables As Hashtable) As Boolean
        logMessage("Entering saveChart...")
        Dim retVal As Boolean = true
        logMessage("File: " & fileName)

        if IsNothing(variables) Then
            variables = New Hashtable()
        End If
        SharedFunctions.removeUndesiredParameters(variables)
        If Not variables.Contains("type") Then
            ' "PNG" is only a default. A caller-supplied "type" such as "JPEG" is kept and
            ' decides the saved format, whatever the file extension.
            variables.Add("type", "PNG")
        End If
        ' As with savePDFReport, the return value is always True. Failures arrive as
        ' exceptions.
        saveFile(getServerReply(chartFile, variables).Content(), fileName)

        logMessage("Leaving saveChart.")
        Return retVal

    End Function

    ''' <summary>
    ''' Gets a chart from the server and puts the server generated
    ''' image into a imageMap Class
    ''' </summary>
    ''' <param name="chartFile">The name of the chart file to get the chart from</param>
    ''' <returns>ServerGeneratedImage object containing the chart and the image map data</returns>
    Public Function getChart(chartFile As String) As ServerGeneratedImage
        Return getChart(chartFile, New Hashtable())
    End Function

    Public Function getChart(chartFile As String, variables As Hashtable) As ServerGeneratedImage
        Return getChart(chartFile, variables, True )
    End Function

    ''' <summary>
    ''' Gets a chart from the server and puts the server generated image into a
    ''' imageMap class
    ''' </summary>
    ''' <param name="chartFile">The name of the chart file to get the chart from</param>
    ''' <param name="variables">The variables to send to the chart file</param>
    ''' <param name="createImageMap">Indicator if an imagemap should be created or not</param>
    ''' <returns>ServerGeneratedImage object containing the chart and the image map data</returns>
    Public Function getChart(chartFile As String, variables As Hashtable, createImageMap As Boolean) As ServerGeneratedImage
        logMessage("Entering getChart...")
        if IsNothing(variables) Then
            variables = New Hashtable()
        End If
        SharedFunctions.removeUndesiredParameters(variables)
        ' The caller's Hashtable is changed in place, because keys are added to the passed
        ' object rather than a copy.
        If Not variables.Contains("type") Then
            variables.Add("type", "PNG")
        End If
        ' removeUndesiredParameters took "assgi" and "drilldown" out above, so Add finds neither,
        ' even in a Hashtable reused from an earlier getChart call.
        variables.Add("assgi", "true")
        ' "drilldown" is sent only when an image map is wanted. The caller must not pass it
        ' when createImageMap is True.
        if createImageMap then variables.Add("drilldown", "true")
        Dim chartDoc As ServerGeneratedImage
        Try
            ' Only NSToolKitException is caught and rethrown. Any other exception from the
            ' ServerGeneratedImage constructor passes to the caller unwrapped.
            chartDoc = new ServerGeneratedImage(getServerReplyAsString(chartFile, variables))
        Catch e As NSToolKitException
            Throw e
            End Try

        logMessage("Leaving getChart.")
        Return chartDoc
    End Function


#End Region ' ChartPages

#Region "Saves"


    ''' <summary>
    ''' Get the server generated chart, save it to a file,
    ''' and create an HTML page containing the image and the image map.
    ''' </summary>
    ''' <param name="chartFile">The file name of the chart template to use</param>
    ''' <param name="fileName">The file name that the image will be saved as (Note: If you want to 
    ''' specify an image type, include the extension in the file name.  If not, ".png" is assumed by default)</param>
    ''' <param name="imageSource">The file name or URL that should be used in the HTML page as the source of the image</param>
    ''' <returns>String containing the HTML page containing the server generated image and image map</returns>
    Public Function getChart(chartFile As String, fileName As String, imageSource As String) As String
        Return getChart(chartFile, fileName, imageSource, New Hashtable())
    End Function

    ''' <summary>
    ''' Get the server generated chart, save it to a file, and create an HTML page containing
    ''' the image and the image map.
    ''' </summary>
    ''' <param name="chartFile">The file name of the chart template to use</param>
    ''' <param name="fileName">The file name that the image will be saved as (Note: If you want to 
    ''' specify an image type, include the extension in the file name.  If not, ".png" is assumed by default)</param>
    ''' <param name="imageSource">The file name or URL that should be used in the HTML page as the source of the image</param>
    ''' <param name="variables">Directives/Settings to pass to the chart template</param>
    ''' <returns>String containing the HTML page containing the server generated image and image map</returns>
    Public Function getChart(chartFile As String, fileName As String, imageSource As String, variables As Hashtable) As String
        logMessage("Entering getChart...")
        logMessage("File name: " & fileName)
        logMessage("Image Source: " & imageSource)

        ' Empty names are rejected before any request is made. A Nothing fileName or
        ' imageSource throws NullReferenceException on Length instead.
        If fileName.Length = 0 Then
            Throw New NSToolKitException("getChart: Invalid file name.")
        End If
        If imageSource.Length = 0 Then
            Throw New NSToolKitException("getChart: Invalid image source.")
        End If


        ' The chart is requested and the page is built before the image is saved. A failed
        ' save therefore throws after the server has already rendered the chart, and no page
        ' is returned.
        Dim chart As ServerGeneratedImage = getChart(chartFile, variables, True)
        Dim page_creator As DefaultPageCreator = New DefaultPageCreator()
        ' The page refers to imageSource, not fileName. The caller must make imageSource point
        ' to wherever fileName will be served from.
        Dim page As String = page_creator.getDrillDownPage(chart, imageSource, ImageMapCreator.HREF_DEFAULT, AccessibilityMode, AMActiveLabelTextTemplate, AMChartDescription)


        Try
            ' An NSToolKitException from saveFile passes through as is. Any other error, such
            ' as an IOException from the stream, is wrapped with a save message.
            saveFile(chart.Image, fileName)
        Catch e As NSToolKitException
            Throw e
        Catch e As Exception
            Throw New NSToolKitException("getChart: Unable to save chart image.", e)
        End Try
        logMessage("Leaving getChart.")

        Return page
    End Function

    ''' <summary>
    ''' Save a file to disk
    ''' </summary>
    ''' <param name="bytes">ByteArray of data to save as a file</param>
    ''' <param name="fileName">name of the new file to save</param>
    ''' <returns>Boolean indicating success of Save</returns>
    Private Function saveFile(bytes() As Byte, fileName As String) As Boolean
        logMessage("Entering saveChartImage...")
        Dim fileInfo As New FileInfo(fileName)
        Dim fs As FileStream
        Dim retVal As Boolean

        ' The file is deleted first because the stream below opens with FileMode.CreateNew,
        ' which throws if the file exists. Deleting lets the same path be overwritten on every
        ' call.
        If fileInfo.Exists Then
            'Delete the existing file so we don't have the CreateNew error
            Try
                File.Delete(fileName)
            Catch e As Exception
                logMessage("Unable to delete existing file.  " & _
                "Error in saveFile. " & _
                "(Error: " & e.Message & ")")
                ' A file that cannot be deleted, for example because it is read-only or in
                ' use, stops the save before any directory or stream work.
                Throw New NSToolKitException("saveChartImage: Unable to save chart image.", e)
            End Try
        End If

        If Not fileInfo.Directory.Exists Then
            ' DirectoryInfo.Create also creates any missing parent folders, so a deep target
            ' path needs no setup.
            fileInfo.Directory.Create()
        End If

        logMessage("Opening " & fileName & " for access.")
        ' CreateNew still throws IOException if another writer creates the file between the
        ' delete above and this line.
        fs = New FileStream(fileName, FileMode.CreateNew)
        Dim bw As BinaryWriter = New BinaryWriter(fs)

        ' The whole array is written in one call. An empty array leaves a zero-length file.
        ' The file is closed even when the write fails.
        Try
            bw.Write(bytes)
        Finally
            bw.Close()
            fs.Close()
        End Try
        logMessage("Leaving saveFile.")
        
        
        return retVal
    End Function
#End Region 'Saves

#Region "HTML"

    ''' <summary>
    ''' Get the server generated image bye creating an imagemap page from a ServerGeneratedPage
    ''' </summary>
    ''' <param name="chartFile">chart file to that contains the server generated image</param>
    ''' <returns>ServerGeneratedPage object</returns>
    Public Function getChartPage(chartFile As String) As ServerGeneratedPage
        Return getChartPage(chartFile, New Hashtable())
    End Function

    ''' <summary>
    ''' Get the server generated image by creating an imagemap page from a ServerGeneratedPage
    ''' </summary>
    ''' <param name="chartFile">chart file to that contains the server generated image</param>
    ''' <param name="variables">Any parameters to pass to the server generated file</param>
    ''' <returns>ServerGeneratedPage object</returns>
    Public Function getChartPage(chartFile As String, variables As Hashtable) As ServerGeneratedPage
        Return getChartPage(chartFile, variables, "")
    End Function

    ''' <summary>
    ''' Get the server generated image by creating an imagemap page from a ServerGeneratedPage
    ''' </summary>
    ''' <param name="chartFile">chart file to that contains the server generated image</param>
    ''' <param name="variables">Any parameters to pass to the server generated file</param>
    ''' <param name="imageSource">Source address to use for the image</param>
    ''' <returns>ServerGeneratedPage object</returns>
    Public Function getChartPage(chartFile As String, variables As Hashtable,
                                    imageSource As String) As ServerGeneratedPage
        logMessage("Entering getChartPage...")

        ' Overloads always pass a Hashtable, but callers of this overload may pass Nothing, so
        ' one is created.
        If IsNothing(variables) Then
            variables = New Hashtable()
        End If
        SharedFunctions.removeUndesiredParameters(variables)
        If Not variables.Contains("type") Then
            variables.Add("type", "PNG")
        End If
        ' Both keys are added with Add, so a caller table that already holds "drilldown" or
        ' "asxml" throws ArgumentException. The caller's table keeps these keys after the
        ' call.
        variables.Add("drilldown", "true")
        variables.Add("asxml", "true")

        Dim chartDoc As ServerGeneratedPage

        Try
            chartDoc = new ServerGeneratedPage(GetServerReplyAsString(chartFile, variables))
            ' An empty imageSource keeps the image source tag the server wrote. A Nothing
            ' imageSource throws NullReferenceException here, and that exception is not caught
            ' below.
            If imageSource.Length > 0 Then
                logMessage("Changing the image source tag to '" & imageSource & "'.")
                chartDoc.setImageSourceTag(imageSource)
            End If
        Catch e As NSToolKitException
            Throw e
        End Try

        logMessage("Leaving getChartPage.")
        Return chartDoc
    End Function

    ''' <summary>
    ''' gets the server reply as a string
    ''' </summary>
    ''' <param name="tableFile">name of the project file to use</param>
''' <returns>String object containing the server data</returns>

    Public Function getTable(tableFile As String) As String
        Return getTable(tableFile, New Hashtable())
    End Function

    ''' <summary>
    ''' Method used to get a table as a string
    ''' </summary>
    ''' <param name="tableFile">a table file name to process</param>
    ''' <param name="variables">Hashtable object containing variables to pass to server file</param>
    ''' <returns>String object containing the server data, the HTML Table</returns>
    Public Function getTable(tableFile As String, variables As Hashtable) As String
        logMessage("Entering getTable...")
        ' No defaults or cleanup are applied here, unlike the chart methods. The variables go
        ' to the server as given.
        Dim buf As String = getServerReplyAsString(tableFile, variables)
        logMessage("Leaving getTable.")
        Return buf
    End Function


    Public Function getTable(tableFile As String, tableData As DataTable) As String
        Return Me.getTable(tableFile, tableData, New Hashtable())
    End Function


    Public Function getTable(tableFile As String, tableData As DataTable, variables As Hashtable) As String
        logMessage("Entering getTable...")

        '1) Put the data into a temporary cache
        Dim cache_key As String = "NSToolKit_getTable-" & System.Guid.NewGuid().ToString()
        ' The key is made unique per call with a new GUID, so concurrent getTable calls on one
        ' server do not overwrite each other's data.
        If IsNothing(variables) Then
            variables = New Hashtable()
        End If
        ' Both keys are set over any earlier value, as left by a call that reused the table, and
        ' stay in the caller's table afterwards.
        variables("cacheKey") = cache_key
        ' The data must be in the cache before the table request, because the server reads it
        ' back through /DATACACHE.nds using cacheKey. Nothing here removes the entry; it is
        ' left to the 60-minute lifespan.
        Me.putDataCacheEntry(cache_key, tableData, 60)

        '2) Set the tableDataSource to our UDF that retrieves the data from the cache
        variables("tableDataSource") = "/DATACACHE.nds"

        '3) Return the Html Page that holds the table
        Dim buf As String = Me.getTable(tableFile, variables)
        logMessage("Leaving getTable.")
        Return buf
    End Function
#End Region


#Region "DataCache"

    ''' <summary>
    ''' Puts a .NET Array object into the data cache
    ''' </summary>
    ''' <param name="cacheKey">a key to use in the cache to identify this object</param>
    ''' <param name="array">a dot net Array object</param>
    ''' <param name="lifeSpan">the number of minutes the data should live in the cache</param>
Public Sub putDataCacheEntry(cacheKey As String, array(,) As Object, lifeSpan As Integer)
        logMessage("Entering putDataCacheEntry (Array)...")
        ' Checked here because the NCXML overload cannot report which input form was invalid.
        If IsNothing(array) Then
            logMessage("putDataCacheEntry: Invalid Array.")
            Throw New NSToolKitException("putDataCacheEntry: Invalid Array.")
        End If

        Me.putDataCacheEntry(cacheKey, DataConversion.convertArrayToNCXML(array), lifeSpan)

        logMessage("Leaving putDataCacheEntry (Array).")
    End Sub


    ''' <summary>
    ''' Puts a .NET DataTable object into the data cache
    ''' </summary>
''' <param name="cacheKey">a key to use in the cache to identify this object</param>
    ''' <param name="dt">a dot net DataTable object</param>
    ''' <param name="lifeSpan">the number of minutes the data should live in the cache</param>
    Public Sub putDataCacheEntry(cacheKey As String, dt As DataTable, lifeSpan As Integer)
        logMessage("Entering putDataCacheEntry (DataTable)...")
        If IsNothing(dt) Then
            logMessage("putDataCacheEntry: Invalid DataTable.")
            Throw New NSToolKitException("putDataCacheEntry: Invalid DataTable.")
        End If

        ' Column names are included by default. The reading side, getDataCacheEntry, defaults
        ' firstRowIsColumnsNames to False, so pass True there to get the names back as
        ' columns.
        Me.putDataCacheEntry(cacheKey, DataConversion.convertDataTableToNCXML(dt, True), lifeSpan)

        logMessage("Leaving putDataCacheEntry (DataTable).")
    End Sub
    Public Sub putDataCacheEntry(cacheKey As String, dt As DataTable, lifeSpan As Integer, includeColumnNames As Boolean)
        logMessage("Entering putDataCacheEntry (DataTable)...")
        If IsNothing(dt) Then
            logMessage("putDataCacheEntry: Invalid DataTable.")
            Throw New NSToolKitException("putDataCacheEntry: Invalid DataTable.")
        End If

        ' Same as the overload above, but the caller decides whether a header row is written.
        Me.putDataCacheEntry(cacheKey, DataConversion.convertDataTableToNCXML(dt, includeColumnNames), lifeSpan)

        logMessage("Leaving putDataCacheEntry (DataTable).")
    End Sub


    ''' <summary>
    ''' Puts a Comma Separated String object into the data cache
    ''' </summary>
    ''' <param name="cacheKey">a key to use in the cache to identify this object</param>
    ''' <param name="csv">the CSV string data</param>
    ''' <param name="delimiter">a single character to use as the delimiter for the CSV object</param>
    ''' <param name="lifeSpan">the number of minutes the data should live in the cache</param>
Public Sub putDataCacheEntry(cacheKey As String, csv As String, delimiter As String, lifeSpan As Integer)
        logMessage("Entering putDataCacheEntry (CSV)...")
        ' Only emptiness is checked. The delimiter is passed through unchecked, and a Nothing
        ' csv throws NullReferenceException on Length.
        If csv.Length = 0 Then
            logMessage("putDataCacheEntry: Invalid CSV.")
            Throw New NSToolKitException("putDataCacheEntry: Invalid CSV.")
        End If

        Me.putDataCacheEntry(cacheKey, DataConversion.convertCSVToNCXML(csv, delimiter), lifeSpan)

        logMessage("Leaving putDataCacheEntry (CSV).")
    End Sub


    ''' <summary>
    ''' Puts a NCXML String into the data cache
    ''' </summary>
    ''' <param name="cacheKey">a key to use in the cache to identify this object</param>
    ''' <param name="ncxml">the NCXML string data</param>
    ''' <param name="lifeSpan">the number of minutes the data should live in the cache</param>
    Public Sub putDataCacheEntry(cacheKey As String, ncxml As String, lifeSpan As Integer)
        logMessage("Entering putDataCacheEntry (NCXML)...")
        logMessage("Cache key: " & cacheKey)
        ' The checks run in this order: payload, key, then lifespan. A lifeSpan of 0 passes;
        ' only negatives are rejected.
        If ncxml.Length = 0 Then
            logMessage("putDataCacheEntry: Invalid NCXML.")
            Throw New NSToolKitException("putDataCacheEntry: Invalid NCXML.")
        End If
        If cacheKey.Length = 0 Then
            logMessage("putDataCacheEntry: Invalid cacheKey.")
            Throw New NSToolKitException("putDataCacheEntry: Invalid cacheKey.")
        End If
        If lifeSpan < 0 Then
            logMessage("putDataCacheEntry: Invalid lifeSpan.")
            Throw New NSToolKitException("putDataCacheEntry: Invalid lifeSpan.")
        End If

        Dim hash As New Hashtable()
        hash.Add("operation", "put")
        hash.Add("cachekey", cacheKey)
        ' The lifespan goes as decimal text, so 60 becomes "60".
        hash.Add("lifespan", CStr(lifeSpan))
        hash.Add("ncxml", ncxml)
        ' The reply is discarded. A failed put is only seen as an exception from getReply.
        Me.getServerReply("/DATACACHE", hash)

        logMessage("Leaving putDataCacheEntry (NCXML).")
    End Sub


    ''' <summary>
    ''' Gets a DataTable object from the data cache
    ''' </summary>
    ''' <param name="cacheKey">a key to use in the cache to identify this object</param>
    ''' <returns>a DataTable object</returns>
    Public Function getDataCacheEntry(cacheKey As String) As DataTable
        ' TABLE_NAME_DEFAULT is a public Shared field, not a constant. Changing it alters the
        ' default table name for every instance from then on.
        Return Me.getDataCacheEntry(cacheKey, False, TABLE_NAME_DEFAULT)
    End Function

    ''' <summary>
    ''' Gets a DataTable object from the data cache
    ''' </summary>
    ''' <param name="cacheKey">a key to use in the cache to identify this object</param>
    ''' <param name="firstRowIsColumnNames">a value indicating if the first row of data should be
    ''' used as column names in the DataTable</param>
    ''' <returns>a DataTable object</returns>
    Public Function getDataCacheEntry(cacheKey As String, firstRowIsColumnsNames As Boolean) As DataTable
        Return Me.getDataCacheEntry(cacheKey, firstRowIsColumnsNames, TABLE_NAME_DEFAULT)
    End Function

    ''' <summary>
    ''' Gets a DataTable object from the data cache
    ''' </summary>
''' <param name="cacheKey">a key to use in the cache to identify this object</param>
    ''' <param name="firstRowIsColumnNames">a value indicating if the first row of data should be
    ''' used as column names in the DataTable</param>
    ''' <param name="tableName">a value used as the name of this DataTable</param>
    ''' <returns>a DataTable object</returns>
    Public Function getDataCacheEntry(cacheKey As String, firstRowIsColumnsNames As Boolean, tableName As String) As DataTable
        logMessage("Entering getDataCacheEntry...")
        Dim ncxml As String = Me.getDataCacheEntryAsNCXML(cacheKey)
        ' The table name and header choice apply only on this side; the cache holds plain
        ' NCXML.
        Dim dt As DataTable = DataConversion.convertNCXMLToDataTable(ncxml, firstRowIsColumnsNames, tableName)
        logMessage("Leaving getDataCacheEntry.")
        Return dt
    End Function


    ''' <summary>
    ''' Gets NCXML from the data cache
    ''' </summary>
''' <param name="cacheKey">a key to use in the cache to identify this object</param>
    ''' <returns>a NCXML string</returns>
    Public Function getDataCacheEntryAsNCXML(cacheKey As String) As String
        logMessage("Entering getDataCacheEntryAsNCXML...")
        logMessage("Cache key: " & cacheKey)
        ' An empty key fails before any request; Nothing throws NullReferenceException on
        ' Length.
        If cacheKey.Length = 0 Then
            logMessage("getDataCacheEntryAsNCXML: Invalid cacheKey.")
            Throw New NSToolKitException("getDataCacheEntryAsNCXML: Invalid cacheKey.")
        End If


        Dim hash As New Hashtable()
        hash.Add("operation", "get")
        hash.Add("cachekey", cacheKey)
        
        ' The reply is returned as is. Nothing here checks whether the key was found before
        ' the string goes on to the converters.
        Dim ncxml As String = Me.getServerReplyAsString("/DATACACHE", hash)
        logMessage("Leaving getDataCacheEntryAsNCXML.")
        Return ncxml
    End Function


    ''' <summary>
    ''' Gets an Array object from the data cache
    ''' </summary>
''' <param name="cacheKey">a key to use in the cache to identify this object</param>
    ''' <returns>a dot net Array object</returns>
    Public Function getDataCacheEntryAsArray(cacheKey As String) As Object(,)
        logMessage("Entering getDataCacheEntryAsArray...")
        Dim ncxml As String = Me.getDataCacheEntryAsNCXML(cacheKey)
        Dim array As Object(,) = DataConversion.convertNCXMLToArray(ncxml)
        logMessage("Leaving getDataCacheEntryAsArray.")
        Return array
    End Function

    ''' <summary>
    ''' Gets a CSV object as a String from the data cache
    ''' </summary>
''' <param name="cacheKey">a key to use in the cache to identify this object</param>
    ''' <returns>a Comma Separated String object</returns>
    Public Function getDataCacheEntryAsCSV(cacheKey As String) As String
        ' The default delimiter is a comma.
        Return Me.getDataCacheEntryAsCSV(cacheKey, ",")
    End Function

    ''' <summary>
    ''' Gets a CSV object as a String from the data cache
    ''' </summary>
''' <param name="cacheKey">a key to use in the cache to identify this object</param>
    ''' <param name="delimiter">the delimiter used to separate the values</param>
    ''' <returns>a Comma Separated String object</returns>
    Public Function getDataCacheEntryAsCSV(cacheKey As String, delimiter As String) As String
        logMessage("Entering getDataCacheEntryAsCSV...")
        logMessage("Delimiter: " & delimiter)
        Dim ncxml As String = Me.getDataCacheEntryAsNCXML(cacheKey)
        Dim csv As String = DataConversion.convertNCXMLToCSV(ncxml, delimiter)
        logMessage("Leaving getDataCacheEntryAsCSV.")
        Return csv
    End Function

#End Region 'DataCache

#Region "NDSOutput"

    ''' <summary>
    ''' Gets an .ndx file or saved report from the server as a .NET Array object.  Note: this will utilized
    ''' native NCXML to transfer the data.  This will yield in accurate .NET datatypes.
    ''' </summary>
    ''' <param name="ndxFile">The name of the .ndx file or saved report (.nsr) to process</param>
    ''' <returns>a dot net Array object gotten from data generated by the server file</returns>
    Public Function getNDSDataAsArray(ndxFile As String) As Object(,)
        Return Me.getNDSDataAsArray(ndxFile, New Hashtable())
    End Function

    ''' <summary>
    ''' Gets an .ndx file or saved report from the server as a .NET Array object.  Note: this will utilized
    ''' native NCXML to transfer the data.  This will yield in accurate .NET datatypes.
    ''' </summary>
    ''' <param name="ndxFile">The name of the .ndx file or saved report (.nsr) to process</param>
    ''' <param name="variables">Hashtable containing variables to pass to the server file</param>
    ''' <returns>a dot net Array object gotten from data generated by the server file</returns>
    Public Function getNDSDataAsArray(ndxFile As String, variables As Hashtable) As Object(,)
        logMessage("Entering getNDSDataAsArray...")
        Dim ncxml As String = Me.getNDSDataAsNCXML(ndxFile, variables)
        Dim array As Object(,) = DataConversion.convertNCXMLToArray(ncxml)
        logMessage("Leaving getNDSDataAsArray.")
        Return array
    End Function


    ''' <summary>
    ''' Gets an .ndx file or saved report from the server as a .net DataTable object.  Note: this will utilized
    ''' native NCXML to transfer the data.  This will yield in accurate .NET datatypes.
    ''' </summary>
    ''' <param name="ndxFile">The name of the .ndx file or saved report (.nsr) to process</param>
    ''' <returns>a dot net DataTable object</returns>
    Public Function getNDSData(ndxFile As String) As DataTable
        Return Me.getNDSData(ndxFile, New Hashtable())
    End Function


    ''' <summary>
    ''' Gets an .ndx file or saved report from the server as a .net DataTable object.  Note: this will utilized
    ''' native NCXML to transfer the data.  This will yield in accurate .net datatypes.
    ''' </summary>
    ''' <param name="ndxFile">The name of the .ndx file or saved report (.nsr) to process</param>
    ''' <param name="variables">Hashtable containing variables to pass to the server file</param>
    ''' <returns>a dot net DataTable object</returns>
    Public Function getNDSData(ndxFile As String, variables As Hashtable) As DataTable
        Return Me.getNDSData(ndxFile, variables, TABLE_NAME_DEFAULT)
    End Function

    ''' <summary>
    ''' Gets an .ndx file or saved report from the server as a .NET DataTable object.  Note: this will utilized
    ''' native NCXML to transfer the data.  This will yield in accurate .NET datatypes.
    ''' </summary>
    ''' <param name="ndxFile">The name of the .ndx file or saved report (.nsr) to process</param>
    ''' <param name="variables">Hashtable containing variables to pass to the server file</param>
    ''' <param name="tableName">The value to place in this objects TableName property</param>
    ''' <returns>a dot net DataTable object</returns>
    Public Function getNDSData(ndxFile As String, variables As Hashtable, tableName As String) As DataTable
        Return Me.getNDSData(ndxFile, variables, tableName, false)
    End Function

    ''' <summary>
    ''' Gets an .ndx file or saved report from the server as a .NET DataTable object.  Note: this will utilized
    ''' native NCXML to transfer the data.  This will yield in accurate .net datatypes.
    ''' </summary>
    ''' <param name="ndxFile">The name of the .ndx file or saved report (.nsr) to process</param>
    ''' <param name="variables">Hashtable containing variables to pass to the server file</param>
    ''' <param name="tableName">The value to place in this objects TableName property</param>
    ''' <param name="firstRowIsColumnNames">This parameter indicates that the 1st row of data is to be 
    ''' used as Column Names a true value indicates that the 1st row of data is not to be 
    ''' used as Column Names</param>
    ''' <returns>a dot net DataTable object</returns>
    Public Function getNDSData(ndxFile As String, variables As Hashtable, tableName As String, firstRowIsColumnNames As Boolean) As DataTable
        logMessage("Entering getNDSData...")
        logMessage("Table Name: " & tableName)
        Dim ncxml As String = Me.getNDSDataAsNCXML(ndxFile, variables)
        ' Callers going through the shorter overloads get firstRowIsColumnNames = False, so
        ' the first row stays as data.
        Dim dt As DataTable = DataConversion.convertNCXMLToDataTable(ncxml, firstRowIsColumnNames, tableName)
        logMessage("Leaving getNDSData.")
        Return dt
    End Function

    ''' <summary>
    ''' Gets an .ndx file or saved report from the server as a NCXML String.
    ''' </summary>
    ''' <param name="ndxFile">The name of the .ndx file or saved report (.nsr) to process</param>
    ''' <returns>a String containing NCXML</returns>
    Public Function getNDSDataAsNCXML(ndxFile As String) As String
        Return Me.getNDSDataAsNCXML(ndxFile, New Hashtable())
    End Function

    ''' <summary>
    ''' Gets an .ndx file or saved report from the server as a NCXML String.
    ''' </summary>
    ''' <param name="ndxFile">The name of the .ndx file or saved report (.nsr) to process</param>
    ''' <param name="variables">Hashtable containing variables to pass to the server file</param>
    ''' <returns>a String containing NCXML</returns>
    Public Function getNDSDataAsNCXML(ndxFile As String, variables As Hashtable) As String
        logMessage("Entering getNDSDataAsNCXML...")
        if IsNothing(variables) Then
            variables = New Hashtable()
        End If
        ' Every NDS variant (array, table, CSV) passes through here. "output" is set over any
        ' value the caller's table holds, as one reused from an earlier call does. The key stays
        ' in the caller's table afterwards.
        variables("output") = "remote"
        Dim ncxml As String = Me.getServerReplyAsString(ndxFile, variables)
        logMessage("Leaving getNDSDataAsNCXML.")
        Return ncxml
    End Function

    ''' <summary>
    ''' Gets an .ndx file or saved report from the server as a Comma Separate String
    ''' </summary>
    ''' <param name="ndxFile">The name of the .ndx file or saved report (.nsr) to process</param>
    ''' <returns>a string object containing CSV data</returns>
    Public Function getNDSDataAsCSV(ndxfile As String) As String
        Return Me.getNDSDataAsCSV(ndxFile, New Hashtable())
    End Function

    ''' <summary>
    ''' Gets an .ndx file or saved report from the server as a Comma Separate String
    ''' </summary>
    ''' <param name="ndxFile">The name of the .ndx file or saved report (.nsr) to process</param>
    ''' <param name="variables">Hashtable containing variables to pass to the server file</param>
    ''' <returns>a string object containing CSV data</returns>
    Public Function getNDSDataAsCSV(ndxfile As String, variables As Hashtable) As String
        ' The default delimiter is a comma, the same as getDataCacheEntryAsCSV.
        Return Me.getNDSDataAsCSV(ndxFile, variables, ",")
    End Function

    ''' <summary>
    ''' Gets an .ndx file or saved report from the server as a Delimited String
    ''' </summary>
    ''' <param name="ndxFile">The name of the .ndx file or saved report (.nsr) to process</param>
    ''' <param name="variables">Hashtable containing variables to pass to the server file</param>
    ''' <param name="delimiter">the delimiter used to separate the values</param>
    ''' <returns>a string object containing delimited data</returns>
    Public Function getNDSDataAsCSV(ndxFile As String, variables As Hashtable, delimiter As String) As String
        logMessage("Entering getNDSDataAsCSV...")
        Dim ncxml As String = Me.getNDSDataAsNCXML(ndxFile, variables)
        Dim csv As String = DataConversion.convertNCXMLToCSV(ncxml, delimiter)
        logMessage("Leaving getNDSDataAsCSV.")
        Return csv
    End Function

#End Region 'NDSOUtput

    ''' <summary>
    ''' Delete any cached images associated with the passed in Project Name
    ''' </summary>
    ''' <param name="projectName">Project name to use to Purge cache with</param>
    Public Sub purgeImageCache(projectName As String)
        logMessage("Entering purgeImageCache (Project Name)...")
        ' An empty project name is rejected before any request is sent.
        If projectName.Length = 0 Then
            logMessage("purgeImageCache: Invalid Project Name.")
            Throw New NSToolKitException("purgeImageCache: Invalid Project Name.")
        End If

        Dim hash As New Hashtable()
        hash.Add("operation", "purgeimage")
        hash.Add("projectname", projectName)
        ' The reply is discarded. Only an exception signals failure.
        Me.getServerReply("/DATACACHE", hash)

        logMessage("Leaving purgeImageCache (Project Name).")
    End Sub

    ''' <summary>
    ''' Delete any cached images associated with the default Project
    ''' </summary>
    Public Sub purgeImageCache()
        logMessage("Entering purgeImageCache (Project Name)...")
       
        ' The toolkit's own project is sent as projectname, because the /DATACACHE URL names
        ' no project.
        Dim hash As New Hashtable()
        hash.Add("operation", "purgeimage")
        hash.Add("projectname", Me.Project)
        
        Me.getServerReply("/DATACACHE", hash)

        logMessage("Leaving purgeImageCache (Project Name).")
    End Sub
End Class


''' <summary>
''' Every error raised by the toolkit uses this type, so callers can catch one exception class.
''' The underlying cause is kept as InnerException where there is one.
''' </summary>
Public Class NSToolKitException
    Inherits ApplicationException
    Public Sub New()
        MyBase.New()
    End Sub
    Public Sub New(message As String, ex As Exception)
        ' Only the constructors that take an inner exception add the toolkit prefix to the
        ' message.
        MyBase.New("NetCharts Server .NET Toolkit Error: " & message, ex)
    End Sub
    Public Sub New(message As String)
        ' The message is used unchanged, with no prefix.
        MyBase.New(message)
    End Sub
    Public Sub New(ex As Exception)
        MyBase.New("NetCharts Server .NET Toolkit Error: " & ex.Message, ex)
    End Sub
End Class
