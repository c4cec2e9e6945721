Imports System.Diagnostics
Imports System.IO

' Starts the suite's programs under Mono the way their users start them.
Public Module ProgramRun
    ' tests/bin/<Configuration>/net48/
    Private ReadOnly BinDir As New DirectoryInfo(AppDomain.CurrentDomain.BaseDirectory.TrimEnd("/"c))
    Public ReadOnly Root As String = BinDir.Parent.Parent.Parent.Parent.FullName

    Public Function ExePath(ByVal project As String, ByVal exe As String) As String
        Return Path.Combine(Root, project, "src", "bin", BinDir.Parent.Name, BinDir.Name, exe)
    End Function

    ' Runs mono EXE ARGS with the given extra environment; returns the exit code, or kills the
    ' process and returns -1 after timeoutMs.
    Public Function RunProgram(ByVal exe As String, ByVal args As String, ByVal env As IDictionary(Of String, String), Optional ByVal timeoutMs As Integer = 60000) As Integer
        Dim psi As New ProcessStartInfo("mono", """" & exe & """ " & args)
        psi.UseShellExecute = False
        psi.WorkingDirectory = Path.GetDirectoryName(exe)
        If env IsNot Nothing Then
            For Each kv In env
                psi.EnvironmentVariables(kv.Key) = kv.Value
            Next
        End If
        Using p As Process = Process.Start(psi)
            If p.WaitForExit(timeoutMs) Then Return p.ExitCode
            p.Kill()
            Return -1
        End Using
    End Function

    Public Function NewTempDir() As String
        Dim d As String = Path.Combine(Path.GetTempPath(), "wdr-" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(d)
        Return d
    End Function
End Module
