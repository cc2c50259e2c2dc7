' Part of the SQL Server stand-in (see SqlServer.vb): its one database, kept in SQLite.
Imports System.Globalization
Imports System.IO
Imports System.Text.RegularExpressions
Imports Mono.Data.Sqlite

''' <summary>
''' One result set as the stand-in sends it: column names, their TDS types and the rows.
''' </summary>
Public Class ResultSet
    Public Names As New List(Of String)
    Public Types As New List(Of String)
    Public Rows As New List(Of Object())
End Class

''' <summary>
''' Answers the catalog statements that the dumper sends from SQLite's own catalog, and runs every
''' other statement in SQLite with the owner prefix taken off. Every object's owner is dbo.
''' </summary>
Public Class Database

    ''' <summary>
    ''' keys: each column of the user tables or views (@type), a row per key that it takes part in
    ''' (rank 1 for the primary key) or one row with a NULL key.
    ''' </summary>
    Private Const COLUMN_KEYS As String =
        "cols AS (SELECT *, instr(upper(decl), 'IDENTITY') > 0 AS isIdentity, " &
        "CASE WHEN t = '' THEN 'sql_variant' ELSE lower(substr(t, 1, instr(t || ' ', ' ') - 1)) END AS name_type " &
        "FROM (SELECT m.rowid AS id, m.name AS name, c.name AS name_column, c.cid + 1 AS colorder, c.type AS decl, c.pk AS pk, " &
        "trim(substr(c.type, 1, instr(c.type || '(', '(') - 1)) AS t, " &
        "EXISTS (SELECT 1 FROM pragma_foreign_key_list(m.name) f WHERE f.""from"" = c.name) AS fk " &
        "FROM sqlite_master m, pragma_table_info(m.name) c WHERE m.type = @type AND m.name NOT LIKE 'sqlite!_%' ESCAPE '!')), " &
        "keys AS (SELECT *, 'PRIMARY KEY' AS CONSTRAINT_TYPE, 1 AS rank FROM cols WHERE pk > 0 " &
        "UNION ALL SELECT *, 'FOREIGN KEY', 2 FROM cols WHERE fk " &
        "UNION ALL SELECT *, NULL, 3 FROM cols WHERE pk = 0 AND NOT fk) "

    Private Const OBJECT_COLUMNS As String =
        "WITH " & COLUMN_KEYS & "SELECT 0 AS order_id, id, name, 'dbo' AS owner, name_type, name_column, colorder, CONSTRAINT_TYPE, isIdentity FROM keys "

    ''' <summary>
    ''' The foreign keys between two different tables, as child and parent.
    ''' </summary>
    Private Const LINKS As String =
        "links AS (SELECT m.name AS child, f.""table"" AS parent FROM sqlite_master m, pragma_foreign_key_list(m.name) f " &
        "WHERE m.type = 'table' AND f.""table"" <> m.name COLLATE NOCASE) "

    Public ReadOnly Name As String
    Private ReadOnly _connection As SqliteConnection

    ''' <summary>
    ''' Loads the script; the database takes its file name without the extension.
    ''' </summary>
    Public Sub New(ByVal script As String)
        Name = Path.GetFileNameWithoutExtension(script)
        _connection = New SqliteConnection("Data Source=:memory:")
        _connection.Open()
        Using command As New SqliteCommand(WithoutOwner(File.ReadAllText(script)), _connection)
            command.ExecuteNonQuery()
        End Using
    End Sub

    Public Function Execute(ByVal sql As String) As List(Of ResultSet)
        Dim m As Match
        SyncLock _connection
            If Regex.IsMatch(sql, "^\s*SELECT DB_name\(\) AS name\s*$", RegexOptions.IgnoreCase) Then
                Return Run("SELECT @name AS name", "@name", Name)
            End If
            If sql.Contains("sp_xml_preparedocument") Then Return OrderedTables(sql)

            m = Regex.Match(sql, "FROM sysforeignkeys sfk .* object_name\(sfk\.fkeyid\) = '((?:[^']|'')*)'", RegexOptions.Singleline)
            If m.Success Then
                Return Run("SELECT 'dbo' AS user_name, m.name AS tbl_name, m.rowid AS fkeyid, m.rowid AS rkeyid, " &
                           "(SELECT cid + 1 FROM pragma_table_info(m.name) WHERE name = f.""from"") AS fkey, " &
                           "(SELECT cid + 1 FROM pragma_table_info(m.name) WHERE name = f.""to"" OR (f.""to"" IS NULL AND pk = 1)) AS rkey, " &
                           "'FK_' || m.name || '_' || f.""from"" AS fk_name " &
                           "FROM sqlite_master m, pragma_foreign_key_list(m.name) f " &
                           "WHERE m.type = 'table' AND m.name = @name COLLATE NOCASE AND f.""table"" = m.name COLLATE NOCASE",
                           "@name", m.Groups(1).Value.Replace("''", "'"))
            End If

            m = Regex.Match(sql, "^\s*SELECT name FROM syscolumns WHERE id = (\d+) AND colorder = (\d+)\s*$", RegexOptions.IgnoreCase)
            If m.Success Then
                Return Run("SELECT c.name FROM sqlite_master m, pragma_table_info(m.name) c WHERE m.rowid = @id AND c.cid + 1 = @colorder",
                           "@id", CLng(m.Groups(1).Value), "@colorder", CLng(m.Groups(2).Value))
            End If

            m = Regex.Match(sql, "INNER JOIN syscolumns sc .* where o\.x?type = '([UV])'", RegexOptions.Singleline)
            If m.Success Then
                If m.Groups(1).Value = "U" Then
                    Return Run(OBJECT_COLUMNS & "ORDER BY owner, name COLLATE NOCASE, colorder, rank", "@type", "table")
                End If
                Return Run(OBJECT_COLUMNS & "ORDER BY name COLLATE NOCASE, colorder, rank", "@type", "view")
            End If

            Return Run(WithoutOwner(sql))
        End SyncLock
    End Function

    ''' <summary>
    ''' The ordering batch: of the ids in its items, the tables that take part in a foreign key
    ''' between two tables, a row per column, each referenced table before the tables that
    ''' reference it. No result set when none of them is among the ids.
    ''' </summary>
    Private Function OrderedTables(ByVal sql As String) As List(Of ResultSet)
        Dim ids As New List(Of String)
        For Each item As Match In Regex.Matches(sql, "<item id=""(\d+)"">")
            ids.Add(item.Groups(1).Value)
        Next
        Dim selected As String = "[" & String.Join(",", ids) & "]"
        Dim results As List(Of ResultSet) = Run(
            "WITH RECURSIVE " & LINKS & ", " &
            "depth(name, d) AS (SELECT child, 0 FROM links UNION SELECT parent, 0 FROM links " &
            "UNION SELECT l.child, depth.d + 1 FROM links l JOIN depth ON l.parent = depth.name COLLATE NOCASE " &
            "WHERE depth.d < (SELECT count(*) FROM links)), " &
            "ordered AS (SELECT m.rowid AS id, m.name AS name, max(d) AS d FROM depth JOIN sqlite_master m ON m.name = depth.name COLLATE NOCASE " &
            "WHERE m.type = 'table' AND m.rowid IN (SELECT value FROM json_each(@ids)) GROUP BY m.rowid), " & COLUMN_KEYS &
            "SELECT (SELECT count(*) FROM ordered o WHERE o.d < t.d OR (o.d = t.d AND o.name < t.name COLLATE NOCASE)) + 1 AS order_id, " &
            "t.id, t.name, c.name_type, c.name_column, c.colorder, t.id, c.CONSTRAINT_TYPE " &
            "FROM ordered t JOIN keys c ON c.id = t.id ORDER BY order_id, c.colorder, c.rank",
            "@ids", selected, "@type", "table")
        ' Every table has a column, so no row means that none of the ids takes part.
        If results(0).Rows.Count = 0 Then results.Clear()
        Return results
    End Function

    ''' <summary>
    ''' Runs SQL in SQLite with the given parameters (name, value, name, value...) and reads each
    ''' of its result sets.
    ''' </summary>
    Private Function Run(ByVal sql As String, ByVal ParamArray parameters() As Object) As List(Of ResultSet)
        Dim results As New List(Of ResultSet)
        Using command As New SqliteCommand(sql, _connection)
            For i As Integer = 0 To parameters.Length - 1 Step 2
                command.Parameters.AddWithValue(CStr(parameters(i)), parameters(i + 1))
            Next
            Using reader As SqliteDataReader = command.ExecuteReader()
                Do
                    If reader.FieldCount > 0 Then results.Add(Read(reader))
                Loop While reader.NextResult()
            End Using
        End Using
        Return results
    End Function

    ''' <summary>
    ''' A column's TDS type follows its declared SQL Server type, else the type of its values.
    ''' </summary>
    Private Function Read(ByVal reader As SqliteDataReader) As ResultSet
        Dim result As New ResultSet
        While reader.Read()
            Dim row(reader.FieldCount - 1) As Object
            reader.GetValues(row)
            result.Rows.Add(row)
        End While
        For column As Integer = 0 To reader.FieldCount - 1
            Dim c As Integer = column
            result.Names.Add(reader.GetName(c))
            Dim type As String = TdsType(reader.GetDataTypeName(c))
            If type Is Nothing Then type = TdsType(result.Rows.Select(Function(r) r(c)).FirstOrDefault(Function(v) Not IsDBNull(v)))
            result.Types.Add(type)
            For Each row As Object() In result.Rows
                row(c) = ToTds(row(c), type)
            Next
        Next
        Return result
    End Function

    Private Shared Function TdsType(ByVal declared As String) As String
        Select Case Regex.Match(If(declared, ""), "^\s*(\w*)").Groups(1).Value.ToLowerInvariant()
            Case "int", "smallint", "tinyint" : Return "int"
            Case "bigint" : Return "bigint"
            Case "bit" : Return "bit"
            Case "float", "real", "decimal", "numeric", "money", "smallmoney" : Return "float"
            Case "datetime", "smalldatetime", "date" : Return "datetime"
            Case "uniqueidentifier" : Return "uniqueidentifier"
            Case "varbinary", "binary", "image" : Return "varbinary"
            Case "nvarchar", "varchar", "nchar", "char", "ntext", "text" : Return "nvarchar"
        End Select
        Return Nothing
    End Function

    Private Shared Function TdsType(ByVal value As Object) As String
        If TypeOf value Is Long OrElse TypeOf value Is Integer Then Return "bigint"
        If TypeOf value Is Double OrElse TypeOf value Is Decimal Then Return "float"
        If TypeOf value Is Byte() Then Return "varbinary"
        If TypeOf value Is Boolean Then Return "bit"
        If TypeOf value Is DateTime Then Return "datetime"
        If TypeOf value Is Guid Then Return "uniqueidentifier"
        Return "nvarchar"
    End Function

    Private Shared Function ToTds(ByVal value As Object, ByVal type As String) As Object
        If IsDBNull(value) Then Return value
        Select Case type
            Case "int" : Return Convert.ToInt32(value, CultureInfo.InvariantCulture)
            Case "bigint" : Return Convert.ToInt64(value, CultureInfo.InvariantCulture)
            Case "bit" : Return Convert.ToBoolean(value, CultureInfo.InvariantCulture)
            Case "float" : Return Convert.ToDouble(value, CultureInfo.InvariantCulture)
            Case "datetime" : Return Convert.ToDateTime(value, CultureInfo.InvariantCulture)
            Case "uniqueidentifier"
                If TypeOf value Is Guid Then Return value
                If TypeOf value Is Byte() Then Return New Guid(CType(value, Byte()))
                Return New Guid(CStr(value))
            Case "varbinary" : Return value
        End Select
        Return Convert.ToString(value, CultureInfo.InvariantCulture)
    End Function

    Private Shared Function WithoutOwner(ByVal sql As String) As String
        Return Regex.Replace(sql, "\[dbo\]\.|\bdbo\.", "", RegexOptions.IgnoreCase)
    End Function

End Class
