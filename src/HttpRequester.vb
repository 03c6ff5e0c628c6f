Imports System
Imports System.IO
Imports System.Net
Imports System.Text

''' <summary>
''' Sends form-encoded POST requests to a chart server and keeps the status, length, type and
''' encoding of the last reply in fields read by the read-only properties. Each PerformRequest call
''' overwrites these fields, so one instance holds the results of only one request at a time.
''' </summary>
Public Class HttpRequester
    Inherits Loggable

    'errors
    Private mvarerror As String = ""
    Private mvarlaststatus As HttpStatusCode = HttpStatusCode.OK
    Private mvarcontenttype As String = ""
    Private mvarcontentcharacterencoding As Encoding = Nothing
    Private mvarcontentlength As Long = 0

    'BEGIN http properites
    Private Shared DEFAULT_TIMEOUT As Integer = 30000
    ''' <summary>
    ''' Request timeout in milliseconds; the constructor may replace the 30000 default with a
    ''' registry value given in seconds.
    ''' </summary>
    Private mvartimeout As Integer = DEFAULT_TIMEOUT

    Public Shared HTTPS_PROTOCOL As String = "https"
    Public Shared HTTP_PROTOCOL As String = "http"
    Private Shared TOOLKIT_USER_AGENT As String = "NetChartsServer .NET ToolKit"

    Public Shared HTTPS_PORT_DEFAULT As Int16 = 443
    Public Shared HTTP_PORT_DEFAULT As Int16 = 80

    Public Shared NETCHARTS_SERVER_DEFAULT_PORT As Int16 = 8001

    Public Shared PROJECT_PREFIX As String = "/projects"
    'END http properites

    Public Sub New()
        MyBase.New()

        ' The registry value is in seconds, and only values above 4 are used: "10" gives 10000 ms
        ' and "3" keeps 30000. Text that does not parse, or a number whose product with 1000
        ' overflows Integer, lands in the catch and also keeps 30000.
        Dim timeoutString As String = SharedFunctions.ToolKitRegValue("timeout")
        If (timeoutString.Length > 0) Then
            Try
                Dim timeoutTry As Integer = Integer.Parse(timeoutString)
                If timeoutTry > 4 Then
                    mvartimeout = timeoutTry * 1000
                End If
            Catch ex As Exception
                mvartimeout = DEFAULT_TIMEOUT
            End Try
        End If
    End Sub

    Public ReadOnly Property ErrorText() As String
        Get
            Return mvarerror
        End Get
    End Property

    Public ReadOnly Property ContentLength() As Long
        Get
            Return mvarcontentlength
        End Get
    End Property


    Public ReadOnly Property LastStatus() As HttpStatusCode
        Get
            LastStatus = mvarlaststatus
        End Get
    End Property

    Public ReadOnly Property ContentType() As String
        Get
            Return mvarcontenttype
        End Get
    End Property

    ' Make a http request
    Public Function PerformRequest(ByVal server As String, ByVal port As Short, ByVal project As String, ByVal fileName As String, ByVal postData As String) As Byte()
        ' Sends an empty user name and password and returns only the body bytes.
        PerformRequest = PerformRequest(server, port, project, fileName, postData, "", "")
    End Function

    ' Make a http request
    Public Function PerformRequest(ByVal server As String, ByVal port As Short, ByVal project As String, ByVal fileName As String, ByVal postData As String, ByVal userName As String, ByVal userPassword As String) As Byte()
        ' Always uses plain http and unwraps the reply to its body bytes.
        PerformRequest = PerformRequest(server, port, project, fileName, postData, userName, userPassword, False).Content
    End Function

    ' Make a http request
    Public Function PerformRequest(ByVal server As String, ByVal port As Short, ByVal project As String, ByVal fileName As String, ByVal postData As String, ByVal userName As String, ByVal userPassword As String, ByVal secure As Boolean) As ServerReply

        'reset the object errors...
        mvarerror = ""
        ' Reset before the request so the properties never show values from an earlier call. If
        ' GetResponse throws, as HttpWebRequest does with WebException for error statuses and
        ' timeouts, they keep these reset values.
        mvarcontenttype = ""
        mvarlaststatus = HttpStatusCode.OK
        mvarcontentlength = 0

        'get the conneciton URL and log

        Dim connectionURL As String = GenerateConnectionURL(server, port, project, fileName, secure)

        logMessage("Server: " & server)
        logMessage("Port: " & port)
        logMessage("URL: " & connectionURL)
        logMessage("Secure: " & secure)
        If userName.Length > 0 Then logMessage("User: " & userName)

        'get the data's bytes
        Dim postBytes As Byte() = Encoding.UTF8.GetBytes(postData)

        'create the request object
        Dim httpReq As HttpWebRequest = System.Net.HttpWebRequest.Create(connectionURL)

        'set up the requests parameters and post the data...
        With httpReq
            ' The body is UTF-8 and is sent as HTTP/1.0 without keep-alive, so each call opens and
            ' closes its own connection.
            .ContentType = "application/x-www-form-urlencoded; charset=UTF-8"
            .Method = "POST"
            .KeepAlive = False
            .ContentLength = postBytes.Length
            .Timeout = Me.mvartimeout
            .UserAgent = TOOLKIT_USER_AGENT
            .Accept = "*/*"
            .ProtocolVersion = HttpVersion.Version10

            'write the data.
            Dim reqStream As Stream = httpReq.GetRequestStream()
            reqStream.Write(postBytes, 0, postBytes.Length)

            reqStream.Close()

            Dim cache As CredentialCache = New System.Net.CredentialCache
            cache.Add(New System.Uri(connectionURL), "Basic", New System.Net.NetworkCredential(userName, userPassword))

            .Credentials = cache

        End With

        'create the response object
        Dim httpRes As HttpWebResponse = CType(httpReq.GetResponse, System.Net.HttpWebResponse)

        mvarlaststatus = httpRes.StatusCode
        mvarcontentlength = httpRes.ContentLength
        mvarcontenttype = httpRes.ContentType

        ' The fields are filled before the 204 check, so LastStatus, ContentType and ContentLength
        ' describe the reply even when no body is returned.
        mvarcontentcharacterencoding = GetCharacterEncoding(httpRes)

        If (httpRes.StatusCode = HttpStatusCode.NoContent) Then
            logMessage("There was no content in the response.")
            httpRes.Close()
            ' A 204 reply yields Nothing instead of a ServerReply, so callers have to test for it.
            Return Nothing
        End If

        'read in the response
        logMessage("HTTP-Status: " & httpRes.StatusCode & ".")
        logMessage("Content-Type: " & mvarcontenttype & ".")
        logMessage("Content-Length: " & mvarcontentlength & ".")
        logMessage("Character Encoding: " & mvarcontentcharacterencoding.ToString())


        Dim httpResponseStream As New BinaryReader(httpRes.GetResponseStream)
        Dim response As Byte()
        ' HttpWebResponse reports -1 when the reply has no Content-Length header, so that case
        ' copies the stream until it ends. Otherwise exactly the declared count is requested, and
        ' ReadBytes returns fewer bytes if the stream ends early.
        If mvarcontentlength < 0 Then
            ' A reply without a Content-Length is read to its end.
            Dim body As New MemoryStream()
            httpResponseStream.BaseStream.CopyTo(body)
            response = body.ToArray()
        Else
            response = httpResponseStream.ReadBytes(mvarcontentlength)
        End If
        httpResponseStream.Close()

        'close the connection
        httpRes.Close()

        'return the reply
        Return New ServerReply(mvarlaststatus, response, mvarcontentlength, mvarcontenttype, mvarcontentcharacterencoding)

    End Function

    ''' <summary>
    ''' Maps the reply's charset to an Encoding. An empty charset, or a name that GetEncoding
    ''' rejects by throwing, falls back to ASCII, so the result is never Nothing; "utf-8" gives
    ''' UTF-8.
    ''' </summary>
    Protected Function GetCharacterEncoding(ByVal res As HttpWebResponse) As Text.Encoding
        Dim charSet As String = ""

        Dim enc As System.Text.Encoding = Nothing

        If (Not (res.CharacterSet) Is Nothing And Not (IsDBNull(res.CharacterSet)) And res.CharacterSet <> String.Empty) Then
            charSet = res.CharacterSet
        End If

        If (charSet <> String.Empty) Then
            Try
                enc = System.Text.Encoding.GetEncoding(charSet)
            Catch ex As Exception
                enc = Nothing
            End Try
        End If

        If enc Is Nothing Then
            enc = System.Text.Encoding.ASCII
        End If

        Return enc

    End Function

    Public Shared Function GenerateConnectionURL(ByVal server As String, ByVal port As Short, ByVal project As String, ByVal fileName As String, ByVal secure As Boolean) As String
        'get the url to connect to...

        Dim sb As StringBuilder = New StringBuilder
        If (secure) Then
            sb = sb.Append(HTTPS_PROTOCOL)
        Else
            sb = sb.Append(HTTP_PROTOCOL)
        End If

        sb = sb.Append("://")

        sb.Append(server)

        If (port <> HTTP_PORT_DEFAULT) Then
            sb.Append(":")
            sb.Append(port)
        End If

        ' The project prefix is skipped when the file name is exactly the default data page
        ' (case-sensitive) or when the project is empty.
        If ((Not (fileName.Equals(SharedFunctions.DEFAULT_DATA_PAGE))) AndAlso (project.Length > 0)) Then
            sb.Append(PROJECT_PREFIX)
            If Not (project.StartsWith("/")) Then
                sb.Append("/")
            End If
            sb.Append(URLEncodeString(project, True))
        End If

        ' A missing leading slash on the file name is supplied here, so "chart.chart" and
        ' "/chart.chart" yield the same URL.
        If Not (fileName.StartsWith("/")) Then
            sb.Append("/")
        End If

        sb.Append(URLEncodeString(fileName, True))

        'return the url
        Return sb.ToString
    End Function
End Class
