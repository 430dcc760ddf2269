' Holds the working state of an analysis pass: lists of variables, open blocks and delegates,
' block start and end positions, and several flags. Construction resets all of these and then
' calls Initialize. Disposal goes through the Boolean Dispose overload.
Namespace App
Partial Friend Class ConnectionAnalyser

    Implements IDisposable

#Region "Declarations"

    Private Const strName As String = "clsAnalyseConnections"

    Private arrVariables, arrOpenBlocks, arrDelegates As ArrayList
    Private bModuleItemValid, xReset, isInRegion As Boolean
    Private intBlockStart, intBlockEnd As Integer
    Private blnVariabelesAree As Boolean

#End Region 'Declarations

#Region "Methods"

    ''' <summary>
    ''' Initialize is called only after every field has its starting value: empty lists, zero
    ''' positions, and all flags False except xReset.
    ''' </summary>
    Friend Sub New()

        blnVariabelesAree = False
        xReset = True
        bModuleItemValid = False
        intBlockStart = 0
        intBlockEnd = 0
        isInRegion = False
        arrVariables = New ArrayList
        arrOpenBlocks = New ArrayList
        arrDelegates = New ArrayList
        Call Initialize()

    End Sub

    Friend Sub Dispose() Implements IDisposable.Dispose

        Dispose(True)
        GC.SuppressFinalize(Me)

    End Sub


#End Region 'Methods

End Class
End Namespace
