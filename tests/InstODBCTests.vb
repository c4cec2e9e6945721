Imports System.Diagnostics
Imports System.IO
Imports System.Threading
Imports Xunit

' Runs the programs under Xvfb (DISPLAY) and closes their windows with xdotool.
Friend Module XWindows
    Public Function Capture(ByVal cmd As String, ByVal args As String) As String
        Dim psi As New ProcessStartInfo(cmd, args)
        psi.UseShellExecute = False
        psi.RedirectStandardOutput = True
        psi.RedirectStandardError = True
        Using p As Process = Process.Start(psi)
            Dim output As String = p.StandardOutput.ReadToEnd()
            p.StandardError.ReadToEnd()
            p.WaitForExit()
            Return output
        End Using
    End Function

    ' RunProgram while a watcher presses key in every visible window named title; windows gets
    ' the _NET_WM_ICON property (xprop) of each window seen, in order.
    Public Function RunClosing(ByVal exe As String, ByVal args As String, ByVal env As IDictionary(Of String, String),
                               ByVal title As String, ByVal key As String, ByRef windows As List(Of String)) As Integer
        Dim ids As New List(Of String), props As New List(Of String), finished As Boolean
        Dim watcher As New Thread(Sub()
                                      Do Until finished
                                          For Each id In Capture("xdotool", "search --onlyvisible --name ""^" & title & "$""").Split({vbLf}, StringSplitOptions.RemoveEmptyEntries)
                                              ' A window is read at its second sight, once Mono has set its icon, and
                                              ' only then closed.
                                              If Not ids.Contains(id) Then ids.Add(id) : props.Add(Nothing) : Continue For
                                              If props(ids.IndexOf(id)) Is Nothing Then props(ids.IndexOf(id)) = Capture("xprop", "-id " & id & " _NET_WM_ICON")
                                              Capture("xdotool", "key --window " & id & " " & key)
                                          Next
                                          Thread.Sleep(200)
                                      Loop
                                  End Sub)
        watcher.Start()
        Dim rc As Integer = RunProgram(exe, args, env)
        finished = True
        watcher.Join()
        windows = props
        Return rc
    End Function
End Module

Public Class InstODBCTests
    Private Const AccessDriver As String = "Microsoft Access Driver (*.mdb)"
    Private ReadOnly exe As String = ExePath("002_InstODBC", "InstODBC.exe")
    Private ReadOnly sysIni As String = NewTempDir()
    Private ReadOnly env As New Dictionary(Of String, String) From {{"ODBCSYSINI", sysIni}}

    Public Sub New()
        ' The driver registered as the README does, with the stand-in setup library; odbc.ini empty.
        Dim setupLib As String = Path.Combine(Path.GetDirectoryName(exe), "libaccesssetup.so")
        File.WriteAllText(Path.Combine(sysIni, "odbcinst.ini"), "[" & AccessDriver & "]" & vbLf & "Driver=" & setupLib & vbLf & "Setup=" & setupLib & vbLf)
        File.WriteAllText(Path.Combine(sysIni, "odbc.ini"), "")
    End Sub

    Private Function Run(ByVal args As String) As Integer
        Dim windows As List(Of String) = Nothing
        Assert.Equal(0, RunClosing(exe, args, env, "InstODBC", "Return", windows))
        Return windows.Count
    End Function

    <Fact>
    Public Sub CreatesSystemDsnWithAndWithoutDatabase()
        Assert.Equal(1, Run("Sales """ & AccessDriver & """ /some/path/sales.mdb"))
        Assert.Equal(1, Run("Budget """ & AccessDriver & """"))
        Assert.Equal("[Sales]" & vbLf & "Driver=" & AccessDriver & vbLf & "DBQ=/some/path/sales.mdb" & vbLf & vbLf &
                     "[Budget]" & vbLf & "Driver=" & AccessDriver & vbLf & vbLf, File.ReadAllText(Path.Combine(sysIni, "odbc.ini")))
    End Sub

    <Fact>
    Public Sub UnregisteredDriverFails()
        Assert.Equal(1, Run("Sales ""No Such Driver"" /some/path/sales.mdb"))
        Assert.Equal("", File.ReadAllText(Path.Combine(sysIni, "odbc.ini")))
    End Sub

    <Fact>
    Public Sub NoArgumentsShowsUsageThenFailure()
        Assert.Equal(2, Run(""))
        Assert.Equal("", File.ReadAllText(Path.Combine(sysIni, "odbc.ini")))
    End Sub
End Class
