Imports System.Web
Imports System.Web.SessionState

''' <summary>
''' Answers getncsimage.aspx: writes the chart that NSWebChart and NSWebToolKit keep in the
''' session under the value of the image query parameter.
''' </summary>
Public Class ChartImageHandler
    Implements IHttpHandler, IRequiresSessionState

    Public ReadOnly Property IsReusable() As Boolean Implements IHttpHandler.IsReusable
        Get
            Return True
        End Get
    End Property

    Public Sub ProcessRequest(ByVal context As HttpContext) Implements IHttpHandler.ProcessRequest
        Dim id As String = context.Request.QueryString("image")
        Dim chart As ServerGeneratedImage = Nothing
        If Not id Is Nothing Then
            chart = TryCast(context.Session(id), ServerGeneratedImage)
        End If
        If chart Is Nothing Then
            context.Response.StatusCode = 404
            Return
        End If
        context.Response.ContentType = chart.MIMEType
        context.Response.BinaryWrite(chart.Image)
    End Sub
End Class
