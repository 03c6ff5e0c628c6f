Imports System
Imports System.IO

''' <summary>
''' Gives subclasses optional file logging, switched on by registry settings that each instance
''' reads once at construction.
''' </summary>
<Serializable()> Public Class Loggable

    Public Shared LOG_LOCATION_DEFAULT As String = "C:\NCSToolkit.log"

    Private mvarLogFlag As Boolean = False 'local copy
    Private mvarLogLocation As String = LOG_LOCATION_DEFAULT  'local copy

    Protected Sub New()
        MyBase.New()
        init()
    End Sub

    ''' <summary>
    ''' Logging turns on only when the registry value is exactly "true" (case-sensitive), and an
    ''' empty logLocation keeps the default path. Because the constructor calls this overridable
    ''' method, an override runs before the subclass's own field initializers.
    ''' </summary>
    Protected Overridable Sub init()
        Dim logging As String = ToolKitRegValue("log")


        If (logging.Equals("true")) Then
            mvarLogFlag = True
            logging = ToolKitRegValue("logLocation")
            If (logging.Length > 0) Then
                mvarLogLocation = logging
            End If
        End If
    End Sub

    Protected Function logMessage(ByVal newEntry As String) As Boolean

        If (LogFlag) Then
            Dim appender As StreamWriter
            ' The file is opened, appended to and closed on each call, so every entry is written
            ' at once and no file handle is held between calls.
            appender = System.IO.File.AppendText(LogLocation)
            appender.WriteLine("{0} - {1}", System.DateTime.Now.ToString("G"), newEntry)
            appender.Flush()
            appender.Close()
        End If
        ' True when the entry was written.
        Return LogFlag
    End Function

    Protected ReadOnly Property LogFlag() As Boolean
        Get
            LogFlag = mvarLogFlag
        End Get
    End Property

    Protected ReadOnly Property LogLocation() As String
        Get
            LogLocation = mvarLogLocation
        End Get
    End Property
End Class
