Imports System.Security
Namespace App
Friend Class LicenseInfo

    Private Declare Ansi Function MapFileAndCheckSum Lib "IMAGEHLP.DLL" Alias "MapFileAndCheckSumA" (ByVal FileName As String, ByVal HeaderSum As Long, ByVal CheckSum As Long) As Long

    Private Const LicenseKeyName As String = "LicenseKey"

    Private mKeyBytes() As ByteQuad
    Private mKeyCount As Integer


    ''' <summary>
    ''' Holds four bytes as one unit. mKeyBytes is an array of these.
    ''' </summary>
    Public Structure ByteQuad
        Public Byte1 As Byte
        Public Byte2 As Byte
        Public Byte3 As Byte
        Public Byte4 As Byte
    End Structure

    ''' <summary>
    ''' Members take the implicit values 0 to 4 in declaration order.
    ''' </summary>
    Public Enum KindCode
        Kind0
        Kind1
        Kind2
        Kind3
        Kind4
    End Enum

    Public Enum LevelCode
        Level0
        Level1
        Level2
        Level3
        Level4
    End Enum

    ''' <summary>
    ''' The upgrade check: True when the code and name hold a licence of an earlier version that
    ''' may be upgraded. Like LicenseEvents.GetRegistrationLevel it needs the maker's licence
    ''' service, which cannot be reached here, so every code and name is refused.
    ''' </summary>
    Friend Function ano(ByVal Code As String, ByVal Name As String) As Boolean
        Return False
    End Function

End Class
End Namespace
