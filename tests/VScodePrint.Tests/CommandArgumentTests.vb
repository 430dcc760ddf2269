Imports App
Imports VScodePrint
Imports Xunit

''' <summary>
''' The command argument of Export Solution/Project as Commands.LoadKvPairs reads it. Commands
''' holds WPF windows in its fields and cannot load without WPF, so these run its steps through
''' StringTable and Tokenizer: the markers (138, 143, 148) are removed, the text is tokenized, and
''' the tokens are taken as key and value.
''' </summary>
Public Class CommandArgumentTests

    Private Shared Function ReadPairs(ByVal argument As String) As Dictionary(Of String, String)
        Dim value2 = argument.Replace(StringTable.GetString(138), "").Replace(StringTable.GetString(143), "").Replace(StringTable.GetString(148), "").Trim()
        Dim tokens = (New Tokenizer).Tokenize(value2)
        Dim pairs As New Dictionary(Of String, String)
        For i As Integer = 0 To tokens.Count - 1 Step 2
            pairs.Add(tokens(i).Trim(), tokens(i + 1).Trim())
        Next
        Return pairs
    End Function

    <Fact>
    Public Sub KeysAndValuesArePairedInOrder()
        Dim pairs = ReadPairs("-" & StringTable.GetString(190) & " -C:\src -" & StringTable.GetString(153) & " /Demo.sln -" & StringTable.GetString(164) & " -run.log")
        Assert.Equal({StringTable.GetString(190), StringTable.GetString(153), StringTable.GetString(164)}, pairs.Keys.ToArray())
        Assert.Equal("C:\src", pairs(StringTable.GetString(190)))
        Assert.Equal("Demo.sln", pairs(StringTable.GetString(153)))
        Assert.Equal("run.log", pairs(StringTable.GetString(164)))
    End Sub

    <Fact>
    Public Sub QuotedValueKeepsSeparatorsAndSpaces()
        Dim pairs = ReadPairs("-" & StringTable.GetString(201) & " -""C:\My Files\checked-items.txt""")
        Assert.Equal("C:\My Files\checked-items.txt", pairs(StringTable.GetString(201)))
        ' The space after a closing quote makes no token of its own.
        pairs = ReadPairs("-" & StringTable.GetString(190) & " -""C:\My Folder"" -" & StringTable.GetString(153) & " -Demo.sln")
        Assert.Equal("C:\My Folder", pairs(StringTable.GetString(190)))
        Assert.Equal("Demo.sln", pairs(StringTable.GetString(153)))
    End Sub

    <Fact>
    Public Sub MarkersAreRemovedBeforeTokenizing()
        Dim pairs = ReadPairs("-" & StringTable.GetString(173) & StringTable.GetString(143) & " -App.vbproj" & StringTable.GetString(148) & " -" & StringTable.GetString(214) & " -Main.vb" & StringTable.GetString(138))
        Assert.Equal("App.vbproj", pairs(StringTable.GetString(173)))
        Assert.Equal("Main.vb", pairs(StringTable.GetString(214)))
    End Sub

    <Fact>
    Public Sub KeyWithoutValueFails()
        Assert.Throws(Of ArgumentOutOfRangeException)(Sub() ReadPairs("-" & StringTable.GetString(153) & " -Demo.sln -" & StringTable.GetString(164)))
    End Sub
End Class
