Imports System
Imports System.Drawing
Imports System.Collections
Imports System.Reflection
Imports System.Text
Imports System.IO
Imports System.Web.HttpUtility
Imports Microsoft.Win32

''' <summary>
''' Helpers for form and URL encoding, XML and HTML escaping, Hashtable copying, embedded resource
''' loading, color formatting and registry reads.
''' </summary>
Module SharedFunctions
    ' if a location for data is not specified then this is the default data page to request.
    Public Const DEFAULT_DATA_PAGE As String = "/DATACACHE"

    ''' <summary>
    ''' Builds a form-urlencoded body, skipping entries whose value is Nothing; the firstTime flag
    ''' keeps a leading &amp; out even when early entries are skipped. Order follows Hashtable
    ''' enumeration, not insertion. Example: a="1 2" and b=Nothing give "a=1+2", and a Nothing table
    ''' gives an empty string.
    ''' </summary>
    Public Function createPostData(ByVal variables As Hashtable) As String
        If IsNothing(variables) Then Return ""

        Dim objDict As IDictionaryEnumerator
        Dim firstTime As Boolean = True
        Dim str As New System.Text.StringBuilder

        objDict = variables.GetEnumerator()
        Do While objDict.MoveNext
            If (Not (objDict.Value Is Nothing)) Then
                If Not (firstTime) Then
                    str.Append("&")
                End If
                firstTime = False
                str.Append(UrlEncode(objDict.Key))
                str.Append("=")
                str.Append(UrlEncode(objDict.Value.ToString()))
            End If
        Loop
        createPostData = str.ToString
    End Function

    Public Function URLEncodeString(ByVal original As String) As String
        Return URLEncodeString(original, False)
    End Function

    ''' <summary>
    ''' With leaveSlashes, each slash-separated segment is encoded on its own so the slashes
    ''' survive, and one leading and one trailing slash are kept. Example: "/projects/My Demo/"
    ''' gives "/projects/My+Demo/", and "a//b" keeps its empty segment. Without leaveSlashes the
    ''' whole string is encoded, slashes included.
    ''' </summary>
    Public Function URLEncodeString(ByVal original As String, ByVal leaveSlashes As Boolean) As String
        If (leaveSlashes) Then
            Dim replace As String = ""
            Dim encoded As New System.Text.StringBuilder
            If (original.EndsWith("/")) Then
                replace = "/"
                original = original.Substring(0, original.Length - 1)
            End If
            If (original.StartsWith("/")) Then
                encoded.Append("/")
                original = original.Remove(0, 1)
            End If
            Dim splits As String() = original.Split("/"c)
            Dim segment As String
            Dim firstTime As Boolean = True
            For Each segment In splits
                If Not (firstTime) Then
                    encoded.Append("/")
                Else
                    firstTime = False
                End If
                encoded.Append(UrlEncode(segment))

            Next
            encoded.Append(replace)
            Return encoded.ToString
        Else
            Return UrlEncode(original)
        End If
    End Function

    ' Here we are removing anything which might add the chart in more than once...
    Public Sub removeUndesiredParameters(ByRef variables As Hashtable)
        ' Keys match through the Hashtable's comparer, which is case-sensitive for a default
        ' table, so "AsXml" would stay. The caller's table is changed in place.
        If variables.Contains("asxml") Then
            variables.Remove("asxml")
        End If
        If variables.Contains("assgi") Then
            variables.Remove("assgi")
        End If
        If variables.Contains("drilldown") Then
            variables.Remove("drilldown")
        End If

    End Sub

    Public Function XMLFormat(ByRef inStr As String) As String
        ' Ampersands are replaced first so that the entities added by the later steps are not
        ' escaped a second time.
        XMLFormat = inStr.Replace("&", "&amp;")
        XMLFormat = XMLFormat.Replace("<", "&lt;")
        XMLFormat = XMLFormat.Replace(">", "&gt;")
        XMLFormat = XMLFormat.Replace("""", "&quot;")
        XMLFormat = XMLFormat.Replace("'", "&#39;")
        ' Line feeds and tabs become character references so that XML attribute-value
        ' normalisation does not turn them into spaces; carriage returns are left as they are.
        XMLFormat = XMLFormat.Replace(vbLf, "&#x0A;")
        XMLFormat = XMLFormat.Replace(vbTab, "&#x09;")
    End Function

    Public Function HTMLFormat(ByRef inStr As String) As String
        HTMLFormat = inStr.Replace("&", "&amp;")
        HTMLFormat = HTMLFormat.Replace("<", "&lt;")
        HTMLFormat = HTMLFormat.Replace(">", "&gt;")
        HTMLFormat = HTMLFormat.Replace("""", "&quot;")
        HTMLFormat = HTMLFormat.Replace("'", "&#39;")
        ' Unlike XMLFormat, a line feed becomes a <br> tag and a tab becomes three non-breaking
        ' spaces, which keeps the layout when the text is shown as HTML.
        HTMLFormat = HTMLFormat.Replace(vbLf, "<br>")
        HTMLFormat = HTMLFormat.Replace(vbTab, "&nbsp;&nbsp;&nbsp;")
    End Function

    ''' <summary>
    ''' Shallow copy: keys and values are the same object references as in the source table, and a
    ''' Nothing source gives an empty table.
    ''' </summary>
    Public Function CopyHashtable(ByVal variables As Hashtable) As Hashtable
        Dim objDict As IDictionaryEnumerator
        Dim newTable As New Hashtable

        If IsNothing(variables) Then Return newTable


        objDict = variables.GetEnumerator()
        Do While objDict.MoveNext

            newTable.Add(objDict.Key, objDict.Value)

        Loop

        CopyHashtable = newTable
    End Function

    ''' <summary>
    ''' Drops one leading slash and looks the name up under the "NetChartsServer." prefix, so
    ''' "/logo.png" becomes "NetChartsServer.logo.png". Any failure, including a missing resource
    ''' (GetManifestResourceStream then returns Nothing), is rethrown as an NSToolKitException built
    ''' from the name and the original exception.
    ''' </summary>
    Public Function LoadResource(ByVal resourceName As String) As Byte()
        Try
            If (resourceName.StartsWith("/")) Then
                resourceName = resourceName.Substring(1)
            End If

            Dim str As Stream = Assembly.GetExecutingAssembly().GetManifestResourceStream("NetChartsServer." + resourceName)
            Dim sr As BinaryReader = New BinaryReader(str)
            Dim b As Byte() = sr.ReadBytes(str.Length)
            sr.Close()

            Return b
        Catch e As Exception
            Throw New NSToolKitException("LoadResourceString (" + resourceName + ")", e)
        End Try
    End Function

    ''' <summary>
    ''' Same lookup as LoadResource, but StreamReader decodes the whole resource as text, honouring
    ''' a byte-order mark and otherwise reading UTF-8.
    ''' </summary>
    Public Function LoadResourceString(ByVal resourceName As String) As String
        Try
            If (resourceName.StartsWith("/")) Then
                resourceName = resourceName.Substring(1)
            End If
            Dim sr As StreamReader = New StreamReader(Assembly.GetExecutingAssembly().GetManifestResourceStream("NetChartsServer." + resourceName))
            Dim str As String = sr.ReadToEnd
            sr.Close()
            Return str
        Catch e As Exception
            Throw New NSToolKitException("LoadResourceString (" + resourceName + ")", e)
        End Try

    End Function

    ''' <summary>
    ''' Color.Empty gives an empty string; any other color gives its red, green and blue bytes in
    ''' CSS form without alpha, so Color.Red gives "rgb(255, 0, 0)".
    ''' </summary>
    Public Function GetRGBString(ByVal color As Color) As String
        If color.Equals(System.Drawing.Color.Empty) Then
            Return ""
        End If
        Return "rgb(" & color.R.ToString() & ", " & color.G.ToString() & ", " & color.B.ToString() & ")"
    End Function

    ''' <summary>
    ''' Reads a toolkit setting from a fixed key under HKEY_LOCAL_MACHINE; a missing setting comes
    ''' back as an empty string, which callers test by length.
    ''' </summary>
    Public Function ToolKitRegValue(ByVal valueName As String) As String
        Return RegValue(RegistryHive.LocalMachine, "SOFTWARE\MineRen\NetCharts Server\5.0\Communications", valueName)
    End Function

    ''' <summary>
    ''' A missing subkey or value, or any exception, leaves the result an empty string, and an
    ''' exception's message is passed back through ErrInfo.
    ''' </summary>
    Public Function RegValue(ByVal Hive As Microsoft.Win32.RegistryHive, ByVal Key As String, ByVal ValueName As String, Optional ByRef ErrInfo As String = "") As String
        'connect to registry
        Dim regKey As RegistryKey
        Dim ValuePair As String = ""

        Select Case Hive
            Case RegistryHive.ClassesRoot
                'connect to HKEY_CLASSES_ROOT
                regKey = Registry.ClassesRoot
            Case RegistryHive.CurrentConfig
                'connect to HKEY_CURRENT_CONFIG
                regKey = Registry.CurrentConfig
            Case RegistryHive.CurrentUser
                'connect to HKEY_CURRENT_USER
                regKey = Registry.CurrentUser
            Case RegistryHive.DynData
                'connect to HKEY_DYN_DATA
                regKey = Registry.DynData
            Case RegistryHive.LocalMachine
                'connect to HKEY_LOCAL_MACHINE
                regKey = Registry.LocalMachine
            Case RegistryHive.PerformanceData
                'connect to HKEY_PERFORMANCE_DATA
                regKey = Registry.PerformanceData
            Case RegistryHive.Users
                'connect to HKEY_USERS
                regKey = Registry.Users
        End Select

        Dim regLocation As RegistryKey = Nothing
        Try
            'open subkey
            regLocation = regKey.OpenSubKey(Key)
            'get value
            If Not regLocation Is Nothing And Not regLocation.GetValue(ValueName) Is Nothing Then
                ValuePair = CType(regLocation.GetValue(ValueName), String)
            End If
        Catch ex As System.Exception
            ErrInfo = ex.Message
        Finally
            ' Only the opened subkey is closed; the root keys are the shared static Registry
            ' instances.
            If Not regLocation Is Nothing Then regLocation.Close()
        End Try

        RegValue = ValuePair
    End Function

    Public Function generateGUID() As String
        ' Each call yields a new value: "Server-" followed by a 36-character hyphenated GUID.
        generateGUID = "Server-" + System.Guid.NewGuid.ToString
    End Function

    ''' <summary>
    ''' A non-empty chart description wins over the alt text.
    ''' </summary>
    Public Function getAlt(ByVal altText As String, ByVal chartDescription As String) As String
        If chartDescription.Length = 0 Then
            Return altText
        Else
            Return chartDescription
        End If
    End Function
End Module
