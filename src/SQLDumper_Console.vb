' Reads an XML settings file named on the command line, connects to a SQL Server database, and
' writes the data of the selected tables and views, plus one free T-SQL query, to .sql script
' files as INSERT statements. Main joins the arguments into a path and calls LoadSettings.
' LoadSettings calls TryConnect, which loads table and view metadata into the module lists htable
' and hViews, and then marks the chosen objects; btn_execute_Click then runs SQLDump. SQLDump
' orders the tables, counts rows for progress and prepares the output file. It passes each table
' to InsertTable and Exec_InsertInto, then the query to InsertSQL and Exec_InsertIntoSQLFree. All
' state lives in module fields set by LoadSettings, so settings must be loaded before any dump
' step, and most errors are reported through ErrorMessage rather than thrown.
Imports System.IO
Imports System.Text
Imports System.Windows.Forms
Imports System.Xml
Imports SQLDumperConsole.Dumper.Database
Imports SQLDumperConsole.Dumper.Types
Imports SQLDumperConsole.Dumper.FileSystem
Imports SQLDumperConsole.Dumper.Info
Imports SQLDumperConsole.Dumper.General

Module SQLDumper_Console

    Const URL_CHECK_UPDATES As String = "http://www.bririvo.example/files/sqldumper_version.txt"
    Const URL_SQLDUMPER As String = "http://www.bririvo.example/"

    ''' <summary>
    ''' Views found by LoadViews, one Table per view with its columns; FindViewInfo searches it by
    ''' name and LoadSettings sets Checked on the views listed in the settings.
    ''' </summary>
    Dim hViews As New ArrayList
    ''' <summary>
    ''' Tables found by LoadTables. SQLDump receives this same list object from getInfoTable, so
    ''' QuickSort reorders it in place; FindTableInfo and CalculateMaxRows also read it.
    ''' </summary>
    Dim htable As New ArrayList

    ''' <summary>
    ''' Main connection opened by TryConnect. Metadata queries and the per-table SELECT run on it;
    ''' helpers that need another query while a reader is open create their own connections from its
    ''' ConnectionString.
    ''' </summary>
    Dim DB_Connection As DBConnection

    ''' <summary>
    ''' Every output file gets this extension, passed separately to WriteToFile and appended to
    ''' every name that is deleted before a run.
    ''' </summary>
    Const FILE_EXTENSION As String = ".sql"
    ''' <summary>
    ''' Batch separator written after every flushed block of rows and at the end of each table or
    ''' query.
    ''' </summary>
    Const REGISTER_SEPARATOR_SQLSERVER As String = "GO" + ControlChars.NewLine
    ''' <summary>
    ''' Rows buffered in memory before they are written out together with a batch separator and a
    ''' console progress line.
    ''' </summary>
    Const LIMIT_REFRESH As Integer = 1000

    'Limit the number of table that DB can contains before warning the user 
    Const RECOMMENDED_DB_SIZE_WARNING As Long = 250

    'Encryption Key
    Const ENC_KEY As String = "ENCRYPTION_KEY_PLACEHOLDER"

    Private g_msg_count As Long

    ''' <summary>
    ''' Set in LoadSettings from the auth_method text; TryConnect builds a user/password connection
    ''' string for SQLServer and an integrated-security one otherwise.
    ''' </summary>
    Private cmb_auth_method As AuthenticationMethod
    Private txt_datasource As String
    ''' <summary>
    ''' Filled by LoadSettings after decryption and used only for SQL Server authentication.
    ''' </summary>
    Private txt_user As String
    Private txt_password As String
    ''' <summary>
    ''' Database to open; trimmed on load and cleared when connecting fails. TryConnect rejects an
    ''' empty value only after the connection has opened.
    ''' </summary>
    Private txtDBName As String

    ''' <summary>
    ''' Output folder; SQLDump adds a trailing backslash when it is missing, and btn_execute_Click
    ''' stops when it is empty.
    ''' </summary>
    Private txt_output_dir As String
    ''' <summary>
    ''' Name given to the free query's results: it becomes the INSERT target [name] and the file
    ''' suffix in base.name.sql.
    ''' </summary>
    Private txt_tblname_query As String = String.Empty 'Define the output filename
    ''' <summary>
    ''' Free T-SQL query from the settings; when it is not blank, its result rows are dumped after
    ''' the tables and views.
    ''' </summary>
    Private txt_tsql As String = String.Empty
    ''' <summary>
    ''' Kept as text; LoadSettings stores it normalized through CInt, and btn_execute_Click converts
    ''' it with CLng into FileSystem.MAX_FILE_SIZE.
    ''' </summary>
    Private txt_max_filesize As String

    ''' <summary>
    ''' When True, the output base name is txt_outputfiles; otherwise it is the database name
    ''' returned by getDBName.
    ''' </summary>
    Private chk_define_output As Boolean

    'Print results into os file
    Private txt_outputfiles As String

    'Insert records by table
    Private chk_by_table As Boolean
    'Insert Create Script
    Private chk_create_script As Boolean
    'Insert database sort or sourcecode
    Private chkSortTables As Boolean
    'Insert specifying the columns
    Private chk_complete_insert As Boolean
    'Insert only the inserts that don't exist
    Private chk_update As Boolean

    ''' <summary>
    ''' Progress counters: prgBar_Maximum is the row total from CalculateMaxRows, prgBar counts rows
    ''' written so far, and lbl_percent is the text form of their ratio.
    ''' </summary>
    Private prgBar_Maximum As Long
    Private prgBar As Long
    Private lbl_percent As String

    'Define the custom encoding for the File that will be printed by SQLDumper
    Private txtEncoding As String
    ''' <summary>
    ''' Predefined encoding read from the settings as an integer; GetCurrentEncoding maps it, and
    ''' only the Other case uses txtEncoding.
    ''' </summary>
    Private cmbEncoding As EncodingTypes

    Sub Main(ByVal sArgs() As String)

        Dim inputFilepath As String = String.Empty

        ' All arguments are joined with single spaces, so a path containing spaces that the shell
        ' split into several arguments is rebuilt; the trailing space is trimmed before use.
        For i As Integer = 0 To sArgs.Length - 1
            inputFilepath &= sArgs(i) & " "
        Next

        If Not inputFilepath.Equals(String.Empty) Then
            ' LoadSettings connects and marks the selected objects. The dump runs afterwards even
            ' if loading stopped early, and btn_execute_Click then applies its own checks.
            LoadSettings(inputFilepath.Trim)
            btn_execute_Click()
        Else
            Console.WriteLine("Filepath not defined")
        End If

        Console.WriteLine("Press any key to end program.")
        ' Keeps the console window open until input arrives.
        Console.Read()
    End Sub

    Public Function TryConnect() As Boolean
        Dim connstring As String = ""

        DisplayInfo("Attempt to connect to database", False, True)

        Try
            DB_Connection = New DBConnection

            ' SQL Server authentication puts the decrypted user and password into the string; any
            ' other method uses integrated security (SSPI).
            If cmb_auth_method = AuthenticationMethod.SQLServer Then
                connstring = "Server=" + txt_datasource.Trim + ";Persist Security Info=False;User ID=" + _
                                    txt_user.Trim + ";Password=" + _
                                    txt_password.Trim + ";"
            Else
                connstring = "Server=" + txt_datasource.Trim() + ";Persist Security Info=False;Integrated Security=SSPI;"
            End If
            ' The catalog goes last for either method; txtDBName is not trimmed here because
            ' LoadSettings already trimmed it.
            connstring &= "Initial Catalog=" + txtDBName + ";"

            DB_Connection.Provider = Dumper.Types.Providers.SQLClient
            DB_Connection.Open(connstring)

            ' A non-Nothing ExceptionMessage after Open is rethrown, so a failed open follows the
            ' same path as any other error: it is reported and False is returned.
            If Not DB_Connection.ExceptionMessage Is Nothing Then
                Throw New Exception(DB_Connection.ExceptionMessage)
            End If

            ' This check comes after opening, so the server was reachable but no catalog was
            ' chosen; returning False makes LoadSettings abort.
            If txtDBName.Equals(String.Empty) Then
                ErrorMessage("", "You must set a database before proceed.")
                Return False
            End If

            ' Metadata must be loaded before LoadSettings marks tables and views, because marking
            ' searches htable and hViews.
            FillTablesViewsTab()

            DisplayInfo("Successful connection to database", False, True)

        Catch ex As Exception
            ErrorMessage(ex.Message, "Error trying connect to database")
            Return False
        End Try

        Return True
    End Function

    ''' <summary>
    ''' Writes one console line; with info True it appends " ...", so DisplayInfo("Dumping", True)
    ''' prints "Dumping ...". The Refresh argument has no effect on output.
    ''' </summary>
    Public Sub DisplayInfo(ByVal strText As String, Optional ByVal info As Boolean = False, Optional ByVal Refresh As Boolean = False)
        If info Then
            strText &= " ..."
        End If

        Console.WriteLine(strText)
    End Sub

    ''' <summary>
    ''' Both lists are rebuilt from scratch, replacing any earlier contents; tables load first, then
    ''' views.
    ''' </summary>
    Private Sub FillTablesViewsTab()
        'fill the _table object
        LoadTables()

        'fill the _view object
        LoadViews()
    End Sub

    ''' <summary>
    ''' Turns the flat metadata result, one row per column of each table, into Table objects in
    ''' htable. Rows for one table must arrive consecutively: a new Table starts whenever the name
    ''' differs from the previous row, and a row repeating the previous row's column is skipped.
    ''' Example: rows (A,id), (A,id), (A,name), (B,id) give A with id and name, then B with id.
    ''' </summary>
    Public Sub LoadTables()
        Dim i_col_name As String
        Dim DB_Command As DBCommand
        Dim DB_Reader As DBReader
        Dim current_tbl_bkp As String 'TBALE_NAME
        Dim current_col_bkp As String 'COLUMN_NAME
        Dim current_tbl As String

        Dim tmpTable As Table = Nothing

        current_col_bkp = ""
        current_tbl_bkp = ""

        Try
            ' A fresh list on each call, so a reconnect never keeps tables from an earlier load.
            htable = New ArrayList

            ' DBQuerys.GetAllTables picks its SQL from the server version; the fields read below
            ' (name, name_column, id, owner, order_id, colorder, name_type, CONSTRAINT_TYPE,
            ' isIdentity) are those its query returns.
            DB_Command = DB_Connection.CreateCommand(DBQuerys.GetAllTables(DB_Connection.ServerVersion))

            DB_Reader = DB_Command.ExecuteReader()
            While DB_Reader.Read()
                ' A failing row is reported and skipped without stopping the read. The
                ' previous-row markers are updated only after success, so the next row is compared
                ' with the last good one.
                Try
                    current_tbl = CStr(DB_Reader.Item("name"))
                    i_col_name = CStr(DB_Reader.Item("name_column"))

                    If current_tbl <> current_tbl_bkp Then

                        ' First row of a new table: the Table is built from id, owner, name and
                        ' order_id (order_id later drives QuickSort), and this row's column is
                        ' added to it.
                        tmpTable = New Table( _
                                                    Utils.FormatInt(DB_Reader.Item("id"), 0), _
                                                    Utils.FormatString(DB_Reader.Item("owner"), ""), _
                                                    Utils.FormatString(DB_Reader.Item("name"), ""), _
                                                    Utils.FormatInt(DB_Reader.Item("order_id"), 0))

                        tmpTable.AddColumn( _
                            i_col_name, _
                            CInt(DB_Reader.Item("colorder")), _
                            CStr(DB_Reader.Item("name_type")), _
                            Utils.FormatString(DB_Reader.Item("CONSTRAINT_TYPE"), ""), _
                            CBool(DB_Reader.Item("isIdentity")))

                        htable.Add(tmpTable)

                    ElseIf i_col_name <> current_col_bkp Then

                        ' Same table, new column: appended to the Table created for an earlier
                        ' row, which tmpTable still refers to.
                        tmpTable.AddColumn( _
                                    i_col_name, _
                                    CInt(DB_Reader.Item("colorder")), _
                                    CStr(DB_Reader.Item("name_type")), _
                                    Utils.FormatString(DB_Reader.Item("CONSTRAINT_TYPE"), ""), _
                                    CBool(DB_Reader.Item("isIdentity")))

                    End If

                    current_col_bkp = i_col_name
                    current_tbl_bkp = current_tbl
                Catch ex As Exception
                    ErrorMessage(ex.Message, _
                        "An error occurred while trying to insert table information into memory.")
                End Try

                System.Windows.Forms.Application.DoEvents()
            End While
            ' The reader is closed before returning because later metadata and dump queries reuse
            ' DB_Connection.
            DB_Reader.Close()
            DB_Command.Dispose()
        Catch ex As Exception
            ErrorMessage(ex.Message, _
                "An error occurred while trying to load the tables from database.")
        End Try
    End Sub

    ''' <summary>
    ''' Applies the same grouping rules as LoadTables to the view metadata query and stores the
    ''' result in hViews. View columns carry the same fields, so views are dumped by the same
    ''' Table-based code.
    ''' </summary>
    Public Sub LoadViews()
        Dim i_col_name As String
        Dim DB_Command As DBCommand
        Dim DB_Reader As DBReader
        Dim current_tbl_bkp As String
        Dim current_col_bkp As String
        Dim current_tbl As String

        Dim tmpTable As Table = Nothing

        current_col_bkp = ""
        current_tbl_bkp = ""

        Try
            hViews = New ArrayList

            DB_Command = DB_Connection.CreateCommand(DBQuerys.GetViews(DB_Connection.ServerVersion))

            DB_Reader = DB_Command.ExecuteReader()
            While DB_Reader.Read()
                Try
                    current_tbl = CStr(DB_Reader.Item("name"))
                    i_col_name = CStr(DB_Reader.Item("name_column"))

                    If current_tbl <> current_tbl_bkp Then

                        tmpTable = New Table( _
                                                    Utils.FormatInt(DB_Reader.Item("id"), 0), _
                                                    Utils.FormatString(DB_Reader.Item("owner"), ""), _
                                                    Utils.FormatString(DB_Reader.Item("name"), ""), _
                                                    Utils.FormatInt(DB_Reader.Item("order_id"), 0))

                        tmpTable.AddColumn( _
                            i_col_name, _
                            CInt(DB_Reader.Item("colorder")), _
                            CStr(DB_Reader.Item("name_type")), _
                            Utils.FormatString(DB_Reader.Item("CONSTRAINT_TYPE"), ""), _
                            CBool(DB_Reader.Item("isIdentity")))

                        hViews.Add(tmpTable)

                    ElseIf i_col_name <> current_col_bkp Then

                        tmpTable.AddColumn( _
                                    i_col_name, _
                                    CInt(DB_Reader.Item("colorder")), _
                                    CStr(DB_Reader.Item("name_type")), _
                                    Utils.FormatString(DB_Reader.Item("CONSTRAINT_TYPE"), ""), _
                                    CBool(DB_Reader.Item("isIdentity")))

                    End If

                    current_col_bkp = i_col_name
                    current_tbl_bkp = current_tbl
                Catch ex As Exception
                    ErrorMessage(ex.Message, _
                        "An error occurred while trying to insert views information into memory.")
                End Try

                System.Windows.Forms.Application.DoEvents()
            End While
            DB_Reader.Close()
            DB_Command.Dispose()
        Catch ex As Exception
            ErrorMessage(ex.Message, _
                "An error occurred while trying to load views information from database.")
        End Try

    End Sub

    Private Sub btn_execute_Click()

        Try
            ' VB treats a Nothing string as equal to "", so a folder that was never loaded also
            ' stops the run here.
            If txt_output_dir = "" Then
                MessageBox.Show("Folder not defined!", My.Application.Info.Title, MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                Exit Sub
            End If

            ' Stops only when no table or view metadata was loaded and the free query lacks either
            ' its name or its text. Example: 0 tables, 0 views, a name set but a blank query stops
            ' the run; if any table was loaded the run continues even when none is checked.
            If htable.Count = 0 And hViews.Count = 0 And (txt_tblname_query.Length = 0 Or txt_tsql.Trim.Length = 0) Then
                MessageBox.Show("You must select at least one item to be dumped.", My.Application.Info.Title, MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                Exit Sub
            End If

            ' CLng throws on a non-numeric size, and the Catch below reports it before anything is
            ' dumped. FileCount restarts at 0 for the run.
            FileSystem.MAX_FILE_SIZE = CLng(txt_max_filesize)
            FileSystem.FileCount = 0

            If SQLDump() = -1 Then
                MessageBox.Show("SQL Dumper don't finalize execution with success.", My.Application.Info.Title)
            End If

        Catch ex As Exception
            ErrorMessage(ex.Message, "An error occurred while trying to execute the program.")
        End Try

    End Sub

    ''' <summary>
    ''' Drives one dump run. Returns 0 on success, -10 when an exception escapes, and -123 when
    ''' sorting fails and the user declines to continue unsorted. Tables are ordered and rows
    ''' counted before any file is written; then tables, views and finally the free query are
    ''' written in that order.
    ''' </summary>
    Public Function SQLDump() As Integer
        Dim dumpTables As ArrayList
        Dim dumpViews As ArrayList
        Dim strDBName As String

        Dim i_file_count As Integer
        Dim vFound As Boolean

        Dim filename As String
        Dim tmpFilename As String

        Dim TmpTable As Table
        Try
            'get the database name
            strDBName = getDBName()

            'Init Object
            DisplayInfo("Start Processing", True, False)
            ' getInfoTable and getInfoViews return the module lists themselves, so reordering
            ' dumpTables also reorders htable until SortingTables assigns a new list.
            dumpTables = getInfoTable()
            dumpViews = getInfoViews()

            'Sort tables' hash
            QuickSort(dumpTables)

            tmpFilename = txt_output_dir

            ' Folder and base name are joined by plain concatenation, so the separator is added
            ' here. Example: folder C:\out with database Sales gives C:\out\Sales, and single-file
            ' output then goes to C:\out\Sales.sql.
            If Not tmpFilename.EndsWith("\") Then tmpFilename &= "\"
            ' Counts the rows of every checked table and view and of the free query; IncPrgBar
            ' measures progress against this total.
            DefineMaxValue()

            ' The encoding is set on FileSystem before the first WriteToFile, so every file of the
            ' run uses it. An unknown custom encoding name makes GetEncoding throw, which ends the
            ' run with -10.
            FileSystem.m_encodingType = GetCurrentEncoding()

            'If define a foucs file or set the default file 
            If chk_define_output Then
                filename = txt_outputfiles
            Else
                filename = strDBName
            End If
            ' This base path has no extension; WriteToFile receives FILE_EXTENSION separately, and
            ' per-table files append "." and the table's BigName to it.
            filename = tmpFilename & filename

            'If insert in one file
            If Not chk_by_table Then

                'delete the file
                Try
                    ' Clears output from an earlier run: first the base file, then the numbered
                    ' files base.<Zero10(1)>.sql, base.<Zero10(2)>.sql and so on until the first
                    ' missing number. Exceptions are swallowed so that a file that cannot be
                    ' deleted does not stop the dump.
                    File.Delete(filename & FILE_EXTENSION)

                    'delete all files incremently
                    vFound = True
                    While vFound
                        ' i_file_count starts at 0, so the first number checked is 1; the first
                        ' gap ends the loop, and files numbered after it are left in place.
                        i_file_count += 1
                        If File.Exists(filename & "." & Utils.Zero10(i_file_count) & FILE_EXTENSION) Then
                            File.Delete(filename & "." & Utils.Zero10(i_file_count) & FILE_EXTENSION)
                        Else
                            vFound = False
                        End If
                    End While
                Catch ex As Exception
                End Try

                'WRITE TO FILE
                FileSystem.WriteToFile(filename, getHeader("") & Environment.NewLine & Environment.NewLine, FILE_EXTENSION)
            End If

            DisplayInfo("Dumping", True, False)

            'Sort or not sort tables
            If chkSortTables And dumpTables.Count > 1 Then

                ' Dependency sorting runs only when requested and with at least two tables. Above
                ' RECOMMENDED_DB_SIZE_WARNING tables the user is asked first; answering No keeps
                ' the OrderId order from QuickSort without failing.
                If dumpTables.Count > RECOMMENDED_DB_SIZE_WARNING Then

                    If MessageBox.Show( _
                        "You want to dump " & dumpTables.Count & " tables." & Environment.NewLine & _
                        "Sorting many tables could be harder. Do you want sorting tables anyway?", _
                        My.Application.Info.Title, _
                        MessageBoxButtons.YesNo) = DialogResult.Yes Then

                        ' SortingTables replaces dumpTables through its ByRef parameter; a False
                        ' result means the user chose not to continue unsorted.
                        If Not SortingTables(dumpTables) Then
                            Return -123
                        End If
                    End If
                Else
                    If Not SortingTables(dumpTables) Then
                        Return -123
                    End If
                End If
            End If

            DisplayInfo("Dumping Tables", True, False)
            ' Every table is passed on, checked or not, and InsertTable returns at once for
            ' unchecked ones; i_file_count is reused here only as a loop counter.
            For i_file_count = 1 To dumpTables.Count
                TmpTable = DirectCast(dumpTables.Item(i_file_count - 1), Table)

                InsertTable(TmpTable, filename)

                System.Windows.Forms.Application.DoEvents()
            Next

            DisplayInfo("Dumping Views", True, False)
            ' Views take the same InsertTable path as tables, after all tables are written.
            For i_file_count = 1 To dumpViews.Count
                TmpTable = DirectCast(dumpViews.Item(i_file_count - 1), Table)

                InsertTable(TmpTable, filename)

                System.Windows.Forms.Application.DoEvents()
            Next

            'Insert T-SQL Query
            DisplayInfo("Dumping T-SQL Query", True, False)
            ' The free query is dumped only when its text is not blank, although its heading is
            ' printed either way.
            If txt_tsql.Trim.Length > 0 Then
                InsertSQL(filename)
            End If

            DisplayInfo("End Processing", True, False)

            ' Sets the counter to its maximum and restores the plain console title, since
            ' IncPrgBar never shows more than 99 %.
            completePrgBar()

        Catch ex As Exception
            ErrorMessage(ex.Message, "An error occurred while trying to execute SQL Dumper.")
            Return -10
        End Try
        Return 0
    End Function

    ''' <summary>
    ''' Reorders the tables by the sequence returned from DBQuerys.SortTableSequence, read as rows
    ''' of name and id. Each original Table then replaces its placeholder at the same position, and
    ''' tables the query did not return are put at the front. Example: a query order of B, A for
    ''' tables A, B, C gives C, B, A.
    ''' </summary>
    Public Function SortingTables(ByRef chkTable As ArrayList) As Boolean
        Dim DB_Reader As DBReader
        Dim DB_Command As DBCommand
        Dim sortedTables As New ArrayList
        Dim count As Integer
        Dim current_tbl_bkp As String = ""
        Dim idx As Integer
        Dim tbl_name As String
        Dim tmpTable As New Table

        Try
            DB_Command = DB_Connection.CreateCommand(DBQuerys.SortTableSequence(chkTable))

            DisplayInfo("Sorting Tables", True, True)
            Try

                DB_Reader = DB_Command.ExecuteReader()

                While DB_Reader.Read()
                    tbl_name = CStr(DB_Reader.Item("name"))

                    ' A table can come back on several consecutive rows; only the first row of
                    ' such a run creates a placeholder Table holding id and name.
                    If tbl_name <> current_tbl_bkp Then
                        tmpTable = New Table( _
                                                    Utils.FormatInt(DB_Reader.Item("id"), 0), _
                                                    Utils.FormatString(DB_Reader.Item("name"), ""))

                        sortedTables.Add(tmpTable)
                    End If

                    System.Windows.Forms.Application.DoEvents()

                    current_tbl_bkp = tbl_name
                End While

                For count = 1 To chkTable.Count
                    tmpTable = DirectCast(chkTable.Item(count - 1), Table)

                    ' FindTableIndex returns a 1-based position, or 0 when the name is absent,
                    ' because a VB function that never executes Return yields its type's default
                    ' value.
                    idx = FindTableIndex(sortedTables, tmpTable.Name)

                    If idx = 0 Then
                        sortedTables.Insert(0, tmpTable)
                    Else
                        ' The full Table replaces the placeholder, so the Checked flags and
                        ' columns set by LoadSettings survive the reorder.
                        sortedTables.Item(idx - 1) = tmpTable
                    End If
                Next

                ' Because the parameter is ByRef, the caller's variable now refers to the new
                ' list; htable itself keeps its earlier order.
                chkTable = sortedTables

            Catch ex As Exception

                ' Any failure while reading offers to continue unsorted. Yes returns True with the
                ' list unchanged, since the assignment above was not reached; No returns False and
                ' SQLDump stops with -123.
                Return MessageBox.Show("Sorting tables was taking to long. Do you want to continue without sorting?", My.Application.Info.Title, MessageBoxButtons.YesNo) = DialogResult.Yes
            End Try

            Try
                ' The reader and command are released only after a successful read; errors here
                ' are ignored and True is still returned.
                DB_Reader.Close()
                DB_Command.Dispose()
                Return True
            Catch ex As Exception
            End Try
        Catch ex As Exception
            ErrorMessage(ex.Message, _
                "An error occurred while attempting to sort the tables to execute the SQL Dumper.")
        End Try

        Return True

    End Function

    ''' <summary>
    ''' Prepares the destination for one checked table, then writes its rows through
    ''' Exec_InsertInto. In per-table mode the file base.BigName.sql is started fresh with a header
    ''' naming the table; in single-file mode only a "-- `BigName`" marker line is appended to the
    ''' shared file.
    ''' </summary>
    Private Sub InsertTable(ByVal ti As Table, ByVal filename As String)

        Dim strContraints As String
        Dim vFound As Boolean = False

        Dim i_file_count As Integer
        Dim tmpfilename As String

        Dim name As String
        Try
            If Not ti.Checked Then Exit Sub

            ' This name must match the one Exec_InsertInto builds from the same base and BigName,
            ' since both write to the same file.
            tmpfilename = filename & "." & ti.BigName
            name = Chars.FilterTblNameType(ti.Owner, ti.Name, False)
            DisplayInfo("[" & name & "]", False, False)

            If chk_by_table Then
                'Delete First File
                Try
                    ' Old per-table output and its numbered files are deleted the same way SQLDump
                    ' clears the single file.
                    File.Delete(tmpfilename & FILE_EXTENSION)

                    vFound = True
                    i_file_count = 0
                    While vFound
                        i_file_count += 1
                        If File.Exists(tmpfilename & "." & Utils.Zero10(i_file_count) & FILE_EXTENSION) Then
                            File.Delete(tmpfilename & "." & Utils.Zero10(i_file_count) & FILE_EXTENSION)
                        Else
                            vFound = False
                        End If
                    End While

                    ' FileCount is shared FileSystem state; it is zeroed before each table's first
                    ' write, as btn_execute_Click does once per run.
                    FileSystem.FileCount = 0

                    FileSystem.WriteToFile(tmpfilename, getHeader(ti.Name) & Environment.NewLine, FILE_EXTENSION)
                Catch ex As Exception
                    ' A failure while clearing files or writing the header is ignored, and the
                    ' rows are still written.
                    vFound = False
                End Try
            Else
                'WRITE TO FILE
                FileSystem.WriteToFile(filename, Environment.NewLine & "-- `" & ti.BigName & "`" & Environment.NewLine, FILE_EXTENSION)
            End If

            If chk_create_script Then
                strContraints = ""

                If chk_by_table Then
                    FileSystem.WriteToFile(tmpfilename, strContraints, FILE_EXTENSION)
                Else
                    FileSystem.WriteToFile(filename, strContraints, FILE_EXTENSION)
                End If

            End If

            ' The base filename is passed, not tmpfilename, because Exec_InsertInto builds the
            ' per-table name itself.
            Exec_InsertInto(ti, filename)

        Catch ex As Exception
            ErrorMessage(ex.Message, _
                "An error occurred while attempting to dump a table.")
        End Try
    End Sub

    ''' <summary>
    ''' Mirrors InsertTable for the free query, using txt_tblname_query in place of the table's
    ''' BigName for the file suffix, the marker line and the header.
    ''' </summary>
    Private Sub InsertSQL(ByVal filename As String)

        Dim strContraints As String
        Dim vFound As Boolean = False

        Dim i_file_count As Integer
        Dim tmpfilename As String

        Dim name As String
        Try

            tmpfilename = filename & "." & txt_tblname_query
            name = txt_tblname_query
            DisplayInfo("[" & name & "]", False, False)

            If chk_by_table Then
                'Delete First File
                Try
                    File.Delete(tmpfilename & FILE_EXTENSION)

                    vFound = True
                    i_file_count = 0
                    While vFound
                        i_file_count += 1
                        If File.Exists(tmpfilename & "." & Utils.Zero10(i_file_count) & FILE_EXTENSION) Then
                            File.Delete(tmpfilename & "." & Utils.Zero10(i_file_count) & FILE_EXTENSION)
                        Else
                            vFound = False
                        End If
                    End While

                    FileSystem.FileCount = 0

                    ' The header names the query by txt_tblname_query rather than by a table.
                    FileSystem.WriteToFile(tmpfilename, getHeader(name) & Environment.NewLine, FILE_EXTENSION)
                Catch ex As Exception
                    vFound = False
                End Try
            Else
                'WRITE TO FILE
                FileSystem.WriteToFile(filename, Environment.NewLine & "-- `" & name & "`" & Environment.NewLine, FILE_EXTENSION)
            End If

            If chk_create_script Then
                strContraints = ""

                If chk_by_table Then
                    FileSystem.WriteToFile(tmpfilename, strContraints, FILE_EXTENSION)
                Else
                    FileSystem.WriteToFile(filename, strContraints, FILE_EXTENSION)
                End If

            End If

            ' Rows come from running txt_tsql as written; Exec_InsertIntoSQLFree builds the same
            ' per-query file name from the base passed here.
            Exec_InsertIntoSQLFree(filename)

        Catch ex As Exception
            ErrorMessage(ex.Message, _
                "An error occurred while attempting to dump a table.")
        End Try

    End Sub

    ''' <summary>
    ''' Reads the checked columns of one table and appends an INSERT per row. With update_if_exists
    ''' and a primary key, each row becomes an IF EXISTS…UPDATE…ELSE INSERT block. Rows are buffered
    ''' and flushed every LIMIT_REFRESH rows with a GO separator. Identity insert is turned on and
    ''' self-referencing foreign keys are dropped before the rows, then restored afterwards.
    ''' </summary>
    Private Sub Exec_InsertInto(ByVal ti As Table, ByVal filename As String)
        Dim filter_cols As String = ""
        Dim columns As Column
        Dim DB_Command As DBCommand
        Dim DB_Reader As DBReader = Nothing
        Dim vColumnValue As String = ""
        Dim Constraints As String

        Dim TmpPrevContraints As String
        Dim TmpNextContraints As String
        Dim HasContraints As Boolean
        Dim HasRecords As Boolean
        Dim PartialColumns As Boolean

        Dim isIdentity As Boolean
        Dim msgCount As Long

        Dim PK_Where_Clause As String
        Dim Where_Clause As String

        Dim HasPK As Boolean = False

        Dim insert_str As String
        Dim p_data_box As New StringBuilder
        Dim p_data As StringBuilder
        Dim p_update_cols As StringBuilder
        Dim p_cols_str As String
        Dim p_uptcols_str As String

        Dim tmpfilename As String

        Dim update_part As String
        Dim Insert_Command As String

        Dim colcount As Integer
        Dim current_type As String

        filter_cols = ""
        PK_Where_Clause = ""
        Where_Clause = ""
        TmpPrevContraints = ""
        TmpNextContraints = ""
        PartialColumns = False

        HasPK = False
        update_part = ""
        Insert_Command = ""

        Try
            'an insert process has been started
            tmpfilename = filename & "." & ti.BigName

            ' " WHERE " is 7 characters long. Each checked primary-key column adds "col = #col#
            ' AND ", where #col# is a placeholder replaced in each row by that row's value.
            PK_Where_Clause = " WHERE "

            'If it is inserting by name of column.
            insert_str = "INSERT " & ti.BigName & " "

            'find identity columns
            For i As Integer = 1 To ti.Columns.Count
                columns = DirectCast(ti.Columns.Item(i - 1), Column)

                If columns.Checked Then
                    'If the column it's been selected to insert his info.
                    If Chars.HasSpecialChars(columns.Name) Then
                        filter_cols &= "[" & columns.Name & "], "
                    Else
                        filter_cols &= columns.Name & ", "
                    End If

                    ' Only checked primary-key columns enter the WHERE template, so an unchecked
                    ' key column is left out of the match.
                    If columns.ConstraintType = COLUMN_CONSTRAINT_TYPE.PRIMARY_KEY Then

                        If Chars.HasSpecialChars(columns.Name) Then
                            PK_Where_Clause = PK_Where_Clause & "[" + columns.Name + "] = #" + columns.Name + "# AND "
                        Else
                            PK_Where_Clause = PK_Where_Clause & columns.Name + " = #" + columns.Name + "# AND "
                        End If
                    End If
                Else
                    ' Any unchecked column forces an explicit column list in the INSERT.
                    PartialColumns = True
                End If
            Next

            ' Drops the trailing ", ": checked columns Id and Name give "Id, Name". With no
            ' checked column, the SELECT falls back to "*".
            If filter_cols.Length >= 2 Then
                filter_cols = filter_cols.Substring(0, filter_cols.Length - 2)
            Else
                filter_cols = "*"
            End If

            'Preparing query to execute Insert if it not exists 
            If PK_Where_Clause.Length > 7 Then
                ' A length above 7 means at least one key term was added, and the last 5
                ' characters " AND " are cut: " WHERE Id = #Id# AND " becomes " WHERE Id = #Id#".
                ' The three ## markers in update_part are filled for each row.
                PK_Where_Clause = PK_Where_Clause.Substring(0, PK_Where_Clause.Length - 5)
                HasPK = True

                'Define placeholder even if update is not check
                update_part = "IF EXISTS ( SELECT TOP 1 1 FROM " & ti.BigName & "##WHERE_CLAUSE##) " & Environment.NewLine & _
                                "##UPDATE_CLAUSE## " & Environment.NewLine & _
                                "ELSE" & Environment.NewLine & "##INSERT_CLAUSE##"
            End If

            'Define command with table name
            DB_Command = DB_Connection.CreateCommand("SELECT " & filter_cols & _
                                                            " FROM " & ti.BigName)

            ' This reader stays open on DB_Connection until the end of the method; lookups made
            ' while it is open, as in GetOwnConstraintsString, run on connections of their own.
            DB_Reader = DB_Command.ExecuteReader()

            'If there is records on table
            If DB_Reader.HasRows Then
                'Is it identity table.
                isIdentity = ti.isIdentity

                'Init if Insert Ident
                If isIdentity Then
                    'WRITE TO FILE
                    If chk_by_table Then
                        ' Identity values are written explicitly, so IDENTITY_INSERT is turned on
                        ' before the first row and off after the last; both happen only when the
                        ' table has rows.
                        FileSystem.WriteToFile(tmpfilename, "SET IDENTITY_INSERT " & ti.BigName & " ON" & ControlChars.NewLine, FILE_EXTENSION)
                    Else
                        FileSystem.WriteToFile(filename, "SET IDENTITY_INSERT " & ti.BigName & " ON" & ControlChars.NewLine, FILE_EXTENSION)
                    End If
                End If

                ' Self-referencing foreign keys are dropped before the rows and re-added after
                ' them, so a row can point at a row that appears later in the file.
                HasContraints = GetOwnConstraintsString(ti, TmpPrevContraints, TmpNextContraints)

                'If it has contraints
                If HasContraints Then
                    'WRITE TO FILE
                    If chk_by_table Then
                        FileSystem.WriteToFile(tmpfilename, TmpPrevContraints, FILE_EXTENSION)
                    Else
                        FileSystem.WriteToFile(filename, TmpPrevContraints, FILE_EXTENSION)
                    End If
                End If

                ' HasRecords gates the closing statements, so ON pairs with OFF and each DROP
                ' pairs with its ADD.
                HasRecords = True

            End If

            'Add column names to "INSERT" clausule
            If (PartialColumns Or isIdentity Or chk_complete_insert) Then
                ' A column list is needed when some columns are skipped, for identity inserts, and
                ' when complete inserts are requested. isIdentity is set only when rows exist, and
                ' INSERTs are written only in that case.
                insert_str = insert_str & "(" & filter_cols & ") "
            End If

            'Iterate Records
            If DB_Reader.HasRows Then

                While DB_Reader.Read
                    'Prepare where clause
                    'Cleaning string
                    Where_Clause = PK_Where_Clause
                    ' Each row starts from fresh copies of the WHERE template and of update_part,
                    ' so placeholders replaced for one row do not carry over to the next.
                    Insert_Command = update_part
                    p_data = New StringBuilder
                    p_update_cols = New StringBuilder

                    For colcount = 1 To ti.Columns.Count
                        'For each column
                        columns = DirectCast(ti.Columns.Item(colcount - 1), Column)

                        If (columns.Checked) Then
                            'If the column it's been selected to insert his info.
                            current_type = DB_Reader.Item(columns.Name).GetType.ToString

                            ' The runtime type of the value is checked only for DBNull; otherwise
                            ' formatting follows the column's declared SQL type, and DBNull is
                            ' written as an unquoted NULL.
                            If Not current_type = "System.DBNull" Then
                                ' Examples: a numeric 3,5 under a comma-decimal culture becomes
                                ' 3.5; O'Brien becomes 'O''Brien', or N'O''Brien' for Unicode
                                ' columns. Types not listed are quoted, with doubled quotes, and
                                ' trimmed.
                                Select Case columns.Type
                                    Case Dumper.Types.SQL.sqlInt
                                        vColumnValue = CStr(DB_Reader.Item(columns.Name)).Replace(",", ".")
                                    Case Dumper.Types.SQL.sqlString
                                        vColumnValue = "'" & CStr(DB_Reader.Item(columns.Name)).Replace("'", "''") & "'"
                                    Case Dumper.Types.SQL.sqlStringUnicode
                                        vColumnValue = "N'" & CStr(DB_Reader.Item(columns.Name)).Replace("'", "''") & "'"
                                    Case Dumper.Types.SQL.sqlDateTime
                                        vColumnValue = "'" & Utils.Format_Date(CDate(DB_Reader.Item(columns.Name))) & "'"
                                    Case Dumper.Types.SQL.sqlBinary
                                        vColumnValue = Utils.BinaryToHex(CType(DB_Reader.Item(columns.Name), Byte()))
                                    Case Dumper.Types.SQL.sqlBoolean
                                        vColumnValue = Utils.FormatInt(DB_Reader.Item(columns.Name), 0).ToString
                                    Case Dumper.Types.SQL.sqlGUID
                                        vColumnValue = "'" & DirectCast(DB_Reader.Item(columns.Name), Guid).ToString & "'"
                                    Case Else
                                        vColumnValue = "'" & CStr(DB_Reader.Item(columns.Name)).Replace("'", "''").Trim & "'"
                                End Select
                            Else
                                vColumnValue = "NULL"
                            End If

                            p_data.Append(vColumnValue)

                            ' The separator test uses the position among all columns, not only the
                            ' checked ones, so when trailing columns are unchecked p_data ends
                            ' with ", ", which is removed after the loop.
                            If colcount < ti.Columns.Count Then
                                p_data.Append(", ")
                            End If

                            ' With a key and update_if_exists, key columns fill the WHERE
                            ' placeholders and every other checked column becomes a SET item.
                            If HasPK AndAlso chk_update Then
                                'Generate update command

                                If p_update_cols.Length = 0 Then
                                    p_update_cols.Append(ControlChars.Tab & "UPDATE " & ti.BigName & " SET ")
                                End If

                                If columns.ConstraintType = COLUMN_CONSTRAINT_TYPE.PRIMARY_KEY Then
                                    ' Replaces the placeholder with the formatted value: " WHERE
                                    ' Id = #Id#" becomes " WHERE Id = 5".
                                    Where_Clause = Where_Clause.Replace("#" & columns.Name & "#", vColumnValue)
                                Else
                                    p_update_cols.Append(If(Chars.HasSpecialChars(columns.Name), "[" & columns.Name & "]", columns.Name) & " = " & vColumnValue)

                                    If colcount < ti.Columns.Count Then
                                        p_update_cols.Append(", ")
                                    End If
                                End If
                            End If
                        End If
                    Next

                    ' Example for Id (key) = 5 and Name = Ann: p_cols_str becomes 5, 'Ann' and
                    ' p_uptcols_str becomes UPDATE t SET Name = 'Ann' once the trailing separators
                    ' are removed.
                    If p_data.ToString.Length >= 2 AndAlso p_data.ToString.Substring(p_data.ToString.Length - 2).Equals(", ") Then
                        p_cols_str = p_data.ToString.Substring(0, p_data.ToString.Length - 2)
                    Else
                        p_cols_str = p_data.ToString
                    End If

                    If p_update_cols.ToString.Length >= 2 AndAlso p_update_cols.ToString.Substring(p_update_cols.ToString.Length - 2).Equals(", ") Then
                        p_uptcols_str = p_update_cols.ToString.Substring(0, p_update_cols.ToString.Length - 2)
                    Else
                        p_uptcols_str = p_update_cols.ToString
                    End If

                    ' The assembled block reads IF EXISTS ( SELECT TOP 1 1 FROM t WHERE Id = 5),
                    ' then UPDATE t SET Name = 'Ann' WHERE Id = 5, then ELSE, then INSERT t VALUES
                    ' (5, 'Ann'), each on its own line. Without the option or a key, only the
                    ' INSERT line is written.
                    If HasPK AndAlso chk_update Then
                        p_uptcols_str = p_uptcols_str & Where_Clause

                        Insert_Command = Insert_Command.Replace("##WHERE_CLAUSE##", Where_Clause)
                        Insert_Command = Insert_Command.Replace("##UPDATE_CLAUSE##", p_uptcols_str)

                        Insert_Command = Insert_Command.Replace("##INSERT_CLAUSE##", _
                                            ControlChars.Tab & insert_str & _
                                                        "VALUES (" + p_cols_str + ")" & Environment.NewLine)

                        p_data_box.Append(Insert_Command)
                    Else
                        p_data_box.Append(insert_str)
                        p_data_box.Append("VALUES (" + p_cols_str + ")")
                        p_data_box.Append(Environment.NewLine)
                    End If

                    ' msgCount counts the rows processed before this one, so the flush happens
                    ' when it is a positive multiple of 1000. The 1001st, 2001st and later such
                    ' rows close a block, which is written with a GO separator before the buffer
                    ' starts over.
                    If msgCount Mod LIMIT_REFRESH = 0 And msgCount >= LIMIT_REFRESH Then
                        'Refresh console every 1000 rows
                        DisplayInfo(ti.BigName & " [" & msgCount & "]", False, False)

                        Constraints = ""

                        If msgCount >= LIMIT_REFRESH Then
                            Constraints = REGISTER_SEPARATOR_SQLSERVER
                        End If

                        'WRITE TO FILE
                        If chk_by_table Then
                            FileSystem.WriteToFile(tmpfilename, p_data_box.ToString() & Constraints, FILE_EXTENSION)
                        Else
                            FileSystem.WriteToFile(filename, p_data_box.ToString() & Constraints, FILE_EXTENSION)
                        End If

                        p_data_box = New StringBuilder
                    End If

                    ' One progress step per row, matching the per-row count from CalculateMaxRows.
                    IncPrgBar()

                    msgCount += 1
                    System.Windows.Forms.Application.DoEvents()
                End While

                ' Writes the rows left since the last flush; the GO below is written even when the
                ' table had no rows.
                DisplayInfo(ti.Name & " [" & msgCount & "]", False, False)

                'WRITE TO FILE
                If chk_by_table Then
                    FileSystem.WriteToFile(tmpfilename, p_data_box.ToString(), FILE_EXTENSION)
                Else
                    FileSystem.WriteToFile(filename, p_data_box.ToString(), FILE_EXTENSION)
                End If

                p_data_box = New StringBuilder
            End If

            If chk_by_table Then
                FileSystem.WriteToFile(tmpfilename, REGISTER_SEPARATOR_SQLSERVER, FILE_EXTENSION)
            Else
                FileSystem.WriteToFile(filename, REGISTER_SEPARATOR_SQLSERVER, FILE_EXTENSION)
            End If

            ' Restores the table in reverse order: foreign keys are re-added, then identity insert
            ' is switched off.
            If HasRecords Then

                If HasContraints Then
                    'WRITE TO FILE
                    If chk_by_table Then
                        FileSystem.WriteToFile(tmpfilename, TmpNextContraints, FILE_EXTENSION)
                    Else
                        FileSystem.WriteToFile(filename, TmpNextContraints, FILE_EXTENSION)
                    End If
                End If

                If isIdentity Then
                    'WRITE TO FILE
                    If chk_by_table Then
                        FileSystem.WriteToFile(tmpfilename, "SET IDENTITY_INSERT " & ti.BigName & " OFF" + ControlChars.NewLine + ControlChars.NewLine, FILE_EXTENSION)
                    Else
                        FileSystem.WriteToFile(filename, "SET IDENTITY_INSERT " & ti.BigName & " OFF" + ControlChars.NewLine + ControlChars.NewLine, FILE_EXTENSION)
                    End If
                End If

            End If

            DB_Reader.Close()
            DB_Command.Dispose()
        Catch ex As Exception
            ' Closed here too, or the next table's query fails on the shared connection.
            If Not IsNothing(DB_Reader) Then DB_Reader.Close()
            ErrorMessage(ex.Message, _
                "An error occurred while attempting to dump a table information.")

        End Try

    End Sub

    ''' <summary>
    ''' Runs the free T-SQL text and writes one INSERT [name] VALUES (...) per result row, with no
    ''' column list. Values are formatted by their runtime .NET type rather than by column metadata.
    ''' The same flush-every-1000-rows rule and trailing GO as in Exec_InsertInto apply.
    ''' </summary>
    Private Sub Exec_InsertIntoSQLFree(ByVal filename As String)

        Dim DB_Command As DBCommand
        Dim DB_Reader As DBReader

        Dim count As Integer
        Dim msgCount As Long

        Dim Constraints As String

        Dim tmpfilename As String

        Dim insert_str As String
        Dim p_data_box As New StringBuilder
        Dim p_data As StringBuilder

        Dim varFieldValue As String = ""
        Try
            'an insert process has been started
            tmpfilename = filename & "." & txt_tblname_query

            'If it is inserting by name of column.
            insert_str = "INSERT [" + txt_tblname_query + "] "

            DB_Command = DB_Connection.CreateCommand( _
                                txt_tsql.Trim)

            Try
                DB_Reader = DB_Command.ExecuteReader

            Catch ex As Exception
                ' A failing query is reported, and the method returns before anything, including
                ' the GO separator, is written for it.
                ErrorMessage(ex.Message, "Your T-SQL command has given an error")
                Exit Sub
            End Try

            'If there is records on table
            If DB_Reader.HasRows Then

                'Iterate Records
                While DB_Reader.Read

                    'Add to row values
                    p_data = New StringBuilder

                    For count = 0 To DB_Reader.FieldCount - 1

                        If Not (DB_Reader.Item(count).GetType.ToString = "System.DBNull") Then
                            Select Case DB_Reader.Item(count).GetType.ToString
                                ' Numeric types go through CStr with commas turned into dots;
                                ' strings are quoted with doubled quotes but without an N prefix;
                                ' byte arrays go through BinaryToHex. Example: an Int32 42 is
                                ' written as 42.
                                Case "System.Int16", "System.Int32", "System.Int64", "System.Double", "System.Decimal"
                                    varFieldValue = CStr(DB_Reader.Item(count)).Replace(",", ".")
                                Case "System.String"
                                    varFieldValue = "'" + CStr(DB_Reader.Item(count)).Replace("'", "''") + "'"
                                Case "System.DateTime"
                                    varFieldValue = "'" + Utils.Format_Date(CDate(DB_Reader.Item(count))) + "'"
                                Case "System.Byte[]"
                                    varFieldValue = Utils.BinaryToHex(CType(DB_Reader.Item(count), Byte()))
                                Case "System.Boolean"
                                    varFieldValue = Utils.FormatInt(DB_Reader.Item(count), 0).ToString
                                Case "System.Guid"
                                    varFieldValue = "'" + DirectCast(DB_Reader.Item(count), Guid).ToString + "'"
                                Case Else
                                    ' cast unknown data type to string
                                    varFieldValue = "'" & CStr(DB_Reader.Item(count)).Replace("'", "''").Trim & "'"
                            End Select
                        Else
                            varFieldValue = "NULL"
                        End If

                        p_data.Append(varFieldValue)

                        ' The test uses the field index over all fields, so no trailing separator
                        ' is left to strip.
                        If count < DB_Reader.FieldCount - 1 Then
                            p_data.Append(", ")

                        End If
                    Next

                    p_data_box.Append(insert_str)
                    p_data_box.Append("VALUES (" + p_data.ToString + ")")
                    p_data_box.Append(Environment.NewLine)

                    ' Same flush points as in Exec_InsertInto: after rows 1001, 2001 and so on.
                    If msgCount Mod LIMIT_REFRESH = 0 And msgCount >= LIMIT_REFRESH Then
                        'Refresh console every 1000 rows
                        DisplayInfo(txt_tblname_query & " [" & msgCount & "]", False, False)

                        Constraints = ""

                        If msgCount >= LIMIT_REFRESH Then
                            Constraints = REGISTER_SEPARATOR_SQLSERVER
                        End If

                        'WRITE TO FILE
                        If chk_by_table Then
                            FileSystem.WriteToFile(tmpfilename, p_data_box.ToString() & Constraints, FILE_EXTENSION)
                        Else
                            FileSystem.WriteToFile(filename, p_data_box.ToString() & Constraints, FILE_EXTENSION)
                        End If

                        p_data_box = New StringBuilder
                    End If

                    IncPrgBar()

                    msgCount += 1
                    System.Windows.Forms.Application.DoEvents()
                End While

                DisplayInfo(txt_tblname_query & " [" & msgCount & "]", False, False)

                'WRITE TO FILE
                If chk_by_table Then
                    FileSystem.WriteToFile(tmpfilename, p_data_box.ToString, FILE_EXTENSION)
                Else
                    FileSystem.WriteToFile(filename, p_data_box.ToString, FILE_EXTENSION)
                End If

                p_data_box = New StringBuilder
            End If

            ' The GO separator ends the query's output in both modes.
            If chk_by_table Then
                FileSystem.WriteToFile(tmpfilename, REGISTER_SEPARATOR_SQLSERVER, FILE_EXTENSION)
            Else
                FileSystem.WriteToFile(filename, REGISTER_SEPARATOR_SQLSERVER, FILE_EXTENSION)
            End If

            DB_Reader.Close()
            DB_Command.Dispose()
        Catch ex As Exception
            ErrorMessage(ex.Message, _
                "An error occurred while attempting to dump a table information.")

        End Try

    End Sub

    ''' <summary>
    ''' Reads the name column of the first row from DBQuerys.DBName(); returns an empty string when
    ''' there is no row or the query fails. getHeader calls it for every header it builds.
    ''' </summary>
    Public Function getDBName() As String
        Dim DB_Command As DBCommand
        Dim DB_Reader As DBReader
        Dim strDBName As String = ""

        Try
            'Init SQL
            DB_Command = DB_Connection.CreateCommand(DBQuerys.DBName())
            DB_Reader = DB_Command.ExecuteReader()

            If DB_Reader.HasRows Then
                DB_Reader.Read()

                strDBName = Utils.FormatString(DB_Reader.Item("name"), "")
            End If

            DB_Reader.Close()
            DB_Command.Dispose()

        Catch ex As Exception
            ErrorMessage(ex.Message, _
                "An error occurred while attempting to get database name from SQL Server.")
        End Try

        Return strDBName
    End Function

    Public Function getHeader(Optional ByVal tbl As String = "") As String
        Dim strHeader As String

        strHeader = "/*" + Environment.NewLine + ControlChars.Tab + My.Application.Info.Title + " - version " + Functions.Version() + Environment.NewLine + _
                ControlChars.Tab + My.Application.Info.CompanyName + Environment.NewLine + _
                        Environment.NewLine + _
                    ControlChars.Tab + "Database : `" + getDBName() + "` " + Environment.NewLine

        If tbl <> "" Then
            strHeader += ControlChars.Tab & "Table : '" & tbl & "'" & Environment.NewLine & _
                        Environment.NewLine
        End If

        strHeader += "*/"

        Return strHeader
    End Function

    ''' <summary>
    ''' Adds columns to a Table that has none, querying DBQuerys.Columns by the table's ID on a
    ''' temporary connection. Consecutive rows with the same colorder count as one column, so only
    ''' the first row for each position is kept.
    ''' </summary>
    Private Sub FillColumns(ByVal ti As Table)
        Dim DB_Command As DBCommand
        Dim DB_Reader As DBReader
        Dim tmpConnection As New DBConnection

        Try
            If ti.Columns.Count = 0 Then
                tmpConnection.Provider = DB_Connection.Provider
                tmpConnection.Open(DB_Connection.ConnectionString)

                DB_Command = tmpConnection.CreateCommand(DBQuerys.Columns(ti.ID))
                DB_Reader = DB_Command.ExecuteReader()

                Dim colcount As Integer = 0

                While DB_Reader.Read()
                    If Not colcount = CInt(DB_Reader.Item("colorder")) Then
                        ti.AddColumn( _
                                                CStr(DB_Reader.Item("name")), _
                                                CInt(DB_Reader.Item("colorder")), _
                                                CStr(DB_Reader.Item("name_type")), _
                                                Utils.FormatString(DB_Reader.Item("CONSTRAINT_TYPE"), ""), _
                                                CBool(DB_Reader.Item("isIdentity")))
                    End If

                    colcount = (CInt(DB_Reader.Item("colorder")))
                End While
                ' The temporary connection is closed once the columns are read; it is opened only
                ' when the table had no columns.
                DB_Reader.Close()
                DB_Command.Dispose()
                tmpConnection.CloseConnection()
            End If
        Catch ex As Exception
            ErrorMessage(ex.Message, _
                "An error occurred while attempting to get columns information from table.")
        End Try
    End Sub

    ''' <summary>
    ''' Linear search of hViews by Name alone, where the first match wins; when nothing matches a
    ''' new Table is returned, and LoadSettings checks ID &gt; 0 before using the result.
    ''' </summary>
    Private Function FindViewInfo(ByVal tableName As String) As Table
        Dim i As Integer

        Try

            For i = 1 To hViews.Count
                If DirectCast(hViews.Item(i - 1), Table).Name = tableName Then
                    Return DirectCast(hViews.Item(i - 1), Table)
                End If
            Next

        Catch ex As Exception
        End Try

        Return New Table

    End Function

    ''' <summary>
    ''' Same search as FindViewInfo, over htable.
    ''' </summary>
    Private Function FindTableInfo(ByVal tableName As String) As Table
        Dim i As Integer

        Try
            For i = 1 To htable.Count
                If DirectCast(htable.Item(i - 1), Table).Name = tableName Then
                    Return DirectCast(htable.Item(i - 1), Table)
                End If
            Next

        Catch ex As Exception
        End Try

        Return New Table
    End Function

    ''' <summary>
    ''' 1-based position of the first table in htable with this name, or 0 when absent, since the
    ''' function then ends without Return.
    ''' </summary>
    Private Function FindTableIndex(ByVal tableName As String) As Integer
        Dim i As Integer

        Try
            For i = 1 To htable.Count
                If DirectCast(htable.Item(i - 1), Table).Name = tableName Then
                    Return i
                End If
            Next

        Catch ex As Exception
        End Try

    End Function

    ''' <summary>
    ''' Same search over any list passed in; SortingTables relies on positions being 1-based and on
    ''' 0 meaning absent.
    ''' </summary>
    Private Function FindTableIndex(ByVal hash As ArrayList, ByVal tableName As String) As Integer
        Dim i As Integer

        Try
            For i = 1 To hash.Count
                If DirectCast(hash.Item(i - 1), Table).Name = tableName Then
                    Return i
                End If
            Next

        Catch ex As Exception
        End Try

    End Function

    ''' <summary>
    ''' Returns htable itself rather than a copy, so callers share and reorder the module list.
    ''' </summary>
    Private Function getInfoTable() As ArrayList
        Try

            Return htable
        Catch ex As Exception
        End Try

        Return New ArrayList
    End Function

    ''' <summary>
    ''' Returns hViews itself, so views are dumped in the order LoadViews read them.
    ''' </summary>
    Private Function getInfoViews() As ArrayList
        Try

            Return hViews
        Catch ex As Exception
            ErrorMessage(ex.Message, _
                "Occurred an error while trying to get views information")
        End Try

        Return New ArrayList
    End Function

    ''' <summary>
    ''' Appends to prev_str a DROP CONSTRAINT and to next_str an ADD CONSTRAINT for each
    ''' self-referencing foreign key of ti. Returns True if at least one key had both of its
    ''' columns resolved. The table is matched by name only, with quotes doubled.
    ''' </summary>
    Public Function GetOwnConstraintsString(ByVal ti As Table, ByRef prev_str As String, ByRef next_str As String) As Boolean
        Dim OConn As DBConnection
        Dim OCConn As DBConnection
        Dim RCConn As DBConnection

        Dim OCommand As DBCommand
        Dim OCCommand As DBCommand
        Dim RCCommand As DBCommand

        Dim OReader As DBReader
        Dim OCReader As DBReader
        Dim RCReader As DBReader

        Dim HasContraints As Boolean
        Dim GET_Constraint_Name As String
        Dim GET_Constraint_CReference As String
        Dim GET_Constraint_RReference As String

        Try
            HasContraints = False
            ' fkeyid = rkeyid selects foreign keys whose referenced table is the table itself. One
            ' row comes back per column pair, with fkey and rkey holding column ordinals.
            GET_Constraint_Name = " SELECT su.name as user_name, object_name(sfk.fkeyid) as tbl_name,sfk.*, so.name as fk_name " & _
                            " FROM sysforeignkeys sfk INNER JOIN sysobjects so  ON sfk.constid = so.id " & _
                            " INNER JOIN sysusers su ON so.uid = su.uid " & _
                            " WHERE sfk.fkeyid = sfk.rkeyid AND object_name(sfk.fkeyid) = '" + Replace(ti.Name, "'", "''") + "'"

            OConn = New DBConnection
            OConn.Provider = DB_Connection.Provider
            ' A separate connection is used because Exec_InsertInto still has its row reader open
            ' on DB_Connection. Each row below opens two more, one per lookup reader, because this
            ' outer reader stays open while they run.
            OConn.Open(DB_Connection.ConnectionString)

            OCommand = OConn.CreateCommand(GET_Constraint_Name)
            OReader = OCommand.ExecuteReader()
            While OReader.Read()

                ' Each ordinal is turned into a column name through syscolumns, using the numeric
                ' ids read from the outer row.
                GET_Constraint_CReference = "SELECT name FROM syscolumns WHERE id = " + Utils.FormatString(OReader.Item("fkeyid"), "") + " AND colorder = " + _
                                            Utils.FormatString(OReader.Item("fkey"), "")

                GET_Constraint_RReference = "SELECT name FROM syscolumns WHERE id = " + Utils.FormatString(OReader.Item("rkeyid"), "") + " AND colorder = " + _
                                            Utils.FormatString(OReader.Item("rkey"), "")

                'open second connection with database
                RCConn = New DBConnection
                RCConn.Provider = DB_Connection.Provider
                RCConn.Open(DB_Connection.ConnectionString)

                'Execute referenced column
                RCCommand = RCConn.CreateCommand(GET_Constraint_RReference)
                RCReader = RCCommand.ExecuteReader()

                'open second connection with database
                OCConn = New DBConnection
                OCConn.Provider = DB_Connection.Provider
                OCConn.Open(DB_Connection.ConnectionString)

                'Execute current column
                OCCommand = OCConn.CreateCommand(GET_Constraint_CReference)
                OCReader = OCCommand.ExecuteReader()

                ' Both column names must resolve, or the key is left out of both scripts. Example:
                ' key FK_Mgr on Emp(ManagerId) referencing Emp(Id) adds DROP CONSTRAINT FK_Mgr to
                ' prev_str and ADD CONSTRAINT [FK_Mgr] FOREIGN KEY ([ManagerId]) REFERENCES
                ' [owner].[Emp] ([Id]) to next_str.
                If OCReader.HasRows And RCReader.HasRows Then
                    OCReader.Read()
                    RCReader.Read()

                    prev_str &= "ALTER TABLE " + Chars.FilterTblName(Utils.FormatString(OReader.Item("user_name"), "") + "." + Utils.FormatString(OReader.Item("tbl_name"), ""), False) + " DROP CONSTRAINT " + Utils.FormatString(OReader.Item("fk_name"), "") + ControlChars.NewLine + ControlChars.NewLine

                    next_str &= ControlChars.NewLine + ControlChars.NewLine + _
                                                "ALTER TABLE " + Chars.FilterTblName(Utils.FormatString(OReader.Item("user_name"), "") + "." + Utils.FormatString(OReader.Item("tbl_name"), ""), False) + _
                                                    " ADD CONSTRAINT [" + Utils.FormatString(OReader.Item("fk_name"), "") + _
                                                        "] FOREIGN KEY (" & _
                                                            "   [" + Utils.FormatString(OCReader.Item("name"), "") + "] )" & _
                                                            " REFERENCES [" + Utils.FormatString(OReader.Item("user_name"), "") + _
                                                                "].[" + Utils.FormatString(OReader.Item("tbl_name"), "") + "] (" & _
                                                                    "    [" + Utils.FormatString(RCReader.Item("name"), "") + "] ) " & _
                                           ControlChars.NewLine + ControlChars.NewLine

                    HasContraints = True
                End If
                ' Both lookup connections are closed for each row, so every row opens and closes
                ' its own pair.
                RCReader.Close()
                OCReader.Close()
                RCConn.CloseConnection()
                OCConn.CloseConnection()
            End While
            OReader.Close()
            OConn.CloseConnection()

            Return HasContraints
        Catch ex As Exception
            ErrorMessage(ex.Message, _
                "Error trying to check contraints into the table.")
            ' On any error False is returned, so Exec_InsertInto writes neither script, even if
            ' text was already appended to the ByRef strings.
            Return False
        End Try
    End Function

    'Set to Zero Progress bar
    Public Sub RestartPrgbar()
        Try
            prgBar = 0
            lbl_percent = "0 %"
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Resets the counter and takes its maximum from CalculateMaxRows. It must run after tables and
    ''' views are marked and the free query is loaded, because only checked objects are counted.
    ''' </summary>
    Public Sub DefineMaxValue()
        Try

            RestartPrgbar()

            prgBar_Maximum = CalculateMaxRows()

            prgBar = 0
            lbl_percent = "0 %"
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Advances one row and shows the percentage in the console title, capped at 99 % until
    ''' completePrgBar runs. Examples: 250 of 1000 gives 25 %; 1 of 500 rounds to 0 and is raised to
    ''' 1 %; 1000 of 1000 gives 100, shown as 99 %. With a maximum of 0 the first branch is taken,
    ''' so no division by zero happens.
    ''' </summary>
    Public Sub IncPrgBar()
        Try
            Dim myCalc As Integer = CInt(prgBar + 1)

            ' More rows than were counted hold the bar at its maximum and leave the console title
            ' unchanged.
            If myCalc > prgBar_Maximum Then
                prgBar = prgBar_Maximum
                lbl_percent = "99 %"
                Exit Sub
            Else
                prgBar = myCalc
                myCalc = CInt(prgBar / prgBar_Maximum * 100)
                If myCalc >= 100 Then myCalc = 99
                If prgBar > 0 And myCalc = 0 Then myCalc = 1
                lbl_percent = myCalc.ToString() + " %"

                Console.Title = (myCalc.ToString & " % " & My.Application.Info.Title)

            End If
        Catch ex As Exception
            'Avoid progress bar error
        End Try
    End Sub

    Public Sub completePrgBar()
        Try
            prgBar = prgBar_Maximum
            lbl_percent = "100 %"

            ' Restores the plain title that IncPrgBar had prefixed with a percentage.
            Console.Title = My.Application.Info.Title
        Catch ex As Exception
        End Try
    End Sub

    'Sorting list
    Public Sub QuickSort(ByRef szArray As ArrayList, ByVal nLower As Integer, ByVal nUpper As Integer)
        Try
            DisplayInfo("Pre-processing tables", True, True)

            System.Windows.Forms.Application.DoEvents()

            ' Recursive quicksort over the inclusive index range nLower..nUpper.
            ' Functions.Partition returns the pivot's final index, and each side is sorted around
            ' it; a range of one item or none ends the recursion.
            If (nLower < nUpper) Then
                Dim p As Integer = Functions.Partition(szArray, nLower, nUpper)

                QuickSort(szArray, nLower, p - 1)
                QuickSort(szArray, p + 1, nUpper)
            End If
        Catch ex As Exception
            'Avoid ordenation error.
        End Try
    End Sub

    ''' <summary>
    ''' Orders tables by ascending OrderId in repeated passes. For each position i, the first later
    ''' item with a smaller OrderId is swapped into i, then the pass moves on to i+1; passes repeat
    ''' until one makes no swap. Example: OrderIds 3,1,2 become 1,3,2 and then 1,2,3 in the first
    ''' pass, and a second pass without swaps ends the loop.
    ''' </summary>
    Public Sub QuickSort(ByRef chkTable As ArrayList)
        Dim x As Long
        Try
            Dim i As Integer
            Dim j As Integer
            Dim t As Table
            Dim p As Table

            DisplayInfo("Pre-processing tables", True, True)
            While (True)
                For i = 1 To chkTable.Count
                    For j = i + 1 To chkTable.Count
                        t = DirectCast(chkTable.Item(j - 1), Table)
                        p = DirectCast(chkTable.Item(i - 1), Table)

                        If t.OrderId < p.OrderId Then
                            'only more count for change tables in hash
                            x += 1

                            chkTable.Item(i - 1) = t
                            chkTable.Item(j - 1) = p

                            Exit For

                        End If

                        System.Windows.Forms.Application.DoEvents()
                    Next
                    System.Windows.Forms.Application.DoEvents()
                Next

                'if no change is nedded then exit the loop
                If x = 0 Then
                    Exit While
                End If
                ' x counts the swaps of one pass and is reset before the next pass.
                x = 0

            End While

        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Totals COUNT(0) over every checked table and view, plus the free query, on one extra
    ''' connection, printing each count. Any failure returns 1, so after an error the progress
    ''' maximum is never 0.
    ''' </summary>
    Public Function CalculateMaxRows() As Integer
        Dim total_rows As Integer
        Dim OConn As DBConnection
        Dim OCommand As DBCommand
        Dim OReader As DBReader
        Dim strTmp As String

        Dim iMax As Integer
        Dim iFirst As Integer

        Dim tmpHTable As Table

        Try
            DisplayInfo("Counting total number of rows", True, True)
            OConn = New DBConnection
            OConn.Provider = DB_Connection.Provider
            OConn.Open(DB_Connection.ConnectionString)

            For Each tmpHTable In htable
                If tmpHTable.Checked Then
                    ' Unchecked objects are not counted, matching InsertTable, which skips them.
                    strTmp = "SELECT COUNT(0) FROM " + Chars.FilterTblName(tmpHTable.BigName, False)
                    OCommand = OConn.CreateCommand(strTmp)
                    OReader = OCommand.ExecuteReader()
                    OReader.Read()
                    DisplayInfo("Counting total number of rows [" & tmpHTable.Name & " = " & OReader.Item(0).ToString & "]", True, True)
                    total_rows += CInt(OReader.Item(0))
                    OReader.Close()
                End If

                System.Windows.Forms.Application.DoEvents()
            Next

            For Each tmpHTable In hViews
                If tmpHTable.Checked Then
                    strTmp = "SELECT COUNT(0) FROM " + Chars.FilterTblName(tmpHTable.BigName, False)
                    OCommand = OConn.CreateCommand(strTmp)
                    OReader = OCommand.ExecuteReader()
                    OReader.Read()
                    DisplayInfo("Counting total number of rows [" & tmpHTable.Name & " = " & OReader.Item(0).ToString & "]", True, True)
                    total_rows += CInt(OReader.Item(0))
                    OReader.Close()
                End If

                System.Windows.Forms.Application.DoEvents()
            Next

            If txt_tsql.Length > 0 Then
                'Find first select
                iFirst = InStr(txt_tsql.ToUpper(), "SELECT ")
                iMax = InStr(txt_tsql.ToUpper(), "FROM ")

                If iFirst > 0 And iMax > 0 Then

                    strTmp = Mid(txt_tsql, iFirst, 7) & " COUNT(0) " & Mid(txt_tsql, iMax)
                    OCommand = OConn.CreateCommand(strTmp)
                    OReader = OCommand.ExecuteReader()
                    OReader.Read()
                    DisplayInfo("Counting total number of rows [" & txt_tblname_query & " = " & OReader.Item(0).ToString & "]", True, True)
                    total_rows += CInt(OReader.Item(0))
                    OReader.Close()
                End If
            End If

            OConn.CloseConnection()

            DisplayInfo("", False, True)

            Return total_rows
        Catch ex As Exception
        End Try

        Return 1
    End Function

    ''' <summary>
    ''' Reads the XML settings: a root SQLDumper element with connection, data, options and output
    ''' sections, in that order. Connecting comes first because marking tables and views searches
    ''' the metadata loaded by TryConnect. Any exception is printed and ends loading, leaving the
    ''' remaining settings at their earlier values.
    ''' </summary>
    Public Sub LoadSettings(ByVal filepath As String)

        Dim objXml As XmlDocument
        Dim parentNode As XmlElement
        Dim subNode As XmlElement
        Dim subTable As XmlElement = Nothing

        Dim attr As XmlAttribute

        Dim node As XmlNode
        Dim TmpTable As Table
        Dim TmpCol As Column

        Dim tmpValue As String
        Dim key As Encryption64

        Dim canContinue As Boolean

        Try
            objXml = New XmlDocument
            objXml.Load(filepath)

            ' Nothing is read unless the root element is named SQLDumper.
            If Not IsNothing(objXml.Item("SQLDumper")) Then

                'Get the parent node
                parentNode = objXml.Item("SQLDumper")

                'Check that it contains child nodes
                If parentNode.HasChildNodes Then

                    'GET CONNECTION --------------------------------------------------------------------------------------------
                    subNode = parentNode.Item("connection")

                    If subNode.HasChildNodes Then
                        'get and set auth_method
                        tmpValue = LoadItemData(subNode, "auth_method")

                        ' Only these two exact strings are accepted; anything else throws and ends
                        ' loading before connecting.
                        If tmpValue.Equals("SQL Server Authentication") Then
                            cmb_auth_method = AuthenticationMethod.SQLServer
                        ElseIf tmpValue.Equals("Windows Authentication") Then
                            cmb_auth_method = AuthenticationMethod.Windows
                        Else
                            Throw New Exception("Invalid Authentication Method")
                        End If

                        'get and set server name
                        txt_datasource = LoadItemData(subNode, "server")

                        'get options to connect, database name frist
                        txtDBName = LoadItemData(subNode, "database").Trim()
                        ' Windows authentication needs no credentials. For SQL Server
                        ' authentication, login and password are stored Base64-encrypted and are
                        ' decrypted with ENC_KEY before TryConnect uses them.
                        If cmb_auth_method = AuthenticationMethod.Windows Then
                            canContinue = TryConnect()
                        Else
                            key = New Encryption64

                            'get and set login and ....
                            txt_user = key.DecryptFromBase64String(LoadItemData(subNode, "login"), ENC_KEY)
                            'get and set password
                            txt_password = key.DecryptFromBase64String(LoadItemData(subNode, "password"), ENC_KEY)

                            key = Nothing

                            canContinue = TryConnect()
                        End If
                    End If

                    ' canContinue stays False when the connection section has no children, so
                    ' loading also aborts in that case.
                    If Not canContinue Then

                        txtDBName = String.Empty

                        ErrorMessage("The process has been aborted", "")
                        Exit Sub
                    End If
                End If

                'GET DATA --------------------------------------------------------------------------------------------------
                subNode = parentNode.Item("data")

                If subNode.HasChildNodes Then

                    'TABLES------------------------------------------
                    If subNode.Item("tables").HasChildNodes Then
                        For Each node In subNode.Item("tables").ChildNodes
                            ' The object name comes from the element's first attribute, whatever
                            ' that attribute is called, and passes through Chars.FilterOwner
                            ' before it is matched by Name.
                            attr = node.Attributes(0)

                            TmpTable = FindTableInfo(Chars.FilterOwner(attr.Value))

                            ' Only a positive ID counts as found. All columns are then unchecked
                            ' and only those listed under columns are checked again, so a table
                            ' listed without columns ends with none checked.
                            If TmpTable.ID > 0 Then
                                TmpTable.Checked = True

                                'Set UnCheck all columns related to table
                                For Each TmpCol In TmpTable.Columns
                                    TmpCol.Checked = False
                                Next

                                'Find the columns inside the table and set tru the Checked flag
                                If Not IsNothing(node.Item("columns")) Then
                                    If node.Item("columns").HasChildNodes Then
                                        For Each subTable In node.Item("columns").ChildNodes
                                            TmpCol = TmpTable.FindColumn(subTable.InnerText)
                                            TmpCol.Checked = True
                                        Next
                                    End If
                                End If

                            End If

                        Next

                    End If

                    'VIEWS
                    If subNode.Item("views").HasChildNodes Then
                        ' Views follow the same marking rules as tables and are searched in
                        ' hViews.
                        For Each node In subNode.Item("views").ChildNodes
                            attr = node.Attributes(0)

                            TmpTable = FindViewInfo(Chars.FilterOwner(attr.Value))

                            If TmpTable.ID > 0 Then
                                TmpTable.Checked = True

                                'Set UnCheck all columns related to table
                                For Each TmpCol In TmpTable.Columns
                                    TmpCol.Checked = False
                                Next

                                'Find the columns inside the table and set tru the Checked flag
                                If Not IsNothing(node.Item("columns")) Then
                                    If node.Item("columns").HasChildNodes Then
                                        For Each subTable In node.Item("columns").ChildNodes
                                            TmpCol = TmpTable.FindColumn(subTable.InnerText)
                                            TmpCol.Checked = True
                                        Next
                                    End If
                                End If
                            End If
                        Next
                    End If

                    'TSQL
                    If subNode.Item("tsql").HasChildNodes Then
                        ' name sets the INSERT target and file suffix for the free query; query
                        ' holds its text.
                        txt_tblname_query = LoadItemData(subNode.Item("tsql"), "name")
                        txt_tsql = LoadItemData(subNode.Item("tsql"), "query")
                    End If
                End If

                'GET OPTIONS -----------------------------------------------------------------------------------------------
                subNode = parentNode.Item("options")

                ' Each option is an attribute of the options element; a value that CBool or CInt
                ' cannot convert throws and ends loading at that point.
                chk_by_table = CBool(LoadAttrValue(subNode, "one_file_per_table"))
                chk_complete_insert = CBool(LoadAttrValue(subNode, "insert_column"))
                chk_create_script = CBool(LoadAttrValue(subNode, "generate_script"))
                txt_max_filesize = CInt(LoadAttrValue(subNode, "max_filesize")).ToString()
                chk_update = CBool(LoadAttrValue(subNode, "update_if_exists"))
                chkSortTables = CBool(LoadAttrValue(subNode, "sort_tables"))

                'GET OUTPUT -------------------------------------------------------------------------------------------------
                subNode = parentNode.Item("output")

                ' setOutputFile chooses whether the file name below or the database name becomes
                ' the output base.
                chk_define_output = CBool(LoadAttrValue(subNode, "setOutputFile"))

                If subNode.HasChildNodes Then
                    txt_outputfiles = LoadItemData(subNode, "file")
                    txt_output_dir = LoadItemData(subNode, "folder")

                    ' Encoding settings come from the encoding child of output and are read only
                    ' when output has children.
                    subNode = subNode.Item("encoding")

                    'set custom encoding
                    txtEncoding = LoadAttrValue(subNode, "custom")
                    ' The predefined encoding is stored as the integer value of EncodingTypes;
                    ' custom is a name used only when that value is Other.
                    cmbEncoding = CType(CInt(LoadAttrValue(subNode, "predefined")), EncodingTypes)
                End If

            End If
        Catch ex As Exception
            ' Loading errors are only printed, not shown in a dialog, and Main still starts the
            ' dump afterwards.
            DisplayInfo(ex.Message, False, True)
        End Try

    End Sub

    ''' <summary>
    ''' Inner text of the named child element, or an empty string when the child is absent, so
    ''' missing optional settings read as empty.
    ''' </summary>
    Private Function LoadItemData(ByVal Obj As XmlElement, ByVal Elem As String) As String
        Try
            If Not IsNothing(Obj.Item(Elem)) Then
                Return Obj.Item(Elem).InnerText
            End If
        Catch ex As Exception
        End Try

        Return String.Empty
    End Function

    ''' <summary>
    ''' Returns the attribute value, an empty string when the attribute is absent, or Nothing when
    ''' reading fails, for example when elem itself is Nothing.
    ''' </summary>
    Private Function LoadAttrValue(ByVal elem As XmlElement, ByVal AttrName As String) As String
        Try
            If Not IsNothing(elem.Attributes(AttrName)) Then

                Return elem.Attributes(AttrName).Value
            Else
                Return ""
            End If
        Catch ex As Exception
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Maps the chosen EncodingTypes value to a .NET Encoding. Unlisted values, and Other with an
    ''' empty name, fall back to Encoding.Default; Other with a name goes through
    ''' Encoding.GetEncoding.
    ''' </summary>
    Private Function GetCurrentEncoding() As System.Text.Encoding
        'Define default data
        Dim varEncoding As System.Text.Encoding = System.Text.Encoding.Default

        Select Case cmbEncoding
            Case EncodingTypes.ASCII : varEncoding = System.Text.Encoding.ASCII
            Case EncodingTypes.Unicode : varEncoding = System.Text.Encoding.Unicode
            Case EncodingTypes.UTFEight : varEncoding = System.Text.Encoding.UTF8
            Case EncodingTypes.Other
                If Not txtEncoding.Equals(String.Empty) Then
                    varEncoding = System.Text.Encoding.GetEncoding(txtEncoding)
                End If

        End Select

        Return varEncoding
    End Function

    ''' <summary>
    ''' Shows a modal error box and, when a title is given, also prints the title to the console.
    ''' Example: ErrorMessage("timeout", "Error trying connect to database") shows the title, a
    ''' blank line and [timeout]; an empty title shows only the message and prints nothing.
    ''' </summary>
    Private Sub ErrorMessage(ByVal message As String, Optional ByVal messageTitle As String = "")
        If messageTitle.Equals(String.Empty) Then
            MessageBox.Show(message, My.Application.Info.Title, MessageBoxButtons.OK, MessageBoxIcon.Error)
        Else

            If Not message.Equals(String.Empty) Then
                MessageBox.Show(messageTitle & ControlChars.NewLine & ControlChars.NewLine & "[" & message & "]", My.Application.Info.Title, MessageBoxButtons.OK, MessageBoxIcon.Error)
                DisplayInfo(messageTitle, False, False)
            Else
                MessageBox.Show(messageTitle, My.Application.Info.Title, MessageBoxButtons.OK, MessageBoxIcon.Error)
                DisplayInfo(messageTitle, False, False)
            End If
        End If
    End Sub

End Module
