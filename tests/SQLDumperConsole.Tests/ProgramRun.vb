Imports System.Diagnostics
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports Xunit

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Starts the program as a user does (mono SQLDumperConsole.exe settings.xml), in a culture that
''' writes decimals with a comma, and presses Return on each message box that it shows, through
''' xdotool on the display that the tests run under.
''' </summary>
Public Class ProgramRun
    Public Shared ReadOnly Folder As String = AppDomain.CurrentDomain.BaseDirectory
    Public Shared ReadOnly Root As String = Path.GetFullPath(Path.Combine(Folder, "../../../../.."))

    Public Output As String
    Public ReadOnly Boxes As New HashSet(Of String)

    Public Shared Function Start(ByVal ParamArray args() As String) As ProgramRun
        Dim run As New ProgramRun
        Dim info As New ProcessStartInfo("mono", """" & Path.Combine(Folder, "SQLDumperConsole.exe") & """ " & String.Join(" ", args))
        info.UseShellExecute = False
        info.RedirectStandardInput = True
        info.RedirectStandardOutput = True
        info.EnvironmentVariables("MONO_IOMAP") = "all"
        info.EnvironmentVariables("LANG") = "pt_BR.UTF-8"
        Using program As Process = Process.Start(info)
            program.StandardInput.Close()
            Dim output = program.StandardOutput.ReadToEndAsync()
            Do Until program.WaitForExit(300)
                For Each box As String In Xdotool("search --onlyvisible --name ^SQLDumperConsole$").Split({vbLf}, StringSplitOptions.RemoveEmptyEntries)
                    run.Boxes.Add(box)
                    Xdotool("windowfocus --sync " & box & " key Return")
                Next
            Loop
            run.Output = output.Result
        End Using
        Return run
    End Function

    Private Shared Function Xdotool(ByVal args As String) As String
        Dim info As New ProcessStartInfo("xdotool", args)
        info.UseShellExecute = False
        info.RedirectStandardOutput = True
        info.RedirectStandardError = True
        Using tool As Process = Process.Start(info)
            Dim output As String = tool.StandardOutput.ReadToEnd()
            tool.WaitForExit()
            Return output
        End Using
    End Function

    ''' <summary>
    ''' A port on 127.0.0.1 that nothing listens on.
    ''' </summary>
    Public Shared Function FreePort() As Integer
        Dim listener As New TcpListener(IPAddress.Loopback, 0)
        listener.Start()
        Dim port As Integer = CType(listener.LocalEndpoint, IPEndPoint).Port
        listener.Stop()
        Return port
    End Function
End Class
