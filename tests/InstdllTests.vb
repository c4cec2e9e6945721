Imports System.IO
Imports System.Text.RegularExpressions
Imports Xunit

Public Class InstdllTests
    Private ReadOnly exe As String = ExePath("003_instdll", "instdll.exe")
    Private ReadOnly registry As String = NewTempDir()
    Private ReadOnly env As New Dictionary(Of String, String) From {{"MONO_REGISTRY_PATH", registry}}
    Private ReadOnly rootWindow As String = Regex.Match(Capture("xwininfo", "-root -int"), "Window id: (\d+)").Groups(1).Value

    <Fact>
    Public Sub InstallerRunSavesEncodedInstallDatePerApplication()
        ' An afternoon clock, so a 12-hour hour would show.
        env("LD_PRELOAD") = "/usr/lib/x86_64-linux-gnu/faketime/libfaketime.so.1"
        env("FAKETIME") = "@2026-03-01 15:30:00"
        env("FAKETIME_DONT_FAKE_MONOTONIC") = "1"
        For Each app In {"WORDREPORT.EXE WDReportGen", "EXCELREPORT.EXE XLReportGen"}
            Dim exeName As String = app.Split(" "c)(0), name As String = app.Split(" "c)(1)
            Assert.Equal(0, RunProgram(exe, "-C " & rootWindow & " " & exeName, env))
            Dim values = XDocument.Load(Path.Combine(registry, "LocalMachine", "software", "velnefen", name.ToLower(), "install", "values.xml"))
            Dim saved = DateTime.ParseExact(instdll.Trial.strDecodeDate(values.<values>.<value>.Single(Function(v) v.@name = "Date").Value, name), "yyyyMMddHHmmss", Nothing)
            Assert.InRange(saved, #3/1/2026 3:30:00 PM#, #3/1/2026 3:31:00 PM#)
        Next
    End Sub

    <Fact>
    Public Sub ManualRunShowsErrorBox()
        Dim windows As List(Of String) = Nothing
        Assert.Equal(0, RunClosing(exe, "", env, "Setup", "Return", windows))
        Assert.DoesNotContain("Icon", Assert.Single(windows))
    End Sub

    <Fact>
    Public Sub WizardStaysUntilCancel()
        Dim windows As List(Of String) = Nothing
        Assert.Equal(0, RunClosing(exe, "X " & rootWindow & " WORDREPORT.EXE", env, "Setup", "Escape", windows))
        Assert.Contains("Icon (16 x 16)", Assert.Single(windows))
        Assert.False(Directory.Exists(Path.Combine(registry, "LocalMachine")))
    End Sub
End Class
