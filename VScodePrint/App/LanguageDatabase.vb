' Declares a DictionaryBase-derived container that also keeps an OleDb connection, a connected
' flag and a connection string, and it nests a Row structure. The constructor only sets the module
' name from the string table.
Imports System.Data.OleDb

Namespace App
    Friend Class LanguageDatabase
        Inherits DictionaryBase

        Private ReadOnly _moduleName As String
        Private _connection As OleDbConnection
        Private _connected As Boolean
        Private _connectionString As String

        Public Sub New()
            _moduleName = StringTable.GetString(11457)
        End Sub

        Friend Property ConnectionString() As String
            Get
                Return _connectionString
            End Get
            Set(ByVal value As String)
                _connectionString = value
            End Set
        End Property

        ''' <summary>
        ''' Row is a value type of five Friend string fields, each Nothing until it is assigned.
        ''' </summary>
        Friend Structure Row
            Friend _code As String
            Friend _displayName As String
            Friend _category As String
            Friend _path As String
            Friend _note As String
        End Structure
    End Class
End Namespace
