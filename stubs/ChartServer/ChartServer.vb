' Stand-in for the chart server. It answers the toolkit's requests from the template files of its
' projects folder: it draws plain bar charts, keeps a data cache and an image cache, and makes
' tables, data and PDF reports. It is not the real server and draws only simple renderings.
Imports System.Collections.Generic
Imports System.Collections.Specialized
Imports System.IO
Imports System.Net
Imports System.Text
Imports System.Text.RegularExpressions
Imports System.Threading
Imports System.Web

Public Class ChartServer
    Private ReadOnly listener As New HttpListener()
    Private ReadOnly projectsFolder As String
    Private ReadOnly dataCache As New Dictionary(Of String, KeyValuePair(Of String, DateTime))
    Private ReadOnly imageCache As New Dictionary(Of String, Dictionary(Of String, Byte()))

    ''' <summary>
    ''' The projects folder beside the program.
    ''' </summary>
    Public Shared ReadOnly Property DefaultProjectsFolder As String
        Get
            Return Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "projects")
        End Get
    End Property

    Private Sub New(ByVal port As Integer, ByVal projectsFolder As String)
        Me.projectsFolder = projectsFolder
        listener.Prefixes.Add("http://localhost:" & port & "/")
    End Sub

    ''' <summary>
    ''' Starts listening on localhost at port and serves the files of projectsFolder.
    ''' </summary>
    Public Shared Function Start(ByVal port As Integer, ByVal projectsFolder As String) As ChartServer
        Dim server As New ChartServer(port, projectsFolder)
        server.listener.Start()
        Dim worker As New Thread(AddressOf server.Listen)
        worker.IsBackground = True
        worker.Start()
        Return server
    End Function

    Public Sub [Stop]()
        listener.Close()
    End Sub

    ''' <summary>
    ''' How many rendered images the image cache holds for project.
    ''' </summary>
    Public Function CachedImages(ByVal project As String) As Integer
        SyncLock imageCache
            If imageCache.ContainsKey(project) Then
                Return imageCache(project).Count
            End If
            Return 0
        End SyncLock
    End Function

    Private Sub Listen()
        While listener.IsListening
            Dim context As HttpListenerContext
            Try
                context = listener.GetContext()
            Catch ex As Exception
                Return
            End Try
            ThreadPool.QueueUserWorkItem(Sub(state) Answer(context))
        End While
    End Sub

    Private Sub Answer(ByVal context As HttpListenerContext)
        Try
            Dim body As String
            Using reader As New StreamReader(context.Request.InputStream, Encoding.UTF8)
                body = reader.ReadToEnd()
            End Using
            Dim form As NameValueCollection = HttpUtility.ParseQueryString(body)
            form.Add(context.Request.QueryString)

            Dim project As String = ""
            Dim file As String = Uri.UnescapeDataString(context.Request.Url.AbsolutePath).TrimStart("/"c)
            If file.StartsWith("projects/") Then
                file = file.Substring("projects/".Length)
                project = file.Substring(0, file.IndexOf("/"c))
                file = file.Substring(project.Length + 1)
            End If

            If file = "DATACACHE" Then
                AnswerDataCache(context.Response, form, project)
                Return
            End If
            Dim filePath As String = Path.Combine(projectsFolder, project, file)
            If Not IO.File.Exists(filePath) Then
                Reply(context.Response, 404, "text/plain", "No such file: " & file)
                Return
            End If
            Dim template As String = Regex.Replace(IO.File.ReadAllText(filePath), "\$\{(\w+)\}", Function(m) form(m.Groups(1).Value))

            Select Case Path.GetExtension(file).ToLower()
                Case ".cdx", ".cdl"
                    AnswerChart(context.Response, New BarChart(template, form), file, project, form)
                Case ".tbl"
                    AnswerTable(context.Response, template, form)
                Case ".ndx", ".nsr"
                    Dim rows As List(Of String()) = Templates.ParseCSV(template)
                    If form("output") = "remote" Then
                        Reply(context.Response, 200, "text/xml", Templates.ToNCXML(rows))
                    Else
                        Reply(context.Response, 200, "text/csv", template)
                    End If
                Case ".pgl"
                    Reply(context.Response, 200, "application/pdf", Templates.Pdf(612, 792, Templates.PdfTextLines(template, 792)))
                Case Else
                    Reply(context.Response, 200, "text/plain", template)
            End Select
        Catch ex As Exception
            Reply(context.Response, 500, "text/plain", ex.Message)
        End Try
    End Sub

    Private Sub AnswerDataCache(ByVal response As HttpListenerResponse, ByVal form As NameValueCollection, ByVal project As String)
        Select Case form("operation")
            Case "put"
                SyncLock dataCache
                    dataCache(form("cachekey")) = New KeyValuePair(Of String, DateTime)(form("ncxml"), DateTime.Now.AddMinutes(Integer.Parse(form("lifespan"))))
                End SyncLock
                Reply(response, 200, "text/plain", "Stored " & form("cachekey"))
            Case "get"
                Dim ncxml As String = CacheEntry(form("cachekey"))
                If ncxml Is Nothing Then
                    Reply(response, 404, "text/plain", "No cache entry: " & form("cachekey"))
                Else
                    Reply(response, 200, "text/xml", ncxml)
                End If
            Case "purgeimage"
                If Not String.IsNullOrEmpty(form("projectname")) Then
                    project = form("projectname")
                End If
                Dim removed As Integer = 0
                SyncLock imageCache
                    If imageCache.ContainsKey(project) Then
                        removed = imageCache(project).Count
                        imageCache.Remove(project)
                    End If
                End SyncLock
                Reply(response, 200, "text/plain", "Removed " & removed & " images.")
            Case Else
                Reply(response, 400, "text/plain", "Unknown operation: " & form("operation"))
        End Select
    End Sub

    ''' <summary>
    ''' The NCXML kept under key, or Nothing when there is none or its lifespan has run out.
    ''' </summary>
    Private Function CacheEntry(ByVal key As String) As String
        SyncLock dataCache
            If key Is Nothing OrElse Not dataCache.ContainsKey(key) OrElse dataCache(key).Value <= DateTime.Now Then
                Return Nothing
            End If
            Return dataCache(key).Key
        End SyncLock
    End Function

    Private Sub AnswerChart(ByVal response As HttpListenerResponse, ByVal chart As BarChart, ByVal file As String, ByVal project As String, ByVal form As NameValueCollection)
        Dim type As String = If(form("type"), "PNG").ToUpper()
        Dim mimeType As String = Nothing
        Dim image As Byte() = chart.Render(type, mimeType)
        If image Is Nothing Then
            Reply(response, 415, "text/plain", "Cannot draw charts of type " & type)
            Return
        End If
        Dim id As String = Guid.NewGuid().ToString("N") & "." & type.ToLower()
        SyncLock imageCache
            If Not imageCache.ContainsKey(project) Then
                imageCache(project) = New Dictionary(Of String, Byte())
            End If
            imageCache(project)(id) = image
        End SyncLock

        If form("assgi") = "true" Then
            Reply(response, 200, "text/xml", chart.ChartXml(file, type, mimeType, image, form("drilldown") = "true"))
        ElseIf form("asxml") = "true" Then
            Reply(response, 200, "text/xml", chart.PageXml(file, mimeType, image, id))
        Else
            Reply(response, 200, mimeType, image)
        End If
    End Sub

    Private Sub AnswerTable(ByVal response As HttpListenerResponse, ByVal template As String, ByVal form As NameValueCollection)
        Dim rows As List(Of String())
        If form("tableDataSource") = "/DATACACHE.nds" Then
            Dim ncxml As String = CacheEntry(form("cacheKey"))
            If ncxml Is Nothing Then
                Reply(response, 404, "text/plain", "No cache entry: " & form("cacheKey"))
                Return
            End If
            rows = Templates.FromNCXML(ncxml)
        Else
            rows = Templates.ParseCSV(template)
        End If
        Reply(response, 200, "text/html", Templates.HtmlTable(rows, form("tableID"), form("tableName"), form("tableStyle"), form("tableResolveStyles") = "true"))
    End Sub

    Private Shared Sub Reply(ByVal response As HttpListenerResponse, ByVal status As Integer, ByVal contentType As String, ByVal text As String)
        Reply(response, status, contentType & "; charset=utf-8", Encoding.UTF8.GetBytes(text))
    End Sub

    Private Shared Sub Reply(ByVal response As HttpListenerResponse, ByVal status As Integer, ByVal contentType As String, ByVal content As Byte())
        response.StatusCode = status
        response.ContentType = contentType
        response.ContentLength64 = content.Length
        response.OutputStream.Write(content, 0, content.Length)
        response.Close()
    End Sub
End Class

''' <summary>
''' Runs the stand-in: ChartServer [--port 8001] [--projects folder].
''' </summary>
Public Module Program
    Public Sub Main(ByVal args As String())
        Dim port As Integer = 8001
        Dim projects As String = ChartServer.DefaultProjectsFolder
        For i As Integer = 0 To args.Length - 2
            If args(i) = "--port" Then port = Integer.Parse(args(i + 1))
            If args(i) = "--projects" Then projects = Path.GetFullPath(args(i + 1))
        Next
        ChartServer.Start(port, projects)
        Console.WriteLine("Chart server stand-in on http://localhost:" & port & "/ serving " & projects)
        Thread.Sleep(Timeout.Infinite)
    End Sub
End Module
