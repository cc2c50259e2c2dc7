Imports System.IO
Imports System.Xml.Linq
Imports System.Text.RegularExpressions
Imports SQLDumperConsole

''' <summary>
''' A settings file as LoadSettings reads it, written to a new temporary folder, with the output
''' folder beside it.
''' </summary>
Public Class SettingsFile
    Public AuthMethod As String = "SQL Server Authentication"
    Public Server As String
    Public Database As String = "Shop"
    Public Login As String = "sa"
    Public Password As String = "Secret#1"
    ''' <summary>
    ''' The key that Login and Password are encrypted with: the program's, unless a test sets another.
    ''' </summary>
    Public EncryptionKey As String = "ENCRYPTION_KEY_PLACEHOLDER"
    Public Tables As XElement() = {}
    Public Views As XElement() = {}
    ''' <summary>
    ''' The custom query's name; Nothing writes an empty tsql element.
    ''' </summary>
    Public TsqlName As String = ""
    Public Tsql As String = ""
    Public Options As String = ""
    Public SetOutputFile As Boolean
    Public OutputFile As String = ""
    Public Folder As String = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())
    Public Predefined As Integer = 2
    Public Custom As String = ""

    ''' <summary>
    ''' A table or view element: its name and the columns chosen.
    ''' </summary>
    Public Shared Function Item(ByVal element As String, ByVal name As String, ByVal ParamArray columns() As String) As XElement
        Return New XElement(element, New XAttribute("name", name),
                            <columns><%= From c In columns Select <column><%= c %></column> %></columns>)
    End Function

    ''' <summary>
    ''' Writes the file and returns its path. Options holds the options element's attributes that
    ''' differ from all False and max_filesize 10.
    ''' </summary>
    Public Function Save() As String
        Dim key As New Encryption64
        Dim options As XElement = XElement.Parse("<options one_file_per_table=""false"" insert_column=""false"" generate_script=""false"" max_filesize=""10"" update_if_exists=""false"" sort_tables=""false"" />")
        For Each setting As Match In Regex.Matches(Me.Options, "(\w+)=""([^""]*)""")
            options.SetAttributeValue(setting.Groups(1).Value, setting.Groups(2).Value)
        Next
        Dim settings As XElement =
            <SQLDumper>
                <connection>
                    <auth_method><%= AuthMethod %></auth_method>
                    <server><%= Server %></server>
                    <database><%= Database %></database>
                    <login><%= key.EncryptToBase64String(Login, EncryptionKey) %></login>
                    <password><%= key.EncryptToBase64String(Password, EncryptionKey) %></password>
                </connection>
                <data>
                    <tables><%= Tables %></tables>
                    <views><%= Views %></views>
                    <tsql><%= If(TsqlName Is Nothing, Nothing, {<name><%= TsqlName %></name>, <query><%= Tsql %></query>}) %></tsql>
                </data>
                <%= options %>
                <output setOutputFile=<%= SetOutputFile.ToString().ToLower() %>>
                    <file><%= OutputFile %></file>
                    <folder><%= Folder %></folder>
                    <encoding predefined=<%= Predefined %> custom=<%= Custom %>/>
                </output>
            </SQLDumper>
        If Folder <> "" Then Directory.CreateDirectory(Folder)
        Dim file As String = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName() & ".xml")
        settings.Save(file)
        Return file
    End Function
End Class
