Imports System.IO
Imports System.Text
Imports System.Text.RegularExpressions
Imports System.Xml.Linq
Imports Xunit

''' <summary>
''' Each job of the settings file, run through the program on the stand-in.
''' </summary>
Public Class JobTests
    ''' <summary>
    ''' Writes a script for the stand-in; the database takes the name given.
    ''' </summary>
    Private Shared Function Script(ByVal database As String, ByVal sql As String) As String
        ' Each call gets its own random folder, and the file is named after the database, since
        ' the server takes the database name from that file name.
        Dim folder As String = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())
        Directory.CreateDirectory(folder)
        File.WriteAllText(Path.Combine(folder, database & ".sql"), sql)
        Return Path.Combine(folder, database & ".sql")
    End Function

    ''' <summary>
    ''' Runs the program on the settings and returns the script it wrote, with LF line ends.
    ''' </summary>
    Private Shared Function Dump(ByVal settings As SettingsFile, ByVal name As String) As String
        ' Start waits for the program to exit, so the script is complete when it is read; the
        ' run's output and boxes are dropped here.
        ProgramRun.Start(settings.Save())
        ' Removing CR lets the assertions match vbLf whatever line ends the program writes.
        Return File.ReadAllText(Path.Combine(settings.Folder, name)).Replace(vbCr, "")
    End Function

    ''' <summary>
    ''' This element is shared by several tests. Employees has a foreign key from ManagerId back to
    ''' its own Id, so the first test can check that the dump drops the key and adds it again.
    ''' </summary>
    Private Shared ReadOnly Employees As XElement = SettingsFile.Item("table", "dbo.Employees", "Id", "Name", "ManagerId")

    <Fact>
    Public Sub OneFileHoldsTheSelectedTablesAndViews()
        Using server As New StandIn(StandIn.Shop)
            ' A TsqlName of Nothing writes an empty tsql element, so no custom query is dumped;
            ' the view is given in its bracketed form.
            Dim text As String = Dump(New SettingsFile With {.Server = server.Server, .TsqlName = Nothing, .Tables = {
                SettingsFile.Item("table", "dbo.Customers", "Id", "Name"), Employees},
                .Views = {SettingsFile.Item("view", "[dbo].[CustomerOrders]", "Customer", "Total")}}, "Shop.sql")
            ' A byte order mark may lead the file, so it is trimmed before checking for the
            ' opening comment block.
            Assert.StartsWith("/*", text.TrimStart(ChrW(&HFEFF)))
            Assert.Contains("Database : `Shop`", text)
            ' Customers runs with IDENTITY_INSERT ON around its rows and lists its columns even
            ' though insert_column is false, because SQL Server needs an explicit column list for
            ' an identity insert; GO comes before OFF.
            Assert.Contains("SET IDENTITY_INSERT dbo.Customers ON" & vbLf & "INSERT dbo.Customers (Id, Name) VALUES (1, N'Ana Lima')" & vbLf &
                            "INSERT dbo.Customers (Id, Name) VALUES (2, N'Sean O''Brien')" & vbLf & "GO" & vbLf & "SET IDENTITY_INSERT dbo.Customers OFF", text)
            ' The self-referencing key is dropped before the inserts and recreated after GO, so
            ' row 2 can point at row 1 whatever the order of the rows.
            Assert.Matches("ALTER TABLE dbo.Employees DROP CONSTRAINT FK_Employees_ManagerId\s+INSERT dbo.Employees VALUES \(1, N'Rita Boss', NULL\)\s+" &
                           "INSERT dbo.Employees VALUES \(2, N'Paulo Clerk', 1\)\s+GO\s+ALTER TABLE dbo.Employees ADD CONSTRAINT \[FK_Employees_ManagerId\] " &
                           "FOREIGN KEY \(\s+\[ManagerId\] \) REFERENCES \[dbo\]\.\[Employees\] \(\s+\[Id\] \)", text)
            Assert.Contains("INSERT dbo.CustomerOrders VALUES (N'Ana Lima', 99.9)", text)
            ' There is one GO per selected item, and three items are selected: Customers,
            ' Employees and CustomerOrders.
            Assert.Equal(3, Regex.Matches(text, "^GO$", RegexOptions.Multiline).Count)
            ' CustomerOrders is removed first, so only rows of the unselected Orders table could
            ' match.
            Assert.DoesNotContain("Orders VALUES", text.Replace("CustomerOrders", ""))
        End Using
    End Sub

    <Fact>
    Public Sub InsertColumnNamesTheColumnsOfEveryInsert()
        Using server As New StandIn(StandIn.Shop)
            ' insert_column adds the column list to Employees, which the first test dumps without
            ' one.
            Dim text As String = Dump(New SettingsFile With {.Server = server.Server, .Tables = {Employees}, .Options = "insert_column=""true"""}, "Shop.sql")
            Assert.Contains("INSERT dbo.Employees (Id, Name, ManagerId) VALUES (1, N'Rita Boss', NULL)", text)
        End Using
    End Sub

    <Fact>
    Public Sub UpdateIfExistsUpdatesTablesWithAPrimaryKeyButNeverTheKey()
        ' Stock has a primary key Id that is not its first column, and Notes has no key, so the
        ' two tables take different paths under update_if_exists.
        Using server As New StandIn(Script("Store", "CREATE TABLE Stock (Code nvarchar(10), Id int PRIMARY KEY, [Unit Price] decimal(10,2));" &
                                                    "CREATE TABLE Notes (Body nvarchar(10)); INSERT INTO Stock VALUES ('A', 1, 2.5); INSERT INTO Notes VALUES ('hi');"))
            Dim text As String = Dump(New SettingsFile With {.Server = server.Server, .Database = "Store", .Options = "update_if_exists=""true""",
                .Tables = {SettingsFile.Item("table", "Stock", "Id", "Unit Price"), SettingsFile.Item("table", "Notes", "Body")}}, "Store.sql")
            ' The key goes only in the WHERE clause, so SET updates just [Unit Price], while the
            ' INSERT in the ELSE branch carries both columns.
            Assert.Contains("IF EXISTS ( SELECT TOP 1 1 FROM dbo.Stock WHERE Id = 1) " & vbLf & vbTab & "UPDATE dbo.Stock SET [Unit Price] = 2.5 WHERE Id = 1 " & vbLf &
                            "ELSE" & vbLf & vbTab & "INSERT dbo.Stock (Id, [Unit Price]) VALUES (1, 2.5)", text)
            ' Notes has no primary key, so it gets a plain INSERT under its table header comment.
            Assert.Contains("-- `dbo.Notes`" & vbLf & "INSERT dbo.Notes VALUES (N'hi')", text)
        End Using
    End Sub

    <Fact>
    Public Sub OneFilePerTableReplacesEachTablesFile()
        ' The spaced table name checks that per-table file names use the bracketed form of the
        ' name.
        Using server As New StandIn(Script("Depot", "CREATE TABLE [Order Lines] (LineNo int PRIMARY KEY, Item nvarchar(30));" &
                                                    "INSERT INTO [Order Lines] VALUES (1, 'Bolt'); INSERT INTO [Order Lines] VALUES (2, 'Nut');"))
            Dim settings As New SettingsFile With {.Server = server.Server, .Database = "Depot", .Options = "one_file_per_table=""true""",
                .Tables = {SettingsFile.Item("table", "dbo.Order Lines", "LineNo", "Item")}, .TsqlName = "Bolts", .Tsql = "SELECT Item FROM [Order Lines] WHERE LineNo = 1"}
            ' The first dump leaves a file in place, so the second run must replace it rather than
            ' append, which keeps the count below at two rows.
            Dump(settings, "Depot.dbo.[Order Lines].sql")
            Dim text As String = Dump(settings, "Depot.dbo.[Order Lines].sql")
            Assert.Contains("Table : 'Order Lines'", text)
            Assert.Equal(2, Regex.Matches(text, "INSERT dbo.\[Order Lines\] VALUES").Count)
            ' The custom query gets its own file named database dot query name, and its text value
            ' appears without the N prefix that table rows carry.
            Assert.Equal(1, Regex.Matches(File.ReadAllText(Path.Combine(settings.Folder, "Depot.Bolts.sql")), "INSERT \[Bolts\] VALUES \('Bolt'\)").Count)
            ' With one file per table, no combined database file is written.
            Assert.False(File.Exists(Path.Combine(settings.Folder, "Depot.sql")))
        End Using
    End Sub

    <Fact>
    Public Sub MaxFilesizeSplitsTheScriptIntoParts()
        ' The recursive CTE inserts 3000 rows, each with a 500-character body (250 zero bytes in
        ' hex, with 00 turned into xx). That is about 1.5 million characters of body text, so a
        ' limit of 1 must split the script.
        Using server As New StandIn(Script("Bulk", "CREATE TABLE Big (Id int PRIMARY KEY, Body nvarchar(500)); WITH RECURSIVE n(i) AS " &
                                                   "(SELECT 1 UNION ALL SELECT i + 1 FROM n WHERE i < 3000) INSERT INTO Big SELECT i, replace(hex(zeroblob(250)), '00', 'xx') FROM n;"))
            ' Each part must end up between 1 and 1024000 bytes, the bound checked below.
            Dim settings As New SettingsFile With {.Server = server.Server, .Database = "Bulk", .Options = "max_filesize=""1""", .Tables = {SettingsFile.Item("table", "Big", "Id", "Body")}}
            Dump(settings, "Bulk.sql")
            ' Running twice checks that the second run's parts replace the first's, since the
            ' total must still be 3000 inserts.
            Dump(settings, "Bulk.sql")
            Dim parts As String() = Directory.GetFiles(settings.Folder, "Bulk*.sql")
            ' The first part is named after the database with the suffix .01.
            Assert.Contains(Path.Combine(settings.Folder, "Bulk.01.sql"), parts)
            Assert.All(parts, Sub(part) Assert.InRange(New FileInfo(part).Length, 1, 1024000))
            ' Counted over all the parts, each row appears exactly once.
            Assert.Equal(3000, parts.Sum(Function(part) Regex.Matches(File.ReadAllText(part), "INSERT dbo.Big").Count))
        End Using
    End Sub

    <Fact>
    Public Sub SortTablesPutsAReferencedTableFirst()
        ' Alpha references Zulu but is listed first in the settings, so only sort_tables can put
        ' Zulu ahead of it.
        Using server As New StandIn(Script("Chain", "CREATE TABLE Zulu (Id int PRIMARY KEY); CREATE TABLE Alpha (Id int PRIMARY KEY, ZuluId int REFERENCES Zulu(Id));" &
                                                    "INSERT INTO Zulu VALUES (7); INSERT INTO Alpha VALUES (1, 7);"))
            Dim text As String = Dump(New SettingsFile With {.Server = server.Server, .Database = "Chain", .Options = "sort_tables=""true""",
                .Tables = {SettingsFile.Item("table", "Alpha", "Id", "ZuluId"), SettingsFile.Item("table", "Zulu", "Id")}}, "Chain.sql")
            Assert.Matches("(?s)INSERT dbo.Zulu VALUES \(7\).*INSERT dbo.Alpha VALUES \(1, 7\)", text)
        End Using
    End Sub

    <Fact>
    Public Sub AFailingQueryIsReportedAndTheRunGoesOn()
        Using server As New StandIn(StandIn.Shop)
            ' A valid table is paired with a query on a table that does not exist, and the failing
            ' query must not stop the table dump.
            Dim settings As New SettingsFile With {.Server = server.Server, .Tables = {Employees}, .TsqlName = "Broken", .Tsql = "SELECT * FROM Nowhere"}
            Dim run As ProgramRun = ProgramRun.Start(settings.Save())
            Assert.Contains("Your T-SQL command has given an error", run.Output)
            Assert.Contains("End Processing", run.Output)
            ' The error is also shown in at least one message box, which ProgramRun closes by
            ' pressing Return.
            Assert.NotEmpty(run.Boxes)
            Assert.Contains("INSERT dbo.Employees VALUES (2, N'Paulo Clerk', 1)", File.ReadAllText(Path.Combine(settings.Folder, "Shop.sql")))
        End Using
    End Sub

    <Fact>
    Public Sub OutputNamesAndEncodesTheScript()
        Using server As New StandIn(Script("Names", "CREATE TABLE People (Name varchar(20)); INSERT INTO People VALUES ('José');"))
            ' Predefined 4 takes the encoding from Custom. Checking for no 0xC3 byte rules out
            ' UTF-8, where é begins with that byte.
            Dim settings As New SettingsFile With {.Server = server.Server, .Database = "Names", .SetOutputFile = True, .OutputFile = "backup",
                .Predefined = 4, .Custom = "iso-8859-1", .Tables = {SettingsFile.Item("table", "People", "Name")}}
            Dump(settings, "backup.sql")
            Dim bytes As Byte() = File.ReadAllBytes(Path.Combine(settings.Folder, "backup.sql"))
            Assert.Contains("'José'", Encoding.GetEncoding("iso-8859-1").GetString(bytes))
            Assert.DoesNotContain(CByte(&HC3), bytes)
            ' The same settings are saved again, now with Predefined 1, which writes UTF-16
            ' little-endian with the byte order mark FF FE.
            settings.Predefined = 1
            Dump(settings, "backup.sql")
            bytes = File.ReadAllBytes(Path.Combine(settings.Folder, "backup.sql"))
            Assert.Equal({CByte(&HFF), CByte(&HFE)}, bytes.Take(2))
            Assert.Contains("'José'", Encoding.Unicode.GetString(bytes))
        End Using
    End Sub

    <Fact>
    Public Sub MistakesInTheSettingsStopTheRun()
        Using server As New StandIn(StandIn.Shop)
            ' With an empty folder, Save creates no directory, and the program stops before
            ' processing after showing exactly one box.
            Dim noFolder As ProgramRun = ProgramRun.Start(New SettingsFile With {.Server = server.Server, .Folder = ""}.Save())
            Assert.DoesNotContain("Start Processing", noFolder.Output)
            Assert.Single(noFolder.Boxes)
            Dim noDatabase As ProgramRun = ProgramRun.Start(New SettingsFile With {.Server = server.Server, .Database = ""}.Save())
            Assert.Contains("You must set a database before proceed.", noDatabase.Output)
            ' An unknown method ends the run before any connection attempt.
            Dim badMethod As ProgramRun = ProgramRun.Start(New SettingsFile With {.Server = server.Server, .AuthMethod = "Basic"}.Save())
            Assert.Contains("Invalid Authentication Method", badMethod.Output)
            Assert.DoesNotContain("Attempt to connect", badMethod.Output)
            ' Credentials encrypted with a key other than the program's also stop the run before
            ' any connection attempt.
            Dim otherKey As ProgramRun = ProgramRun.Start(New SettingsFile With {.Server = server.Server, .EncryptionKey = "another key"}.Save())
            Assert.DoesNotContain("Attempt to connect", otherKey.Output)
        End Using
    End Sub

    <Fact>
    Public Sub WindowsAuthenticationReportsTheConnectionError()
        Using server As New StandIn(StandIn.Shop)
            ' Windows Authentication against this server fails, and the error must reach both the
            ' console and a message box.
            Dim run As ProgramRun = ProgramRun.Start(New SettingsFile With {.Server = server.Server, .AuthMethod = "Windows Authentication"}.Save())
            Assert.Contains("Error trying connect to database", run.Output)
            Assert.NotEmpty(run.Boxes)
        End Using
    End Sub

End Class
