Imports System.IO
Imports Xunit

Public Class SettingsTests
    <Fact>
    Public Sub LogSettingWritesTheLogFile()
        ' A GUID in the file name keeps this log apart from any other file in the temp folder, and
        ' the Finally block deletes it.
        Dim logFile As String = Path.Combine(Path.GetTempPath(), "ncs-" & Guid.NewGuid().ToString() & ".log")
        Try
            ' The toolkit is created and called inside the Using block, while the key holds
            ' log=true. Dispose then deletes the whole key.
            Using New ToolKitSettings("log", "true", "logLocation", logFile)
                Dim kit As New NSToolKit("examples")
                ' No server name is given, so the reply fails, and both the entry line and the
                ' failure reason reach the log.
                Assert.Throws(Of NSToolKitException)(Function() kit.getServerReply("bar.cdx"))
            End Using
            Dim logged As String = File.ReadAllText(logFile)
            Assert.Contains(" - Entering getServerReply...", logged)
            Assert.Contains(" - getReply: Invalid server (empty server name)", logged)

            ' Without log=true nothing more is written, even with a location.
            Using New ToolKitSettings("log", "false", "logLocation", logFile)
                Dim kit As New NSToolKit("examples")
                Assert.Throws(Of NSToolKitException)(Function() kit.getServerReply("bar.cdx"))
            End Using
            ' Comparing the whole file shows that the second failing call appended nothing.
            Assert.Equal(logged, File.ReadAllText(logFile))
        Finally
            File.Delete(logFile)
        End Try
    End Sub
End Class
