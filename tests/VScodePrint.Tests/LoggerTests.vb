Imports System.IO
Imports App
Imports Xunit

''' <summary>
''' The log that every command and window writes through AddInGlobals.Logger.
''' </summary>
Public Class LoggerTests

    <Fact>
    Public Sub EntriesGoToTheLogFileAndMessagesFollowTheSwitch()
        Dim logFile As String = Path.GetTempFileName()
        Dim previous As String = AddInGlobals.LogFilePath
        Try
            AddInGlobals.LogFilePath = logFile
            ' The section opened by BeginSection supplies the "Cmds.Execute_Command" prefix to
            ' WriteMessage. While GeneralEnabled is off, "hidden" is dropped, so three lines are
            ' expected, not four.
            With AddInGlobals.Logger
                .BeginSection("Cmds", "Execute_Command", "start")
                .GeneralEnabled = False
                .WriteMessage("hidden")
                .GeneralEnabled = True
                .WriteMessage("shown")
                .EndSection()
                ' WriteEntry names its own class and method and still writes a line when the
                ' message is empty.
                .WriteEntry("Tasks", "Refresh", "")
            End With
            Dim lines() As String = File.ReadAllLines(logFile)
            Assert.Equal(3, lines.Length)
            Assert.EndsWith("Cmds.Execute_Command: start", lines(0))
            Assert.EndsWith("Cmds.Execute_Command: shown", lines(1))
            Assert.EndsWith("Tasks.Refresh: ", lines(2))
        Finally
            ' Leaves the shared logger with general messages off and the previous log path in
            ' place.
            AddInGlobals.Logger.GeneralEnabled = False
            AddInGlobals.LogFilePath = previous
            File.Delete(logFile)
        End Try
    End Sub
End Class
