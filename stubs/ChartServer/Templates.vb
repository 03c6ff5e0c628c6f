' Stand-in for the chart server: the plain renderings it answers with (bar charts drawn with
' System.Drawing, SVG and PDF, HTML tables, NCXML and CSV data).
Imports System.Collections.Generic
Imports System.Collections.Specialized
Imports System.Drawing
Imports System.Drawing.Imaging
Imports System.Globalization
Imports System.IO
Imports System.Linq
Imports System.Security
Imports System.Text
Imports System.Text.RegularExpressions
Imports System.Xml

''' <summary>
''' A bar chart read from a template of Key = value; lines.
''' </summary>
Public Class BarChart
    Private ReadOnly settings As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
    Private ReadOnly template As String
    Private ReadOnly width As Integer = 400
    Private ReadOnly height As Integer = 300
    Private ReadOnly title As String
    Private ReadOnly labels As List(Of String)
    Private ReadOnly values As List(Of Double)
    Private ReadOnly links As List(Of String)

    Private Const LEFT_MARGIN As Integer = 40
    Private Const TOP_MARGIN As Integer = 30
    Private Const BOTTOM_MARGIN As Integer = 30

    Public Sub New(ByVal template As String, ByVal form As NameValueCollection)
        Me.template = template
        For Each line As String In template.Split(ControlChars.Lf)
            Dim equals As Integer = line.IndexOf("="c)
            If equals > 0 Then
                settings(line.Substring(0, equals).Trim()) = line.Substring(equals + 1).Trim().TrimEnd(";"c)
            End If
        Next
        Dim size As List(Of String) = List("ChartSize")
        If size.Count = 2 Then
            width = Integer.Parse(size(0))
            height = Integer.Parse(size(1))
        End If
        If Not String.IsNullOrEmpty(form("width")) Then width = Integer.Parse(form("width"))
        If Not String.IsNullOrEmpty(form("height")) Then height = Integer.Parse(form("height"))
        title = List("Title").FirstOrDefault()
        labels = List("Labels")
        values = List("Values").Select(Function(v) Double.Parse(v, CultureInfo.InvariantCulture)).ToList()
        links = List("Links")
    End Sub

    ''' <summary>
    ''' The items of a setting: quoted strings or bare words, inside optional parentheses.
    ''' </summary>
    Private Function List(ByVal key As String) As List(Of String)
        Dim items As New List(Of String)
        If settings.ContainsKey(key) Then
            For Each m As Match In Regex.Matches(settings(key), """([^""]*)""|([^\s,()""]+)")
                items.Add(If(m.Groups(1).Success, m.Groups(1).Value, m.Groups(2).Value))
            Next
        End If
        Return items
    End Function

    ''' <summary>
    ''' One rectangle a value, the same for every rendering and for the image map.
    ''' </summary>
    Private Function Bars() As Rectangle()
        Dim plotHeight As Integer = height - TOP_MARGIN - BOTTOM_MARGIN
        Dim slot As Double = (width - LEFT_MARGIN - 10) / Math.Max(values.Count, 1)
        Dim top As Double = Math.Max(values.DefaultIfEmpty(0).Max(), 1)
        Return values.Select(Function(v, i) New Rectangle(CInt(LEFT_MARGIN + i * slot + slot * 0.2), CInt(TOP_MARGIN + plotHeight - v / top * plotHeight), CInt(slot * 0.6), CInt(v / top * plotHeight))).ToArray()
    End Function

    ''' <summary>
    ''' The chart drawn as type, or Nothing for a type the stand-in cannot draw.
    ''' </summary>
    Public Function Render(ByVal type As String, ByRef mimeType As String) As Byte()
        Select Case type
            Case "PNG" : Return Raster(ImageFormat.Png, "image/png", mimeType)
            Case "JPG", "JPEG" : Return Raster(ImageFormat.Jpeg, "image/jpeg", mimeType)
            Case "BMP" : Return Raster(ImageFormat.Bmp, "image/bmp", mimeType)
            Case "TIFF" : Return Raster(ImageFormat.Tiff, "image/tiff", mimeType)
            Case "SVG"
                mimeType = "image/svg+xml"
                Return Encoding.UTF8.GetBytes(Svg())
            Case "PDF"
                mimeType = "application/pdf"
                Dim content As New StringBuilder(Templates.PdfTextLines(title, height))
                For Each bar As Rectangle In Bars()
                    content.AppendFormat("0.27 0.51 0.71 rg {0} {1} {2} {3} re f" & vbLf, bar.X, height - bar.Bottom, bar.Width, bar.Height)
                Next
                Return Templates.Pdf(width, height, content.ToString())
            Case "RCDL"
                mimeType = "text/cdl"
                Return Encoding.UTF8.GetBytes(template)
        End Select
        Return Nothing
    End Function

    Private Function Raster(ByVal format As ImageFormat, ByVal type As String, ByRef mimeType As String) As Byte()
        mimeType = type
        Using image As New Bitmap(width, height, PixelFormat.Format24bppRgb), g As Graphics = Graphics.FromImage(image), font As New Font(FontFamily.GenericSansSerif, 9), stream As New MemoryStream()
            g.Clear(Color.White)
            g.DrawString(title, font, Brushes.Black, LEFT_MARGIN, 8)
            g.DrawLine(Pens.Black, LEFT_MARGIN, height - BOTTOM_MARGIN, width - 10, height - BOTTOM_MARGIN)
            Dim rectangles As Rectangle() = Bars()
            For i As Integer = 0 To rectangles.Length - 1
                g.FillRectangle(Brushes.SteelBlue, rectangles(i))
                If i < labels.Count Then g.DrawString(labels(i), font, Brushes.Black, rectangles(i).X, height - BOTTOM_MARGIN + 4)
            Next
            image.Save(stream, format)
            Return stream.ToArray()
        End Using
    End Function

    Private Function Svg() As String
        Dim sb As New StringBuilder
        sb.AppendFormat("<svg xmlns=""http://www.w3.org/2000/svg"" width=""{0}"" height=""{1}""><rect width=""{0}"" height=""{1}"" fill=""white""/>", width, height)
        sb.AppendFormat("<text x=""{0}"" y=""20"" font-family=""sans-serif"" font-size=""12"">{1}</text>", LEFT_MARGIN, Esc(title))
        Dim rectangles As Rectangle() = Bars()
        For i As Integer = 0 To rectangles.Length - 1
            sb.AppendFormat("<rect x=""{0}"" y=""{1}"" width=""{2}"" height=""{3}"" fill=""steelblue""/>", rectangles(i).X, rectangles(i).Y, rectangles(i).Width, rectangles(i).Height)
            If i < labels.Count Then sb.AppendFormat("<text x=""{0}"" y=""{1}"" font-family=""sans-serif"" font-size=""12"">{2}</text>", rectangles(i).X, height - BOTTOM_MARGIN + 16, Esc(labels(i)))
        Next
        Return sb.Append("</svg>").ToString()
    End Function

    ''' <summary>
    ''' The label of bar i, as the dwell label shows it.
    ''' </summary>
    Private Function Label(ByVal i As Integer) As String
        Return Name(i) & ": " & Value(i)
    End Function

    ''' <summary>
    ''' The name of bar i, or an empty one.
    ''' </summary>
    Private Function Name(ByVal i As Integer) As String
        Return If(i < labels.Count, labels(i), "")
    End Function

    Private Function Value(ByVal i As Integer) As String
        Return values(i).ToString(CultureInfo.InvariantCulture)
    End Function

    ''' <summary>
    ''' The link of bar i, or an empty one.
    ''' </summary>
    Private Function Link(ByVal i As Integer) As String
        Return If(i < links.Count, links(i), "")
    End Function

    ''' <summary>
    ''' The server.chart document that ServerGeneratedImage.loadImage reads.
    ''' </summary>
    Public Function ChartXml(ByVal file As String, ByVal type As String, ByVal mimeType As String, ByVal image As Byte(), ByVal drilldown As Boolean) As String
        Dim sb As New StringBuilder("<?xml version=""1.0"" encoding=""utf-8""?><server.chart>")
        If values.Count = 0 Then
            sb.Append("<error type=""1"">No data for the chart.</error>")
        End If
        If drilldown Then
            sb.Append("<map name=""chart"">")
            Dim rectangles As Rectangle() = Bars()
            For i As Integer = 0 To rectangles.Length - 1
                Dim r As Rectangle = rectangles(i)
                sb.AppendFormat("<area shape=""rect"" coords=""{0},{1},{2},{3}"" href=""{4}"" label=""{5}"" selectedItemIndex=""{6}"" selectedItemParam=""{7}"" selectedItemLabels=""{8}"" />",
                    r.Left, r.Top, r.Right, r.Bottom, Esc(Link(i)), Esc(Label(i)), i, Esc(Name(i)), Esc(Name(i) & "," & Value(i)))
            Next
            sb.Append("</map>")
        End If
        sb.AppendFormat("<image mimetype=""{0}"" width=""{1}"" height=""{2}"" chartFile=""{3}"" altText=""{4}""", mimeType, width, height, Esc(file), Esc(title))
        If settings.ContainsKey("DwellHighlightColor") Then
            sb.AppendFormat(" dwellhighlightfillcolor=""{0}"" dwellhighlightfillcoloropacity=""0.5""", Esc(List("DwellHighlightColor").FirstOrDefault()))
        End If
        If type = "RCDL" Then
            sb.Append(" encoding=""none"">" & Esc(template))
        Else
            sb.Append(" encoding=""Base64"">" & Convert.ToBase64String(image))
        End If
        Return sb.Append("</image></server.chart>").ToString()
    End Function

    ''' <summary>
    ''' The server.chart page document that ServerGeneratedPage.loadPage reads: a small page with
    ''' the image and its map.
    ''' </summary>
    Public Function PageXml(ByVal file As String, ByVal mimeType As String, ByVal image As Byte(), ByVal imageName As String) As String
        Dim page As New StringBuilder("<html><head><title>" & Esc(title) & "</title></head><body>")
        page.AppendFormat("<img src=""{0}"" usemap=""#chart"" width=""{1}"" height=""{2}"" border=""0"" /><map name=""chart"">", imageName, width, height)
        Dim rectangles As Rectangle() = Bars()
        For i As Integer = 0 To rectangles.Length - 1
            Dim r As Rectangle = rectangles(i)
            page.AppendFormat("<area shape=""rect"" coords=""{0},{1},{2},{3}"" href=""{4}"" title=""{5}"" />", r.Left, r.Top, r.Right, r.Bottom, Esc(If(Link(i) = "", "javascript://", Link(i))), Esc(Label(i)))
        Next
        page.Append("</map></body></html>")
        Return "<?xml version=""1.0"" encoding=""utf-8""?><server.chart><html><![CDATA[" & page.ToString() & "]]></html>" &
            String.Format("<image mimetype=""{0}"" chartFile=""{1}"" altText=""{2}"" encoding=""Base64"">", mimeType, Esc(file), Esc(title)) &
            Convert.ToBase64String(image) & "</image></server.chart>"
    End Function
End Class

''' <summary>
''' Tables, data and PDF documents made from template text.
''' </summary>
Public Module Templates
    ''' <summary>
    ''' Text escaped for XML and HTML.
    ''' </summary>
    Public Function Esc(ByVal text As String) As String
        Return SecurityElement.Escape(If(text, ""))
    End Function

    ''' <summary>
    ''' The non-empty lines of CSV text, split at commas outside double quotes.
    ''' </summary>
    Public Function ParseCSV(ByVal text As String) As List(Of String())
        Dim rows As New List(Of String())
        For Each line As String In text.Split(ControlChars.Lf)
            If line.Trim().Length > 0 Then
                rows.Add(Regex.Matches(line.Trim(), "(?<=^|,)(""[^""]*""|[^,]*)").Cast(Of Match)().Select(Function(m) m.Value.Trim(""""c)).ToArray())
            End If
        Next
        Return rows
    End Function

    Public Function ToNCXML(ByVal rows As List(Of String())) As String
        Dim sb As New StringBuilder("<?xml version=""1.0""?><nds><data>")
        For Each row As String() In rows
            sb.Append("<r>")
            For Each value As String In row
                sb.Append("<c v=""" & Esc(value) & """ />")
            Next
            sb.Append("</r>")
        Next
        Return sb.Append("</data></nds>").ToString()
    End Function

    Public Function FromNCXML(ByVal ncxml As String) As List(Of String())
        Dim doc As New XmlDocument()
        doc.LoadXml(ncxml)
        Return doc.SelectNodes("/nds/data/r").Cast(Of XmlNode)().Select(Function(r) r.SelectNodes("c").Cast(Of XmlNode)().Select(Function(c) If(c.Attributes("v") Is Nothing, "", c.Attributes("v").Value)).ToArray()).ToList()
    End Function

    ''' <summary>
    ''' An HTML table whose first row is the header. Resolved styles are written inline, others
    ''' as class names for a style sheet.
    ''' </summary>
    Public Function HtmlTable(ByVal rows As List(Of String()), ByVal id As String, ByVal name As String, ByVal style As String, ByVal resolveStyles As Boolean) As String
        Dim sb As New StringBuilder
        sb.AppendFormat("<table id=""{0}"" name=""{1}"" style=""{2}"">" & vbLf, Esc(id), Esc(name), Esc(style))
        For i As Integer = 0 To rows.Count - 1
            Dim cell As String = If(i = 0, "th", "td")
            Dim cellStyle As String
            If resolveStyles Then
                cellStyle = If(i = 0, " style=""font-weight: bold; background-color: rgb(221, 221, 221)""", " style=""padding: 2px 6px""")
            Else
                cellStyle = If(i = 0, " class=""ncsHeader""", " class=""ncsCell""")
            End If
            sb.Append("<tr>")
            For Each value As String In rows(i)
                sb.Append("<" & cell & cellStyle & ">" & Esc(value) & "</" & cell & ">")
            Next
            sb.Append("</tr>" & vbLf)
        Next
        Return sb.Append("</table>").ToString()
    End Function

    ''' <summary>
    ''' PDF drawing commands that write each line of text down a page of the given height.
    ''' </summary>
    Public Function PdfTextLines(ByVal text As String, ByVal pageHeight As Integer) As String
        Dim sb As New StringBuilder
        Dim y As Integer = pageHeight - 24
        For Each line As String In If(text, "").Split(ControlChars.Lf)
            sb.AppendFormat("BT /F1 12 Tf 24 {0} Td ({1}) Tj ET" & vbLf, y, line.TrimEnd().Replace("\", "\\").Replace("(", "\(").Replace(")", "\)"))
            y -= 16
        Next
        Return sb.ToString()
    End Function

    ''' <summary>
    ''' A one-page PDF document of the given size holding the drawing commands in content.
    ''' </summary>
    Public Function Pdf(ByVal width As Integer, ByVal height As Integer, ByVal content As String) As Byte()
        Dim latin1 As Encoding = Encoding.GetEncoding("ISO-8859-1")
        Dim objects As String() = {
            "<< /Type /Catalog /Pages 2 0 R >>",
            "<< /Type /Pages /Kids [3 0 R] /Count 1 >>",
            "<< /Type /Page /Parent 2 0 R /MediaBox [0 0 " & width & " " & height & "] /Resources << /Font << /F1 4 0 R >> >> /Contents 5 0 R >>",
            "<< /Type /Font /Subtype /Type1 /BaseFont /Helvetica >>",
            "<< /Length " & latin1.GetByteCount(content) & " >>" & vbLf & "stream" & vbLf & content & "endstream"}
        Dim pdfText As New StringBuilder("%PDF-1.4" & vbLf)
        Dim offsets As New List(Of Integer)
        For i As Integer = 0 To objects.Length - 1
            offsets.Add(latin1.GetByteCount(pdfText.ToString()))
            pdfText.Append((i + 1) & " 0 obj" & vbLf & objects(i) & vbLf & "endobj" & vbLf)
        Next
        Dim xref As Integer = latin1.GetByteCount(pdfText.ToString())
        pdfText.Append("xref" & vbLf & "0 " & (objects.Length + 1) & vbLf & "0000000000 65535 f " & vbLf)
        For Each offset As Integer In offsets
            pdfText.Append(offset.ToString("D10") & " 00000 n " & vbLf)
        Next
        pdfText.Append("trailer" & vbLf & "<< /Size " & (objects.Length + 1) & " /Root 1 0 R >>" & vbLf & "startxref" & vbLf & xref & vbLf & "%%EOF" & vbLf)
        Return latin1.GetBytes(pdfText.ToString())
    End Function
End Module
