' Keeps the log path and an entry count in Shared fields, so every LogWriter instance sees the
' same values; setting LogPath restarts the count at zero.
Imports System.IO

Namespace App
    Friend Class LogWriter
        Private Shared msLogPath As String
        Private Shared mStream As FileStream

        Private Shared mlEntryCount As Integer

        Friend Sub New()
        End Sub

        Friend Property LogPath As String
            Get
                Return msLogPath
            End Get
            Set
                msLogPath = value
                mlEntryCount = 0
            End Set
        End Property


        Friend ReadOnly Property EntryCount As Integer
            Get
                Return mlEntryCount
            End Get
        End Property
    End Class
End Namespace
