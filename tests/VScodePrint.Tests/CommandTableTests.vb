Imports System.IO
Imports System.Text.RegularExpressions
Imports System.Xml
Imports App
Imports Xunit

''' <summary>
''' The command table (VScodePrint.vsct) against the command ids of Commands.vb and the CommandSet
''' GUID that Commands reads from StringTable 2724. Commands itself holds WPF windows and cannot
''' load here, so its ids are read from its source.
''' </summary>
Public Class CommandTableTests

    ''' <summary>
    ''' Walks up from the folder of the test binaries until relativePath exists under one of its
    ''' ancestors, so the source files are found wherever the build output sits. At the file-system
    ''' root Parent is Nothing, so a path found nowhere ends in an exception rather than an endless
    ''' loop.
    ''' </summary>
    Private Shared Function SourceFile(ByVal relativePath As String) As String
        Dim folder As New DirectoryInfo(AppContext.BaseDirectory)
        Do Until File.Exists(Path.Combine(folder.FullName, relativePath))
            folder = folder.Parent
        Loop
        Return Path.Combine(folder.FullName, relativePath)
    End Function

    <Fact>
    Public Sub EveryCommandIdHasAnEntryUnderTheCommandSet()
        Dim table As New XmlDocument()
        table.Load(SourceFile(Path.Combine("VScodePrint", "VScodePrint", "VScodePrint.vsct")))
        Dim ns As New XmlNamespaceManager(table.NameTable)
        ' The vsct elements are in the CommandTable namespace, so every XPath step needs this "v"
        ' prefix or it matches nothing.
        ns.AddNamespace("v", "http://schemas.microsoft.com/VisualStudio/2005-10-18/CommandTable")
        Dim commandSet As XmlElement = table.SelectSingleNode("//v:GuidSymbol[@name='guidVScodePrintCmdSet']", ns)
        Assert.Equal(New Guid(StringTable.GetString(2724)), New Guid(commandSet.GetAttribute("value")))

        Dim source As String = File.ReadAllText(SourceFile(Path.Combine("VScodePrint", "VScodePrint", "Commands.vb")))
        ' Captures the decimal digits of each cmdArgument_ constant. The count of 50 fails the
        ' test when a constant is added, removed or written in a form the pattern misses.
        Dim ids = Regex.Matches(source, "Const cmdArgument_\w+ As UInteger = (\d+)UI").Cast(Of Match)().Select(Function(m) m.Groups(1).Value).ToList()
        Assert.Equal(50, ids.Count)
        For Each id As String In ids
            ' Values are compared as text, so each id must appear in the vsct in the same decimal
            ' spelling.
            Dim symbol As XmlElement = commandSet.SelectSingleNode("v:IDSymbol[@value='" & id & "']", ns)
            Assert.True(symbol IsNot Nothing, id)
            Dim match As String = "[@guid='guidVScodePrintCmdSet' and @id='" & symbol.GetAttribute("name") & "']"
            ' The union accepts either a Button or a Menu that is bound to the command set under
            ' the symbol's name.
            Dim entry = table.SelectSingleNode("//v:Buttons/v:Button" & match & " | //v:Menus/v:Menu" & match, ns)
            Assert.True(entry IsNot Nothing, id)
        Next
    End Sub

End Class
