Imports System.Data.SqlClient
Namespace Dumper.Database
''' <summary>
''' Holds one connection of the provider set in Provider. Open keeps a failure in
''' ExceptionMessage instead of throwing it.
''' </summary>
Public Class DBConnection

#Region " Data Members "
    Private _sqlconnection As SqlConnection
    Private _oledbconnection As OleDb.OleDbConnection
    Private _odbcconnection As Odbc.OdbcConnection
    ''' <summary>
    ''' Open, CreateCommand, ServerVersion and CloseConnection each read this to pick a connection
    ''' field, so set it before Open. Changing it later points them at a field that may still be
    ''' Nothing.
    ''' </summary>
    Private _Provider As SQLDumperConsole.Dumper.Types.Providers
    Private _ConnectionString As String
    Private _ExceptionMessage As String
#End Region

#Region " Properties "
    Public Property Provider() As Types.Providers
        Get
            Return _Provider
        End Get
        Set(ByVal Value As Types.Providers)
            _Provider = Value
        End Set
    End Property

    ''' <summary>
    ''' The message of the last Open's failure, or Nothing when it opened.
    ''' </summary>
    Public ReadOnly Property ExceptionMessage() As String
        Get
            Return _ExceptionMessage
        End Get
    End Property

    ''' <summary>
    ''' The connection string that Open was given.
    ''' </summary>
    Public ReadOnly Property ConnectionString() As String
        Get
            Return _ConnectionString
        End Get
    End Property

    ''' <summary>
    ''' The server's major version: 10 for "10.00.1600".
    ''' </summary>
    Public ReadOnly Property ServerVersion() As Integer
        Get
            ' If the provider matches no case, this stays empty, Split gives one empty part and
            ' Val makes it 0. A connection that is not open throws on ServerVersion, so this
            ' property needs a successful Open.
            Dim version As String = ""
            Select Case _Provider
                Case Types.Providers.SQLClient
                    version = _sqlconnection.ServerVersion
                Case Types.Providers.OLEDB
                    version = _oledbconnection.ServerVersion
                Case Types.Providers.ODBC
                    version = _odbcconnection.ServerVersion
            End Select
            ' For "10.00.1600" the first part is "10", which Val and CInt turn into 10.
            Return CInt(Val(version.Split("."c)(0)))
        End Get
    End Property
#End Region

#Region " Methods "
    Public Sub Open(ByVal ConnectionString As String)
        _ConnectionString = ConnectionString
        ' This is cleared first so that a successful call leaves Nothing. Callers learn of a
        ' failure only by checking ExceptionMessage afterwards.
        _ExceptionMessage = Nothing
        Try
            ' Each call builds a new connection and overwrites the field, leaving any earlier
            ' connection as it was.
            Select Case _Provider
                Case Types.Providers.SQLClient
                    _sqlconnection = New SqlConnection(ConnectionString)
                    _sqlconnection.Open()
                Case Types.Providers.OLEDB
                    _oledbconnection = New OleDb.OleDbConnection(ConnectionString)
                    _oledbconnection.Open()
                Case Types.Providers.ODBC
                    _odbcconnection = New Odbc.OdbcConnection(ConnectionString)
                    _odbcconnection.Open()
            End Select
        Catch ex As Exception
            ' The catch also covers a connection string that the constructor rejects. The field
            ' then keeps its earlier value, or Nothing.
            _ExceptionMessage = ex.Message
        End Try
    End Sub

    ''' <summary>
    ''' The command is tied to the connection field as it is now. If Open never built one for this
    ''' provider, the command gets Nothing and fails only when executed.
    ''' </summary>
    Public Function CreateCommand(ByVal sql As String) As DBCommand
        Select Case _Provider
            Case Types.Providers.OLEDB
                Return New DBCommand(New OleDb.OleDbCommand(sql, _oledbconnection))
            Case Types.Providers.ODBC
                Return New DBCommand(New Odbc.OdbcCommand(sql, _odbcconnection))
            Case Else
                Return New DBCommand(New SqlCommand(sql, _sqlconnection))
        End Select
    End Function

    ''' <summary>
    ''' A provider outside the three cases closes nothing, and a field that Open never filled makes
    ''' the call throw.
    ''' </summary>
    Public Sub CloseConnection()
        Select Case _Provider
            Case Types.Providers.SQLClient
                _sqlconnection.Close()
            Case Types.Providers.OLEDB
                _oledbconnection.Close()
            Case Types.Providers.ODBC
                _odbcconnection.Close()
        End Select
    End Sub
#End Region

End Class
End Namespace
