Imports System.IO
Imports System.Text.RegularExpressions
Imports Xunit

Public Class DumpTests
    ''' <summary>
    ''' The README's example settings, pointed at the stand-in and at a new folder.
    ''' </summary>
    Private Shared Function ReadmeSettings(ByVal server As String, ByVal folder As String) As String
        ' Root is the repository root, so the settings come from the README's first xml code
        ' block; Singleline lets the lazy group span several lines.
        Dim readme As String = File.ReadAllText(Path.Combine(ProgramRun.Root, "README.md"))
        Dim settings As String = Regex.Match(readme, "```xml\s*(.*?)```", RegexOptions.Singleline).Groups(1).Value
        ' Only the server and folder are swapped, so every other setting stays as the README gives
        ' it.
        settings = Regex.Replace(settings, "<server>.*</server>", "<server>" & server & "</server>")
        settings = Regex.Replace(settings, "<folder>.*</folder>", "<folder>" & folder & "</folder>")
        Directory.CreateDirectory(folder)
        ' The settings file sits beside the output folder and takes its name plus .xml.
        File.WriteAllText(folder & ".xml", settings)
        Return folder & ".xml"
    End Function

    <Fact>
    Public Sub TheReadmeExampleDumpsTheShippedScript()
        Using server As New StandIn(StandIn.Shop)
            Dim folder As String = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())
            Dim run As ProgramRun = ProgramRun.Start(ReadmeSettings(server.Server, folder))
            ' An empty Boxes set means the program showed no message box during the run.
            Assert.Empty(run.Boxes)
            Dim dump As String = File.ReadAllText(Path.Combine(folder, "Shop.sql"))
            ' One row shows how each type is written: an N prefix on nvarchar, a bit as -1,
            ' datetime with milliseconds, a quoted uniqueidentifier, binary as 0x hex, and a
            ' decimal point despite the comma culture that ProgramRun sets.
            Assert.Contains("INSERT dbo.Customers (Id, Name, [Contact Email], Active, Joined, Token, Photo, Balance) VALUES (1, N'Ana Lima', 'ana@example.com', -1, '2024-01-15 10:30:00.000', '6f9619ff-8b86-d011-b42d-00c04fc964ff', 0x0102FF, 1250.5)", dump)
            Assert.Contains("VALUES (2, N'Sean O''Brien', NULL, 0, NULL, NULL, NULL, NULL)", dump)
            Assert.Contains("INSERT dbo.Employees VALUES (2, N'Paulo Clerk', 1)", dump)
            Assert.Contains("INSERT dbo.CustomerOrders VALUES (N'Ana Lima', 99.9)", dump)
            ' Bracketed with no schema, the same form that a custom query's rows take in the Bolts
            ' case of JobTests.
            Assert.Contains("INSERT [BigOrders] VALUES (10, 99.9)", dump)
            Assert.DoesNotContain("INSERT dbo.Orders", dump)
        End Using
    End Sub

End Class
