Imports System.IO
Imports Xunit

Public Class StartTests

    <Fact>
    Public Sub WithoutASettingsPathItSaysSoAndEnds()
        Dim run As ProgramRun = ProgramRun.Start()
        Assert.Contains("Filepath not defined", run.Output)
        Assert.Empty(run.Boxes)
    End Sub

    <Fact>
    Public Sub AClosedPortEndsInTheConnectionError()
        Dim settings As String = New SettingsFile With {.Server = "127.0.0.1," & ProgramRun.FreePort()}.Save()
        Dim run As ProgramRun = ProgramRun.Start(settings)
        Assert.Contains("Error trying connect to database", run.Output)
        Assert.NotEmpty(run.Boxes)
    End Sub

End Class
