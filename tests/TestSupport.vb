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
