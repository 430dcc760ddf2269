Imports System.IO
Imports System.Threading
Imports App
Imports Xunit

''' <summary>
''' The licence check, the upgrade check, the update check and the usage record.
''' </summary>
Public Class LicenseTests

    ''' <summary>
    ''' Guards AddInGlobals.LogFilePath, which is shared, so two LogOf calls in this class cannot
    ''' redirect the log under each other.
    ''' </summary>
    Private Shared ReadOnly LogLock As New Object

    ''' <summary>
    ''' Points the log at a new temporary file, runs the action and returns the lines written.
    ''' </summary>
    Private Shared Function LogOf(ByVal action As Action, Optional ByVal waitFor As String = Nothing) As String()
        SyncLock LogLock
            Dim logFile As String = Path.GetTempFileName()
            Dim previous As String = AddInGlobals.LogFilePath
            AddInGlobals.LogFilePath = logFile
            Try
                action()
                ' After the action, polls every 50 ms until waitFor shows up in the file or 20
                ' seconds pass. With waitFor Nothing the loop never runs. On timeout the lines
                ' written so far are returned, so the caller's assertion fails instead of the test
                ' hanging.
                Dim deadline As Date = Now.AddSeconds(20)
                Do While waitFor IsNot Nothing AndAlso Not File.ReadAllText(logFile).Contains(waitFor) AndAlso Now < deadline
                    Thread.Sleep(50)
                Loop
                Return File.ReadAllLines(logFile)
            Finally
                ' Restores the previous path and deletes the temporary file even when the action
                ' throws.
                AddInGlobals.LogFilePath = previous
                File.Delete(logFile)
            End Try
        End SyncLock
    End Function

    <Fact>
    Public Sub CheckRefusesNameAndCodeThroughItsEvents()
        Dim key As String = Nothing
        Dim level As AddInGlobals.PrintCommand = AddInGlobals.PrintCommand.eNone
        Dim check As New LicenseEvents
        AddHandler check.KeyChanged, Sub(value) key = value
        AddHandler check.ProductCodeChanged, Sub(value) level = value

        ' Both handlers run during GetRegistrationLevel, and the assertions read the key and level
        ' they captured.
        check.GetRegistrationLevel("Jane Doe", "AB12-CD34-1603-EF56-7890")

        ' An empty key has one "-" part, so every caller's five-part test refuses it.
        Assert.Equal("", key)
        Assert.Equal(AddInGlobals.PrintCommand.Unregistered, level)
    End Sub

    <Fact>
    Public Sub UpgradeCheckRefuses()
        Assert.False(New LicenseInfo().ano("AB12-CD34-0E03-EF56-7890", "Jane Doe"))
    End Sub

    <Theory>
    <InlineData("99.0.0.0", "is available at")>
    <InlineData("0.1", "No newer version at")>
    Public Sub UpdateCheckComparesTheDocumentVersion(ByVal version As String, ByVal report As String)
        Dim document As String = Path.GetTempFileName()
        File.WriteAllText(document, "<VScodePrint><version>" & version & "</version></VScodePrint>")
        Dim previous As String = My.MySettings.Default.UpdateAddress
        My.MySettings.Default.UpdateAddress = document
        Try
            ' Waits for the document path to appear in the log because the report line may be
            ' written after CheckForUpdates returns.
            Dim lines = LogOf(Sub() Assert.True(New UpdateChecker().CheckForUpdates()), document)
            Assert.Contains(lines, Function(line) line.Contains(report & " " & document))
        Finally
            My.MySettings.Default.UpdateAddress = previous
            File.Delete(document)
        End Try
    End Sub

    <Fact>
    Public Sub UsageRecordNamesEachFieldInOneLine()
        Dim lines = LogOf(Sub() AppEntry.Track("VScodePrint", New String() {"VScodePrint", "Version V22.0.2", "Jane Doe", "KEY", "Register", "Done"}))

        ' Assert.Single also proves that the record is written exactly once. The six array entries
        ' become Product, Version, RegisteredTo, LicenseKey, Action and Item, in that order.
        Dim line As String = Assert.Single(lines, Function(l) l.Contains("AppEntry.Track"))
        Assert.Contains("AppEntry.Track: VScodePrint Product=VScodePrint; Version=Version V22.0.2; RegisteredTo=Jane Doe; LicenseKey=KEY; Action=Register; Item=Done;", line)
    End Sub

End Class
