Imports System.Data.SqlClient
Namespace Dumper.Database
''' <summary>
''' Forwards each call to the one provider command it was built with.
''' </summary>
Public Class DBCommand

#Region " Data Members "
    Private _sqlcommand As SqlCommand
    Private _oledbcommand As OleDb.OleDbCommand
    Private _odbccommand As Odbc.OdbcCommand
    ''' <summary>
    ''' Only the field matching _Provider is set by a constructor, and the other two stay Nothing,
    ''' so each method must branch on _Provider before it touches a command.
    ''' </summary>
    Private _Provider As SQLDumperConsole.Dumper.Types.Providers
#End Region

#Region " Methods "
    Public Sub New(ByVal Command As SqlCommand)
        _sqlcommand = Command
        _Provider = Types.Providers.SQLClient
    End Sub
    Public Sub New(ByVal Command As OleDb.OleDbCommand)
        _oledbcommand = Command
        _Provider = Types.Providers.OLEDB
    End Sub
    Public Sub New(ByVal Command As Odbc.OdbcCommand)
        _odbccommand = Command
        _Provider = Types.Providers.ODBC
    End Sub

    ''' <summary>
    ''' Case Else sends every provider other than OLEDB and ODBC to the SqlClient command, including
    ''' any unlisted value. Each call executes the command again and wraps the new reader.
    ''' </summary>
    Public Function ExecuteReader() As DBReader
        Select Case _Provider
            Case Types.Providers.OLEDB
                Return New DBReader(_oledbcommand.ExecuteReader())
            Case Types.Providers.ODBC
                Return New DBReader(_odbccommand.ExecuteReader())
            Case Else
                Return New DBReader(_sqlcommand.ExecuteReader())
        End Select
    End Function

    ''' <summary>
    ''' Unlike ExecuteReader, a provider outside the three cases disposes nothing here.
    ''' </summary>
    Public Sub Dispose()
        Select Case _Provider
            Case Types.Providers.SQLClient
                _sqlcommand.Dispose()
            Case Types.Providers.OLEDB
                _oledbcommand.Dispose()
            Case Types.Providers.ODBC
                _odbccommand.Dispose()
        End Select
    End Sub
#End Region

End Class
End Namespace
