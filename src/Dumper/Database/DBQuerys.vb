Imports System.Windows.Forms
Namespace Dumper.Database
''' <summary>
''' Builds the text of catalog queries against SQL Server system tables. Nothing here opens a
''' connection or runs SQL.
''' </summary>
Public Class DBQuerys
    ''' <summary>
    ''' Returns the name of the database the connection is currently using, via DB_NAME().
    ''' </summary>
    Public Shared Function DBName() As String
        ' Assigning to the function's own name sets its return value instead of using Return. The
        ' alias gives the single result column the name "name", the same column name the
        ' GetAllDatabases query yields.
        DBName = "SELECT DB_name() AS name"
    End Function
    Public Shared Function GetAllDatabases() As String
        ' Reads the sysdatabases compatibility view, giving one row per database with only its
        ' name column. Nothing filters out system databases, and with no ORDER BY the row order is
        ' left to the server.
        Return "select name From sysdatabases"
    End Function

    ''' <summary>
    ''' Because id is a Long, only its decimal digits are placed in the text. The constraint-type
    ''' filter sits in the ON clause, so a column in a non-key constraint still yields a row, with a
    ''' null CONSTRAINT_TYPE. A column in both a primary key and another constraint yields two rows.
    ''' The DESC sort puts the PRIMARY KEY row first, since nulls sort lowest. isIdentity is always
    ''' 0 in this query.
    ''' </summary>
    Public Shared Function Columns(ByVal id As Long) As String
        ' String.Concat calls ToString on the Long, so an id of 1977058079 ends the WHERE clause
        ' as sc.id = 1977058079, and a negative id adds a leading minus sign. The systypes join
        ' needs both xtype and xusertype to land on the one row for the column's declared type, so
        ' a user-defined type reports its own name rather than its base type. Both constraint
        ' joins match by column name and by OBJECT_NAME of the table, with no schema in the
        ' condition.
        Return String.Concat("SELECT st.name as 'name_type', sc.name, colorder, id, tc.CONSTRAINT_TYPE, 'isIdentity' = 0 FROM syscolumns sc INNER JOIN systypes st ON sc.xtype = st.xtype AND sc.xusertype = st.xusertype LEFT OUTER JOIN INFORMATION_SCHEMA.CONSTRAINT_COLUMN_USAGE ccu ON sc.name = ccu.COLUMN_NAME AND OBJECT_NAME(sc.id) = ccu.TABLE_NAME LEFT OUTER JOIN INFORMATION_SCHEMA.TABLE_CONSTRAINTS tc ON tc.CONSTRAINT_NAME = ccu.CONSTRAINT_NAME AND tc.TABLE_NAME = ccu.TABLE_NAME AND ( tc.CONSTRAINT_TYPE IS NULL OR tc.CONSTRAINT_TYPE = 'PRIMARY KEY') WHERE sc.id = ", id, " ORDER BY sc.colorder,  tc.CONSTRAINT_TYPE DESC")
    End Function
    ''' <summary>
    ''' Only a ServerVersion of exactly 9 takes the sys.objects/sys.schemas branch, where owner is
    ''' the schema name. Any other value uses sysobjects and sysusers. Both branches return the same
    ''' column names and order. The constant order_id of 0 matches the layout of the ordered-table
    ''' query. This join does not restrict the constraint type, so a column yields one row per
    ''' constraint it takes part in. A status of 128 is read as the identity flag.
    ''' </summary>
    Public Shared Function GetViews(ServerVersion As Integer) As String
        ' Because the test compares with 9 alone, a value of 10 and a value of 8 both land in the
        ' Else branch. In this branch object_id is renamed to id, so the id column has the same
        ' name whichever branch runs, and the owner comes from sys.schemas through schema_id.
        If ServerVersion = 9 Then
            ' Rows sort by the constant order_id, then view name, then colorder. A view's columns
            ' therefore come out together and in column order, and rows can be grouped by watching
            ' for a change of id. The o.type = 'V' filter keeps only views, and syssegments and
            ' sysconstraints are dropped by name. Since syscolumns is an inner join, each row is
            ' one column, repeated once per matching constraint.
            Return "select 0 as order_id, o.object_id as 'id', o.name, u.name as 'owner',st.name as 'name_type', sc.name as 'name_column', colorder, tc.CONSTRAINT_TYPE, 'isIdentity' = CASE WHEN sc.status = 128 THEN 1 ELSE 0 END  from sys.objects o INNER JOIN sys.schemas u on o.schema_id = u.schema_id INNER JOIN syscolumns sc ON o.object_id = sc.id INNER JOIN systypes st ON sc.xtype = st.xtype AND sc.xusertype = st.xusertype LEFT OUTER JOIN INFORMATION_SCHEMA.CONSTRAINT_COLUMN_USAGE ccu ON sc.name = ccu.COLUMN_NAME AND OBJECT_NAME(sc.id) = ccu.TABLE_NAME LEFT OUTER JOIN INFORMATION_SCHEMA.TABLE_CONSTRAINTS tc ON tc.CONSTRAINT_NAME = ccu.CONSTRAINT_NAME AND tc.TABLE_NAME = ccu.TABLE_NAME where o.type = 'V'  and o.name not in ('syssegments', 'sysconstraints') ORDER BY order_id ASC, o.name ASC,sc.colorder"

        Else
            ' The isIdentity test compares the whole status value with 128, so it yields 1 only
            ' when status is exactly 128; a status of 136, for example, gives 0. Here the owner is
            ' the sysusers name matched through the object's uid, and the type filter reads xtype
            ' instead of type.
            Return "select 0 as order_id, o.id, o.name, u.name as 'owner',st.name as 'name_type', sc.name as 'name_column', colorder, tc.CONSTRAINT_TYPE, 'isIdentity' = CASE WHEN sc.status = 128 THEN 1 ELSE 0 END  from sysobjects o INNER JOIN sysusers u on o.uid = u.uid INNER JOIN syscolumns sc ON o.id = sc.id INNER JOIN systypes st ON sc.xtype = st.xtype AND sc.xusertype = st.xusertype LEFT OUTER JOIN INFORMATION_SCHEMA.CONSTRAINT_COLUMN_USAGE ccu ON sc.name = ccu.COLUMN_NAME AND OBJECT_NAME(sc.id) = ccu.TABLE_NAME LEFT OUTER JOIN INFORMATION_SCHEMA.TABLE_CONSTRAINTS tc ON tc.CONSTRAINT_NAME = ccu.CONSTRAINT_NAME AND tc.TABLE_NAME = ccu.TABLE_NAME where o.xtype = 'V'  and o.name not in ('syssegments', 'sysconstraints') ORDER BY order_id ASC, o.name ASC,sc.colorder"
        End If

    End Function
    ''' <summary>
    ''' Same layout and version rule as GetViews, for user tables (type 'U') other than dtproperties
    ''' and sysdiagrams. Rows are sorted by owner, then table name, then column order.
    ''' </summary>
    Public Shared Function GetAllTables(ServerVersion As Integer) As String
        ' Putting owner ahead of the table name in the sort means dbo.B comes before sales.A. Two
        ' tables both named A under dbo and sales come out as two separate runs of rows rather
        ' than merged by name.
        If ServerVersion = 9 Then
            ' The LEFT OUTER constraint joins keep columns that have no constraint, and those come
            ' back with a null CONSTRAINT_TYPE. A column named in both a primary key and a foreign
            ' key appears twice, once per constraint type, so anything counting columns per table
            ' sees that column twice.
            Return "select 0 as order_id, o.object_id as 'id', o.name, u.name as 'owner',st.name as 'name_type', sc.name as 'name_column', colorder, tc.CONSTRAINT_TYPE, 'isIdentity' = CASE WHEN sc.status = 128 THEN 1 ELSE 0 END  from sys.objects o INNER JOIN sys.schemas u on o.schema_id = u.schema_id INNER JOIN syscolumns sc ON o.object_id = sc.id INNER JOIN systypes st ON sc.xtype = st.xtype AND sc.xusertype = st.xusertype LEFT OUTER JOIN INFORMATION_SCHEMA.CONSTRAINT_COLUMN_USAGE ccu ON sc.name = ccu.COLUMN_NAME AND OBJECT_NAME(sc.id) = ccu.TABLE_NAME LEFT OUTER JOIN INFORMATION_SCHEMA.TABLE_CONSTRAINTS tc ON tc.CONSTRAINT_NAME = ccu.CONSTRAINT_NAME AND tc.TABLE_NAME = ccu.TABLE_NAME where o.type = 'U' and o.name not in ('dtproperties', 'sysdiagrams') ORDER BY order_id ASC, u.name, o.name ASC,sc.colorder"
        Else
            ' This text differs from the branch above only in reading sysobjects, joining sysusers
            ' through uid, filtering on xtype and selecting o.id directly. Any edit to the column
            ' list or sort must therefore be made in both branches to keep their layouts equal.
            Return "select 0 as order_id, o.id, o.name, u.name as 'owner',st.name as 'name_type', sc.name as 'name_column', colorder, tc.CONSTRAINT_TYPE, 'isIdentity' = CASE WHEN sc.status = 128 THEN 1 ELSE 0 END  from sysobjects o INNER JOIN sysusers u on o.uid = u.uid INNER JOIN syscolumns sc ON o.id = sc.id INNER JOIN systypes st ON sc.xtype = st.xtype AND sc.xusertype = st.xusertype LEFT OUTER JOIN INFORMATION_SCHEMA.CONSTRAINT_COLUMN_USAGE ccu ON sc.name = ccu.COLUMN_NAME AND OBJECT_NAME(sc.id) = ccu.TABLE_NAME LEFT OUTER JOIN INFORMATION_SCHEMA.TABLE_CONSTRAINTS tc ON tc.CONSTRAINT_NAME = ccu.CONSTRAINT_NAME AND tc.TABLE_NAME = ccu.TABLE_NAME where o.xtype = 'U' and o.name not in ('dtproperties', 'sysdiagrams') ORDER BY order_id ASC, u.name, o.name ASC,sc.colorder"
        End If

    End Function
    Public Shared Function GetOrderedTables(ByVal XmlIds As String) As String
        ' Single quotes in XmlIds are doubled because the XML is embedded in a T-SQL string
        ' literal.
        Return "declare @xml_hndl int " & vbCrLf & _
                "exec sp_xml_preparedocument @xml_hndl OUTPUT, '" & Replace(XmlIds, "'", "''") & "'" & vbCrLf & _
                "declare @tbl_selected TABLE(table_id int)" & vbCrLf & _
                "Insert Into @tbl_selected " & vbCrLf & _
                "Select " & vbCrLf & _
                "            IDToInsert" & vbCrLf & _
                "            From" & vbCrLf & _
                "            OPENXML(@xml_hndl, '/items/item', 1)" & vbCrLf & _
                "            With" & vbCrLf & _
                "                     (" & vbCrLf & _
                "          IDToInsert int '@id'" & vbCrLf & _
                "                       )" & vbCrLf & _
                "DECLARE @order_id AS INT" & vbCrLf & _
                "DECLARE @object_id AS INT" & vbCrLf & _
                "DECLARE @id as INT" & vbCrLf & _
                "DECLARE @i AS INT" & vbCrLf & _
                "DECLARE @order_id2 AS INT" & vbCrLf & _
                "DECLARE @object_id2 AS INT" & vbCrLf & _
                "DECLARE @tbl TABLE(order_id int, id int , name varchar(255))" & vbCrLf & _
                "" & vbCrLf & _
                "SET NOCOUNT ON" & vbCrLf & _
                "" & vbCrLf & _
                "/* insere os dados numa variável do tipo tabela  */" & vbCrLf & _
                "INSERT INTO @tbl " & vbCrLf & _
                "" & vbCrLf & _
                "select DISTINCT 0 as order_id, rkeyid as id, object_name(rkeyid) as name from (SELECT * FROM sysforeignkeys WHERE fkeyid <> rkeyid) as tbl where rkeyid not in (select fkeyid from sysforeignkeys  WHERE fkeyid <> rkeyid)  " & vbCrLf & _
                "Union " & vbCrLf & _
                "select DISTINCT 50000 as order_id, rkeyid as id,object_name(rkeyid) as name from (SELECT * FROM sysforeignkeys WHERE fkeyid <> rkeyid) as tbl  where rkeyid in (select fkeyid from sysforeignkeys   WHERE fkeyid <> rkeyid) and fkeyid in (select fkeyid from sysforeignkeys   WHERE fkeyid <> rkeyid) " & vbCrLf & _
                "Union " & vbCrLf & _
                "select DISTINCT 70000 as order_id, rkeyid as id,object_name(rkeyid) as name from (SELECT * FROM sysforeignkeys WHERE fkeyid <> rkeyid) as tbl  where rkeyid in (select fkeyid from sysforeignkeys   WHERE fkeyid <> rkeyid) and fkeyid not in (select fkeyid from sysforeignkeys   WHERE fkeyid <> rkeyid) " & vbCrLf & _
                "Union " & vbCrLf & _
                "select DISTINCT 100000 as order_id, fkeyid as id,object_name(fkeyid) as name from (SELECT * FROM sysforeignkeys WHERE fkeyid <> rkeyid) as tbl  where fkeyid not in (select rkeyid from sysforeignkeys   WHERE fkeyid <> rkeyid) order by order_id ASC" & vbCrLf & _
                " " & vbCrLf & _
                "" & vbCrLf & _
                "DELETE FROM @tbl WHERE id NOT IN (SELECT table_id FROM @tbl_selected)" & vbCrLf & _
                "IF NOT EXISTS( SELECT TOP 1 1 FROM @tbl) " & vbCrLf & _
                "   RETURN " & vbCrLf & _
                "/* 40000 -> têm pkeys em 50000 para fkeys em 50000 */" & vbCrLf & _
                "UPDATE @tbl" & vbCrLf & _
                "SET order_id = 40000" & vbCrLf & _
                "WHERE id in (" & vbCrLf & _
                "SELECT  rkeyid" & vbCrLf & _
                "FROM sysforeignkeys " & vbCrLf & _
                "WHERE rkeyid in (select id from @tbl WHERE order_id = 50000) " & vbCrLf & _
                "and fkeyid in (select id from @tbl WHERE order_id = 50000) " & vbCrLf & _
                ")" & vbCrLf & _
                "" & vbCrLf & _
                "/* 99999 -> têm pkeys em 50000 para fkeys em 100000*/" & vbCrLf & _
                "UPDATE @tbl" & vbCrLf & _
                "SET order_id = 99999" & vbCrLf & _
                "WHERE id in (" & vbCrLf & _
                "SELECT  rkeyid" & vbCrLf & _
                "FROM sysforeignkeys " & vbCrLf & _
                "WHERE rkeyid in (select id from @tbl WHERE order_id = 50000) " & vbCrLf & _
                "and fkeyid in (select id from @tbl WHERE order_id = 100000) " & vbCrLf & _
                ")" & vbCrLf & _
                "" & vbCrLf & _
                "/* 5000 -> têm fkeys em 0 para fkeys em 40000 */" & vbCrLf & _
                "UPDATE @tbl" & vbCrLf & _
                "SET order_id = 5000" & vbCrLf & _
                "WHERE id in (" & vbCrLf & _
                "SELECT  fkeyid" & vbCrLf & _
                "FROM sysforeignkeys " & vbCrLf & _
                "WHERE rkeyid in (select id from @tbl WHERE order_id = 0) " & vbCrLf & _
                "and fkeyid  in (select id from @tbl WHERE order_id = 40000) " & vbCrLf & _
                "and fkeyid not in (select id from @tbl WHERE order_id > 40000) " & vbCrLf & _
                ")" & vbCrLf & _
                "/* 15000 -> têm fkeys em 5000 para fkeys em 40000 */" & vbCrLf & _
                "UPDATE @tbl" & vbCrLf & _
                "SET order_id = 15000" & vbCrLf & _
                "WHERE id in (" & vbCrLf & _
                "SELECT  rkeyid" & vbCrLf & _
                "FROM sysforeignkeys " & vbCrLf & _
                "WHERE rkeyid  in (select id from @tbl WHERE order_id = 40000)" & vbCrLf & _
                "and rkeyid in (SELECT  fkeyid" & vbCrLf & _
                "FROM sysforeignkeys " & vbCrLf & _
                "WHERE rkeyid in (select id from @tbl WHERE order_id = 5000) " & vbCrLf & _
                "and fkeyid  in (select id from @tbl WHERE order_id = 40000) )" & vbCrLf & _
                "and fkeyid  in (select id from @tbl WHERE order_id = 40000) " & vbCrLf & _
                ")" & vbCrLf & _
                "" & vbCrLf & _
                "" & vbCrLf & _
                "/* alterado todos os order_id = 5000 para terem ids únicos */" & vbCrLf & _
                "DECLARE CUR CURSOR LOCAL FOR" & vbCrLf & _
                "   SELECT id FROM @tbl WHERE order_id = 5000" & vbCrLf & _
                "OPEN CUR" & vbCrLf & _
                "FETCH NEXT FROM CUR INTO @object_id " & vbCrLf & _
                "SET @i = 0" & vbCrLf & _
                "WHILE @@FETCH_STATUS = 0 BEGIN" & vbCrLf & _
                "   SET @i = @i + 1" & vbCrLf & _
                "   UPDATE @tbl SET order_id = order_id - @i WHERE id = @object_id  " & vbCrLf & _
                "   FETCH NEXT FROM CUR INTO @object_id" & vbCrLf & _
                "END" & vbCrLf & _
                "CLOSE CUR" & vbCrLf & _
                "DEALLOCATE CUR" & vbCrLf & _
                "" & vbCrLf & _
                "/* alterado todos os order_id = 0 para terem ids únicos */" & vbCrLf & _
                "DECLARE CUR CURSOR LOCAL FOR" & vbCrLf & _
                "   SELECT id FROM @tbl WHERE order_id = 0" & vbCrLf & _
                "OPEN CUR" & vbCrLf & _
                "FETCH NEXT FROM CUR INTO @object_id" & vbCrLf & _
                "SET @i = 0" & vbCrLf & _
                "WHILE @@FETCH_STATUS = 0 BEGIN" & vbCrLf & _
                "   SET @i = @i + 1" & vbCrLf & _
                "   UPDATE @tbl SET order_id = order_id + @i WHERE id = @object_id  " & vbCrLf & _
                "   FETCH NEXT FROM CUR INTO @object_id" & vbCrLf & _
                "END" & vbCrLf & _
                "CLOSE CUR" & vbCrLf & _
                "DEALLOCATE CUR" & vbCrLf & _
                "" & vbCrLf & _
                "/* alterado todos os order_id = 5000 para terem ids únicos */" & vbCrLf & _
                "DECLARE CUR CURSOR LOCAL FOR" & vbCrLf & _
                "   SELECT id FROM @tbl WHERE order_id = 5000" & vbCrLf & _
                "OPEN CUR" & vbCrLf & _
                "FETCH NEXT FROM CUR INTO @object_id" & vbCrLf & _
                "SET @i = 0" & vbCrLf & _
                "WHILE @@FETCH_STATUS = 0 BEGIN" & vbCrLf & _
                "   SET @i = @i + 1" & vbCrLf & _
                "   UPDATE @tbl SET order_id = order_id - @i WHERE id = @object_id  " & vbCrLf & _
                "   FETCH NEXT FROM CUR INTO @object_id" & vbCrLf & _
                "END" & vbCrLf & _
                "CLOSE CUR" & vbCrLf & _
                "DEALLOCATE CUR" & vbCrLf & _
                "" & vbCrLf & _
                "/* alterado todos os order_id = 15000 para terem ids únicos */" & vbCrLf & _
                "DECLARE CUR CURSOR LOCAL FOR" & vbCrLf & _
                "   SELECT id FROM @tbl WHERE order_id = 15000" & vbCrLf & _
                "OPEN CUR" & vbCrLf & _
                "FETCH NEXT FROM CUR INTO @object_id" & vbCrLf & _
                "SET @i = 0" & vbCrLf & _
                "WHILE @@FETCH_STATUS = 0 BEGIN" & vbCrLf & _
                "   SET @i = @i + 1" & vbCrLf & _
                "   UPDATE @tbl SET order_id = order_id - @i WHERE id = @object_id  " & vbCrLf & _
                "   FETCH NEXT FROM CUR INTO @object_id" & vbCrLf & _
                "END" & vbCrLf & _
                "CLOSE CUR" & vbCrLf & _
                "DEALLOCATE CUR" & vbCrLf & _
                "" & vbCrLf & _
                "/* alterado todos os order_id = 40000 para terem ids únicos */" & vbCrLf & _
                "DECLARE CUR CURSOR LOCAL FOR" & vbCrLf & _
                "   SELECT id FROM @tbl WHERE order_id = 40000" & vbCrLf & _
                "OPEN CUR" & vbCrLf & _
                "FETCH NEXT FROM CUR INTO @object_id" & vbCrLf & _
                "SET @i = 0" & vbCrLf & _
                "WHILE @@FETCH_STATUS = 0 BEGIN" & vbCrLf & _
                "   SET @i = @i + 1" & vbCrLf & _
                "   UPDATE @tbl SET order_id = order_id - @i WHERE id = @object_id  " & vbCrLf & _
                "   FETCH NEXT FROM CUR INTO @object_id" & vbCrLf & _
                "END" & vbCrLf & _
                "CLOSE CUR" & vbCrLf & _
                "DEALLOCATE CUR" & vbCrLf & _
                "" & vbCrLf & _
                "/* alterado todos os order_id = 50000 para terem ids únicos */" & vbCrLf & _
                "DECLARE CUR CURSOR LOCAL FOR" & vbCrLf & _
                "   SELECT id FROM @tbl WHERE order_id = 50000" & vbCrLf & _
                "OPEN CUR" & vbCrLf & _
                "FETCH NEXT FROM CUR INTO @object_id" & vbCrLf & _
                "SET @i = 0" & vbCrLf & _
                "WHILE @@FETCH_STATUS = 0 BEGIN" & vbCrLf & _
                "   SET @i = @i + 1" & vbCrLf & _
                "   UPDATE @tbl SET order_id = order_id - @i WHERE id = @object_id  " & vbCrLf & _
                "   FETCH NEXT FROM CUR INTO @object_id" & vbCrLf & _
                "END" & vbCrLf & _
                "CLOSE CUR" & vbCrLf & _
                "DEALLOCATE CUR" & vbCrLf & _
                "" & vbCrLf & _
                "/* alterado todos os order_id = 100000 para terem ids únicos */" & vbCrLf & _
                "DECLARE CUR CURSOR LOCAL FOR" & vbCrLf & _
                "   SELECT id FROM @tbl WHERE order_id = 100000" & vbCrLf & _
                "OPEN CUR" & vbCrLf & _
                "FETCH NEXT FROM CUR INTO @object_id" & vbCrLf & _
                "SET @i = 0" & vbCrLf & _
                "WHILE @@FETCH_STATUS = 0 BEGIN" & vbCrLf & _
                "   SET @i = @i + 1" & vbCrLf & _
                "   UPDATE @tbl SET order_id = order_id - @i WHERE id = @object_id  " & vbCrLf & _
                "   FETCH NEXT FROM CUR INTO @object_id" & vbCrLf & _
                "END" & vbCrLf & _
                "CLOSE CUR" & vbCrLf & _
                "DEALLOCATE CUR" & vbCrLf & _
                "" & vbCrLf & _
                "" & vbCrLf & _
                "/* reordena para os que têm tanto pk como fk estejam na ordem correcta (1->5000)*/" & vbCrLf & _
                "DECLARE @end AS BIT" & vbCrLf & _
                "SET @end = 0" & vbCrLf & _
                "WHILE @end = 0 BEGIN" & vbCrLf & _
                "   SET @end = 1" & vbCrLf & _
                "DECLARE CUR CURSOR LOCAL FOR" & vbCrLf & _
                "SELECT order_id, id FROM @tbl WHERE order_id BETWEEN 1 AND 5000" & vbCrLf & _
                "OPEN CUR" & vbCrLf & _
                "FETCH NEXT FROM CUR INTO @order_id, @object_id" & vbCrLf & _
                "WHILE @@FETCH_STATUS = 0 BEGIN" & vbCrLf & _
                "   DECLARE CUR2 CURSOR LOCAL FOR" & vbCrLf & _
                "   SELECT  rkeyid FROM sysforeignkeys WHERE fkeyid = @object_id and rkeyid <> @object_id and rkeyid IN (select id from @tbl where order_id  BETWEEN 1 AND 5000)" & vbCrLf & _
                "   OPEN CUR2" & vbCrLf & _
                "   FETCH NEXT FROM CUR2 INTO  @object_id2" & vbCrLf & _
                "   WHILE @@FETCH_STATUS = 0 BEGIN" & vbCrLf & _
                "" & vbCrLf & _
                "	IF EXISTS(SELECT TOP 1 1 FROM sysforeignkeys WHERE fkeyid = @object_id2 and rkeyid = @object_id) BEGIN" & vbCrLf & _
                "		SET @order_id2 = (SELECT order_id FROM @tbl WHERE id = @object_id2)" & vbCrLf & _
                "		IF @order_id <> @order_id2 BEGIN" & vbCrLf & _
                "			SET @end = 0" & vbCrLf & _
                "			IF @order_id > @order_id2" & vbCrLf & _
                "				UPDATE @tbl SET order_id = @order_id WHERE id = @object_id2" & vbCrLf & _
                "			ELSE" & vbCrLf & _
                "				UPDATE @tbl SET order_id = @order_id2 WHERE id = @object_id" & vbCrLf & _
                "		END" & vbCrLf & _
                "	END " & vbCrLf & _
                "" & vbCrLf & _
                "	IF EXISTS(SELECT TOP 1 1 FROM @tbl WHERE id = @object_id2 AND order_id > 0 and order_id < 5000 and order_id > @order_id) BEGIN" & vbCrLf & _
                "		SET @order_id2 = (SELECT order_id FROM @tbl WHERE id = @object_id2)" & vbCrLf & _
                "		SET @end = 0" & vbCrLf & _
                "		UPDATE @tbl SET order_id = @order_id2 WHERE id = @object_id" & vbCrLf & _
                "		UPDATE @tbl SET order_id = @order_id WHERE id = @object_id2" & vbCrLf & _
                "   END" & vbCrLf & _
                "   FETCH NEXT FROM CUR2 INTO  @object_id2" & vbCrLf & _
                "END" & vbCrLf & _
                "CLOSE CUR2" & vbCrLf & _
                "DEALLOCATE CUR2" & vbCrLf & _
                "FETCH NEXT FROM CUR INTO @order_id, @object_id" & vbCrLf & _
                "END" & vbCrLf & _
                "CLOSE CUR" & vbCrLf & _
                "DEALLOCATE CUR" & vbCrLf & _
                "END" & vbCrLf & _
                "" & vbCrLf & _
                "" & vbCrLf & _
                "" & vbCrLf & _
                "" & vbCrLf & _
                "/* reordena para os que têm tanto pk como fk estejam na ordem correcta (5001->15000)*/" & vbCrLf & _
                "SET @end = 0" & vbCrLf & _
                "WHILE @end = 0 BEGIN" & vbCrLf & _
                "   SET @end = 1" & vbCrLf & _
                "DECLARE CUR CURSOR LOCAL FOR" & vbCrLf & _
                "SELECT order_id, id FROM @tbl WHERE order_id BETWEEN 5001 AND 15000" & vbCrLf & _
                "OPEN CUR" & vbCrLf & _
                "FETCH NEXT FROM CUR INTO @order_id, @object_id" & vbCrLf & _
                "WHILE @@FETCH_STATUS = 0 BEGIN" & vbCrLf & _
                "   DECLARE CUR2 CURSOR LOCAL FOR" & vbCrLf & _
                "   SELECT  rkeyid FROM sysforeignkeys WHERE fkeyid = @object_id and rkeyid <> @object_id and rkeyid IN (select id from @tbl where order_id  BETWEEN 5001 AND 15000)" & vbCrLf & _
                "   OPEN CUR2" & vbCrLf & _
                "   FETCH NEXT FROM CUR2 INTO  @object_id2" & vbCrLf & _
                "   WHILE @@FETCH_STATUS = 0 BEGIN" & vbCrLf & _
                "" & vbCrLf & _
                "	IF EXISTS(SELECT TOP 1 1 FROM sysforeignkeys WHERE fkeyid = @object_id2 and rkeyid = @object_id) BEGIN" & vbCrLf & _
                "		SET @order_id2 = (SELECT order_id FROM @tbl WHERE id = @object_id2)" & vbCrLf & _
                "		IF @order_id <> @order_id2 BEGIN" & vbCrLf & _
                "			SET @end = 0" & vbCrLf & _
                "			IF @order_id > @order_id2" & vbCrLf & _
                "				UPDATE @tbl SET order_id = @order_id WHERE id = @object_id2" & vbCrLf & _
                "			ELSE" & vbCrLf & _
                "				UPDATE @tbl SET order_id = @order_id2 WHERE id = @object_id" & vbCrLf & _
                "		END" & vbCrLf & _
                "	END " & vbCrLf & _
                "" & vbCrLf & _
                "	IF EXISTS(SELECT TOP 1 1 FROM @tbl WHERE id = @object_id2 AND order_id > 5001 and order_id < 15000 and order_id > @order_id) BEGIN" & vbCrLf & _
                "		SET @order_id2 = (SELECT order_id FROM @tbl WHERE id = @object_id2)" & vbCrLf & _
                "		SET @end = 0" & vbCrLf & _
                "		UPDATE @tbl SET order_id = @order_id2 WHERE id = @object_id" & vbCrLf & _
                "		UPDATE @tbl SET order_id = @order_id WHERE id = @object_id2" & vbCrLf & _
                "   END" & vbCrLf & _
                "   FETCH NEXT FROM CUR2 INTO  @object_id2" & vbCrLf & _
                "END" & vbCrLf & _
                "CLOSE CUR2" & vbCrLf & _
                "DEALLOCATE CUR2" & vbCrLf & _
                "FETCH NEXT FROM CUR INTO @order_id, @object_id" & vbCrLf & _
                "END" & vbCrLf & _
                "CLOSE CUR" & vbCrLf & _
                "DEALLOCATE CUR" & vbCrLf & _
                "END" & vbCrLf & _
                "SET NOCOUNT OFF" & vbCrLf & _
                "" & vbCrLf & _
                "SELECT t.*,st.name as 'name_type', sc.name as 'name_column', colorder, t.id, tc.CONSTRAINT_TYPE FROM @tbl t INNER JOIN syscolumns sc ON t.id = sc.id INNER JOIN systypes st ON sc.xtype = st.xtype AND sc.xusertype = st.xusertype LEFT OUTER JOIN INFORMATION_SCHEMA.CONSTRAINT_COLUMN_USAGE ccu ON sc.name = ccu.COLUMN_NAME AND OBJECT_NAME(sc.id) = ccu.TABLE_NAME LEFT OUTER JOIN INFORMATION_SCHEMA.TABLE_CONSTRAINTS tc ON tc.CONSTRAINT_NAME = ccu.CONSTRAINT_NAME AND tc.TABLE_NAME = ccu.TABLE_NAME ORDER BY order_id ASC, t.name ASC,sc.colorder" & vbCrLf & _
                "" & vbCrLf & _
                ""
    End Function
    ''' <summary>
    ''' Puts the ID of each Info.Table in chkTable into the XML list and returns the ordered-table
    ''' batch. The order of chkTable does not matter, since the SQL does the ordering. Any failure,
    ''' such as an element that is not an Info.Table, shows the message and returns an empty string,
    ''' which callers must treat as no query.
    ''' </summary>
    Public Shared Function SortTableSequence(ByVal chkTable As ArrayList) As String
        ' xItems collects one entry per table, and its ToString output is the XML embedded in the
        ' batch. OPENXML there reads the id attribute of every /items/item element with
        ' attribute-centric mapping (flag 1) and converts it to int. Elements outside that path
        ' add no ids, and with no ids the batch returns before its final SELECT.
        Dim xItems As New General.XMLItemList
        ' The Try spans both the loop and the call to GetOrderedTables. An exception thrown while
        ' building the XML or the batch text therefore ends in the message box below rather than
        ' reaching the caller.
        Try
            ' Counting from 1 and indexing with i - 1 visits each element once, in list order.
            ' With an empty list the loop body never runs, and a batch is still built from an
            ' empty item list.
            For i As Integer = 1 To chkTable.Count
                ' CType throws InvalidCastException when the element is some other type. A Nothing
                ' element converts to Nothing, and the ID access on the next line then throws
                ' NullReferenceException. Both exceptions are caught below.
                Dim tbl As Info.Table = CType(chkTable(i - 1), Info.Table)
                ' Each ID goes in as its ToString text. A table listed twice adds its id twice,
                ' which leaves the result unchanged because @tbl_selected is read only through the
                ' NOT IN test that deletes unselected rows.
                xItems.AddItem(tbl.ID.ToString)
            Next
            ' The batch then retags bands: 50000 tables referenced by other 50000 tables become
            ' 40000, and 50000 tables referenced by 100000 tables become 99999. Next, 40000 tables
            ' referencing a 0 table become 5000, and 40000 tables referencing a 5000 table and
            ' referenced by another 40000 table become 15000. Cursors spread each band into
            ' distinct values, so three tables at 0 become 1, 2, 3 and three at 40000 become
            ' 39999, 39998, 39997. Loops over 1–5000 and 5001–15000 repeat until a pass changes
            ' nothing, giving mutually referencing tables the larger rank and swapping a table
            ' with a higher-ranked table it references.
            Return GetOrderedTables(xItems.ToString)
        Catch ex As Exception
            ' MessageBox.Show blocks until the user closes it, so this method must run where a
            ' window can be shown. Only the exception's message text is displayed, not its type or
            ' stack trace.
            MessageBox.Show(ex.Message)
        End Try
        ' Reached only after a caught exception, since the Try block returns on success. An empty
        ' string here means no batch was built, and the message box has already told the user why.
        Return ""
    End Function
End Class
End Namespace
