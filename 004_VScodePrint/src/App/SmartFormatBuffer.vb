Imports System.Collections.Generic
Imports EnvDTE
Imports Microsoft.VisualStudio.Shell.Interop
Imports EnvDTE80

Namespace App
    Friend Class SmartFormatBuffer
        Private Const mcClassName As String = "clsSmartFormat"

        ''' <summary>
        ''' ReadOnly fixes only the reference; the list contents can still change.
        ''' </summary>
        Private ReadOnly mReplacementList As List(Of String)
        Sub New()
            mReplacementList = New List(Of String)
        End Sub
    End Class
End Namespace
