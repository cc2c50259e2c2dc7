Imports Xunit

Public Class StartTests

    <Fact>
    Public Sub WithoutASettingsPathItSaysSoAndEnds()
        ' With no argument, the missing path is reported on the console only, and no message box
        ' is shown.
        Dim run As ProgramRun = ProgramRun.Start()
        Assert.Contains("Filepath not defined", run.Output)
        Assert.Empty(run.Boxes)
    End Sub

End Class
