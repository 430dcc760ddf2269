Imports System.Runtime.InteropServices
Imports Microsoft.VisualStudio.Shell

Namespace VScodePrint
''' <summary>
''' The tool window that CommandsPackage registers: it shows a SolutionExplorerWindow's tree and
''' buttons docked in Visual Studio.
''' </summary>
<Guid("3F0C6B7E-2D3A-4C59-9B8E-6A1D7E5F4C21")>
Public Class tbSolutionExplorer
    Inherits ToolWindowPane

    Private ReadOnly m_Explorer As SolutionExplorerWindow

    Public Sub New()
        MyBase.New(Nothing)
        Me.Caption = "VScodePrint"
        m_Explorer = New SolutionExplorerWindow With {.CodeProcessor = New App.CodePrintJob}
        Me.Content = m_Explorer.DetachContent()
    End Sub

End Class
End Namespace
