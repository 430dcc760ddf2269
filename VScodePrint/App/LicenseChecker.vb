Imports System
Imports System.Linq
Imports System.DirectoryServices.AccountManagement
Imports Microsoft.Win32

#Disable Warning BC42016 ' Conversion from 'Integer' to 'Byte' may overflow. Use 'CByte' instead of 'CType' to allow overflow for this expression. - Don't need this here
Namespace App
Friend Class LicenseChecker

    Private Const LicenseKeyName As String = "LicenseKey"
    Private keyBlocks As KeyBlock()
    Private keyIndex As Integer

    ''' <summary>
    ''' Ansi with the A alias marshals the file name as an ANSI string.
    ''' </summary>
    Private Declare Ansi Function MapFileAndCheckSum Lib "IMAGEHLP.DLL" Alias "MapFileAndCheckSumA" (ByVal FileName As String, ByVal HeaderSum As Long, ByVal CheckSum As Long) As Long

    Public Sub New()
    End Sub

    Public Enum SlotKind As Integer
        First = 0
        Second = 1
        Third = 2
        Fourth = 3
        Fifth = 4
    End Enum

    Public Enum FlagKind As Integer
        Primary = 0
        Secondary = 1
        Tertiary = 2
        Quaternary = 3
        Quinary = 4
    End Enum

    ''' <summary>
    ''' Four one-byte fields; the Integer-to-Byte overflow warning is disabled for this file, so
    ''' narrowing assignments compile without it.
    ''' </summary>
    Public Structure KeyBlock
        Public Part1 As Byte
        Public Part2 As Byte
        Public Part3 As Byte
        Public Part4 As Byte
    End Structure

End Class
End Namespace
