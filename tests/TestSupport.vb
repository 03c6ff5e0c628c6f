Imports Microsoft.Win32
Imports Xunit

' Registry settings and the stand-in server are shared by the whole process, so tests run one at a time.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Writes the toolkit's settings under the key that SharedFunctions.ToolKitRegValue reads, and
''' removes them again.
''' </summary>
Public Class ToolKitSettings
    Implements IDisposable

    Private Const KEY As String = "SOFTWARE\MineRen\NetCharts Server\5.0\Communications"

    Public Sub New(ByVal ParamArray nameValuePairs() As String)
        Using settings As RegistryKey = Registry.LocalMachine.CreateSubKey(KEY)
            For i As Integer = 0 To nameValuePairs.Length - 1 Step 2
                settings.SetValue(nameValuePairs(i), nameValuePairs(i + 1))
            Next
        End Using
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Registry.LocalMachine.DeleteSubKeyTree(KEY, False)
    End Sub
End Class

''' <summary>
''' The chart server stand-in, started once in this process on a free port below 32768.
''' </summary>
Public Module StandIn
    Private ReadOnly random As New Random()
    Private running As ChartServer.ChartServer
    Private runningPort As Short

    Public ReadOnly Property Port As Short
        Get
            Start()
            Return runningPort
        End Get
    End Property

    Public ReadOnly Property Server As ChartServer.ChartServer
        Get
            Start()
            Return running
        End Get
    End Property

    ''' <summary>
    ''' A toolkit of the kind given (NSToolKit or NSWebToolKit) that asks the stand-in.
    ''' </summary>
    Public Function ToolKit(Of T As NSToolKit)(Optional ByVal project As String = "examples") As T
        Return CType(Activator.CreateInstance(GetType(T), project, "localhost", Port), T)
    End Function

    ''' <summary>
    ''' A TcpListener started on a free loopback port below 32768.
    ''' </summary>
    Public Function LoopbackListener() As Net.Sockets.TcpListener
        While True
            Try
                Dim listener As New Net.Sockets.TcpListener(Net.IPAddress.Loopback, random.Next(20000, 32000))
                listener.Start()
                Return listener
            Catch ex As Net.Sockets.SocketException
            End Try
        End While
        Return Nothing
    End Function

    Private Sub Start()
        While running Is Nothing
            Dim candidate As Short = CShort(random.Next(20000, 32000))
            Try
                running = ChartServer.ChartServer.Start(candidate, ChartServer.ChartServer.DefaultProjectsFolder)
                runningPort = candidate
            Catch ex As Net.HttpListenerException
            End Try
        End While
    End Sub
End Module
