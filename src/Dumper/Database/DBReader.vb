' Wraps one ADO.NET data reader from the SqlClient, OleDb or Odbc provider behind a single set of
' reader calls. Each typed constructor stores its reader and records the matching provider in
' _Provider. Every later method uses a Select Case on _Provider to forward the call to that one
' reader. Callers can then read rows without knowing which provider produced them.
Imports System.Data.SqlClient
Namespace Dumper.Database
Public Class DBReader

#Region " Data Members "
    ''' <summary>
    ''' Only the reader that matches _Provider is assigned; the other two stay Nothing.
    ''' </summary>
    Private _sqldatareader As SqlDataReader
    Private _oledbdatareader As OleDb.OleDbDataReader
    Private _odbcdatareader As Odbc.OdbcDataReader
    Private _Provider As SQLDumperConsole.Dumper.Types.Providers
#End Region

#Region " Methods "
    Public Sub New(ByVal DataReader As SqlDataReader)
        _sqldatareader = DataReader
        _Provider = Types.Providers.SQLClient
    End Sub
    Public Sub New(ByVal DataReader As OleDb.OleDbDataReader)
        _oledbdatareader = DataReader
        _Provider = Types.Providers.OLEDB
    End Sub
    Public Sub New(ByVal DataReader As Odbc.OdbcDataReader)
        _odbcdatareader = DataReader
        _Provider = Types.Providers.ODBC
    End Sub
    ''' <summary>
    ''' Assigns no reader, so every reader field stays Nothing and _Provider keeps the enum's
    ''' default value.
    ''' </summary>
    Public Sub New()

    End Sub
    ''' <summary>
    ''' Moves the wrapped reader to its next row and returns True while a row is available. If
    ''' _Provider matches no case, the function falls through to the Boolean default, False.
    ''' </summary>
    Public Function Read() As Boolean
        Select Case _Provider
            Case Types.Providers.SQLClient
                Return _sqldatareader.Read()
            Case Types.Providers.OLEDB
                Return _oledbdatareader.Read
            Case Types.Providers.ODBC
                Return _odbcdatareader.Read
        End Select

    End Function
    ''' <summary>
    ''' Returns column i of the current row by zero-based ordinal, so it is meaningful only after
    ''' Read has returned True. If no case matches, it returns a new empty Object rather than a
    ''' column value.
    ''' </summary>
    Public Function Item(ByVal i As Integer) As Object
        Select Case _Provider
            Case Types.Providers.SQLClient
                Return _sqldatareader.Item(i)
            Case Types.Providers.OLEDB
                Return _oledbdatareader.Item(i)
            Case Types.Providers.ODBC
                Return _odbcdatareader.Item(i)
        End Select
        Return New Object
    End Function
    ''' <summary>
    ''' Works like the ordinal overload, but looks the column up by name through the underlying
    ''' reader's indexer.
    ''' </summary>
    Public Function Item(ByVal name As String) As Object
        Select Case _Provider
            Case Types.Providers.SQLClient
                Return _sqldatareader.Item(name)
            Case Types.Providers.OLEDB
                Return _oledbdatareader.Item(name)
            Case Types.Providers.ODBC
                Return _odbcdatareader.Item(name)
        End Select
        Return New Object
    End Function
    Public Function HasRows() As Boolean
        Select Case _Provider
            Case Types.Providers.SQLClient
                Return _sqldatareader.HasRows
            Case Types.Providers.OLEDB
                Return _oledbdatareader.HasRows
            Case Types.Providers.ODBC
                Return _odbcdatareader.HasRows
        End Select

    End Function
    ''' <summary>
    ''' Returns the column count of the current result set, or the Integer default 0 when no case
    ''' matches.
    ''' </summary>
    Public Function FieldCount() As Integer
        Select Case _Provider
            Case Types.Providers.SQLClient
                Return _sqldatareader.FieldCount
            Case Types.Providers.OLEDB
                Return _oledbdatareader.FieldCount
            Case Types.Providers.ODBC
                Return _odbcdatareader.FieldCount
        End Select
    End Function
    ''' <summary>
    ''' Closes only the reader that _Provider selects.
    ''' </summary>
    Public Sub Close()
        Select Case _Provider
            Case Types.Providers.SQLClient
                _sqldatareader.Close()
            Case Types.Providers.OLEDB
                _oledbdatareader.Close()
            Case Types.Providers.ODBC
                _odbcdatareader.Close()
        End Select
    End Sub
#End Region

End Class
End Namespace
