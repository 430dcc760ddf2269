Imports App
Imports EnvDTE
Imports Xunit

''' <summary>
''' Smart Format's element rules (blank lines before, inside and after each element) applied to
''' the lines of a formatted file, with the elements the code model would give.
''' </summary>
Public Class SmartFormatTests

    Private Shared Function Element(ByVal kind As vsCMElement, ByVal startLine As Integer, ByVal endLine As Integer) As AddInGlobals.CodeElementInfo
        Return New AddInGlobals.CodeElementInfo With {.ElementKind = kind, .StartLine = startLine, .EndLine = endLine}
    End Function

    <Fact>
    Public Sub MembersGetOneBlankLineBetweenThemAboveTheirCommentsAndNoneInsideTheClass()
        ' The class header is followed by two blank lines, and there is no blank line between A
        ' and B. B has a doc comment above it.
        Dim lines() As String = {
            "Public Class Sample",
            "",
            "",
            "    Public Sub A()",
            "    End Sub",
            "    ''' <summary>B</summary>",
            "    Public Sub B()",
            "        Dim x = 1",
            "    End Sub",
            "",
            "End Class"}
        ' B's range starts at its Sub line (7), not at its comment (6).
        Dim elements = {Element(vsCMElement.vsCMElementClass, 1, 11), Element(vsCMElement.vsCMElementFunction, 4, 5), Element(vsCMElement.vsCMElementFunction, 7, 9)}

        Dim result = New SmartFormatBuffer().ApplyRules(lines, elements)

        ' The blank lines after the class header and before End Class are gone. The one blank line
        ' added between A and B sits above B's comment, not between the comment and the Sub.
        Assert.Equal({
            "Public Class Sample",
            "    Public Sub A()",
            "    End Sub",
            "",
            "    ''' <summary>B</summary>",
            "    Public Sub B()",
            "        Dim x = 1",
            "    End Sub",
            "End Class"}, result)
    End Sub

    <Fact>
    Public Sub BraceLinesBelongToTheHeaderAndOneLineMembersAreSpacedToo()
        Dim lines() As String = {
            "namespace N",
            "{",
            "    class C",
            "    {",
            "",
            "        void M()",
            "        {",
            "",
            "            int x;",
            "        }",
            "        int P { get; set; }",
            "    }",
            "}"}
        ' The class and the method ranges start at their header lines, 3 and 6, and not at the
        ' brace lines that follow them.
        Dim elements = {Element(vsCMElement.vsCMElementNamespace, 1, 13), Element(vsCMElement.vsCMElementClass, 3, 12),
                        Element(vsCMElement.vsCMElementFunction, 6, 10), Element(vsCMElement.vsCMElementProperty, 11, 11)}

        Dim result = New SmartFormatBuffer().ApplyRules(lines, elements)

        Assert.Equal({
            "namespace N",
            "{",
            "    class C",
            "    {",
            "        void M()",
            "        {",
            "            int x;",
            "        }",
            "",
            "        int P { get; set; }",
            "    }",
            "}"}, result)
    End Sub

    <Fact>
    Public Sub ElementsWithoutARuleKeepTheirBlankLines()
        ' Variable elements have no rule, so the three blank lines stay as they are.
        Dim lines() As String = {"Dim a As Integer", "", "", "", "Dim b As Integer", "Dim c As Integer"}
        Dim elements = {Element(vsCMElement.vsCMElementVariable, 1, 1), Element(vsCMElement.vsCMElementVariable, 5, 5), Element(vsCMElement.vsCMElementVariable, 6, 6)}

        Assert.Equal(lines, New SmartFormatBuffer().ApplyRules(lines, elements))
    End Sub
End Class
