Imports System.Diagnostics
Imports System.IO

''' <summary>
''' The SQL Server stand-in, started as the README says on a free port with login sa and
''' password Secret#1, and stopped on Dispose.
''' </summary>
Public Class StandIn
    Implements IDisposable

    Public Shared ReadOnly Shop As String = Path.Combine(ProgramRun.Root, "stubs/SqlServer/Shop.sql")
    Public ReadOnly Port As Integer = ProgramRun.FreePort()
    Private ReadOnly _server As Process

    Public Sub New(ByVal script As String)
        Dim info As New ProcessStartInfo("mono", String.Format("""{0}"" {1} sa Secret#1 ""{2}""", Path.Combine(ProgramRun.Folder, "SqlServerStandIn.exe"), Port, script))
        info.UseShellExecute = False
        info.RedirectStandardOutput = True
        _server = Process.Start(info)
        ' It prints its first line once it listens.
        _server.StandardOutput.ReadLine()
    End Sub

    Public ReadOnly Property Server As String
        Get
            Return "127.0.0.1," & Port
        End Get
    End Property

    Public Sub Dispose() Implements IDisposable.Dispose
        _server.Kill()
        _server.Dispose()
    End Sub
End Class
